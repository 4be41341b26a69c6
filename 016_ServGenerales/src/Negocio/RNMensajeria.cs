/*
 * Builds and queues outgoing notifications: a simulator e-mail assembled from JSON input, diary
 * notifications rendered from an XSL template, and push messages. Push messages are stored through
 * SP_ADDNotificacion. Once the insert reports error 0, they are posted as JSON to the push host
 * over a single HttpClient shared by all instances. Database and diary work uses the id,
 * connection string and active document type and number captured by the three-argument
 * constructor. The database methods catch exceptions in their body and answer with XML error
 * documents instead.
 */
using System;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using System.Web;
using System.Xml;
using PrisaDex;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using WE8Generales;
using WE8Persistencia;
using ServGenerales.Models.Simulador;

namespace ServGenerales.Negocio
{
    public class RNMensajeria
    {
        private readonly string gsIdkatios;
        private conectBD goConectBD;
        private readonly string gsConexion;
        private readonly string gsNdocActivo;
        private readonly string gsTdocActivo;
        private ClassError oError = new ClassError();
        /// <summary>
        /// Static, so every instance reuses one client and its connections instead of creating one
        /// per push.
        /// </summary>
        private static readonly HttpClient client = new HttpClient();
        /// <summary>
        /// Leaves the id, connection string and active document fields null. Of the methods here,
        /// only enviarMailSimulador, GetXMLImpresion and enviarNotificacionPush do not read them.
        /// </summary>
        public RNMensajeria()
        { }

        public RNMensajeria(string sIdLorrinix, string giTdocActivo, string giNdocActivo)
        {
            gsIdkatios = sIdLorrinix;
            gsNdocActivo = giNdocActivo;
            gsTdocActivo = giTdocActivo;
            goConectBD = new conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// Expects Concepto (deserialized to SimEncConfiguraciones), Email, CuotaCorriente and
        /// Amortizacion, which must be a JSON object. CuotaCorriente is parsed under the current
        /// culture, so "1234.5" can become 12345 where the period is the group separator. Apart
        /// from the address and the generated XML, every notification field is a fixed value.
        /// </summary>
        public XmlDocument enviarMailSimulador(JObject jParams) {
            RNGeneral oRnGeneral = new RNGeneral("SFD");
            SimEncConfiguraciones oSimEncConfiguraciones = jParams["Concepto"].ToObject<SimEncConfiguraciones>();
            JObject joAmortizacion;
            Notificacion oNotificacion;
            string sEmail = jParams["Email"].ToString();
            double dCuotacorriente = double.Parse(jParams["CuotaCorriente"].ToString());

            joAmortizacion = (JObject)jParams["Amortizacion"];
            

            oNotificacion = new Notificacion();
            oNotificacion.ClaveValidacion = "SIMULADOR";
            oNotificacion.TipoData = "SIMULADOR";
            oNotificacion.xsl = "SimuladorCorreoCompleto.xsl";
            oNotificacion.Valor = sEmail;
            oNotificacion.IDProducto = "6901";
            oNotificacion.Tdoc = "1";
            oNotificacion.Ndoc = "10000001";
            oNotificacion.Mensaje = "Simulador";
            oNotificacion.xObject = GetXMLImpresion(oSimEncConfiguraciones, joAmortizacion, sEmail, dCuotacorriente);
            return oRnGeneral.enviarNotificacion(oNotificacion, "", "");

        }

        /// <summary>
        /// Converts the amortization JSON to XML under a Respuesta root and imports the
        /// configuration document's root element into it. It then uses AdminXml to add the e-mail
        /// as CORREO and a CuotaCorriente attribute on the /Respuesta/SEC node. ImportNode is
        /// required because a node from another XmlDocument cannot be appended directly.
        /// </summary>
        public XmlDocument GetXMLImpresion(SimEncConfiguraciones oSimEncConfiguraciones,
            JObject oAmortizacion, string seMail, double dCuotacorriente)
        {
            XmlDocument xObject;
            XmlDocument xAmortizacion;
            ConvertJson oConvertJson = new ConvertJson();

            xObject = oSimEncConfiguraciones.GetXmlObjeto();
            xAmortizacion = oConvertJson.convertJsonToXML(oAmortizacion.ToString(), "Respuesta");
            xAmortizacion.SelectSingleNode("Respuesta").AppendChild(xAmortizacion.ImportNode(xObject.DocumentElement, true));
            xAmortizacion.SelectSingleNode("Respuesta").AppendChild(xAmortizacion.ImportNode(xObject.DocumentElement, true));
            RenveRex.AdminXml AdmXml = new RenveRex.AdminXml(ref xAmortizacion);
            AdmXml.XmlInsertarValor("/Respuesta", "CORREO", seMail);
            AdmXml.SeleccionarNodo("/Respuesta/SEC");
            // ToString uses the current culture, so 1500.5 is written as "1500,5" where the
            // decimal separator is a comma.
            AdmXml.AdicionarAtributo("CuotaCorriente", dCuotacorriente.ToString());
            return xAmortizacion;
        }

        /// <summary>
        /// Runs getXmlNotificacionFromBD for this id and returns either a copy of its result or a
        /// RESPUESTA error: the database code and text, or 9999 on an exception. The connection is
        /// closed after the try block, on both paths.
        /// </summary>
        public XmlDocument getXmlNotificacionFromBD()
        {
            XmlDocument xResp;
            XmlDocument xRespuesta;
            GSQL oGSQL = new GSQL(gsConexion);
            try
            {
                long lerror = 0;
                string sError = "";
                // Doubling single quotes keeps the id inside one T-SQL string literal, so a'b is
                // sent as 'a''b'. A null id is sent as an empty string.
                xResp = oGSQL.sql_SeleccionRegistrosXMLV2("EXEC getXmlNotificacionFromBD '" + (gsIdkatios ?? "").Replace("'", "''") + "'", ref lerror, ref sError);
                if (lerror != 0)
                {
                    xRespuesta = new XmlDocument();
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>" + lerror + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    xRespuesta = new XmlDocument();
                    // LoadXml of the OuterXml gives the caller a new document rather than the GSQL
                    // result object itself.
                    xRespuesta.LoadXml(xResp.OuterXml);
                }

            }
            catch (Exception)
            {
                xRespuesta = new XmlDocument();
                xRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO getXmlNotificacionFromBD</DESCRIPCION></RESPUESTA>");
            }
            oGSQL.closeConnection();

            return xRespuesta;
        }


        /// <summary>
        /// Crea notificacion en el diario a partir de una plantilla xsl
        /// </summary>
        /// <param name="sIdPrestamo">id de prestamo</param>
        /// <param name="sCorreo">correo a enviar</param>
        /// <param name="sNameXsl">xsl que se aplica al xml</param>
        /// <param name="xBody">de donde saca los datos</param>
        public JObject createMailFromXSLTemplate(string sIdPrestamo, string sCorreo,
            bool bObligaAdjunto, string sDescripcion, XmlDocument xBody,
            string sNameXsl, string sClaveValidacion = "IMPRIMIR" , string sPathSaved = "")
        {
            // The template path is the PathArchivosXIdDiario setting, then the id, then the name
            // plus .xsl, all joined with backslashes. For example, setting D:\X, id 10 and name
            // Recibo give D:\X\10\Recibo.xsl. A missing setting makes ToString throw.
            string sPathXsl = String.Format(@"{0}\{1}\{2}.xsl",
                ConfigurationManager.AppSettings["PathArchivosXIdDiario"].ToString(),
                gsIdkatios,
                sNameXsl);

            WE8Generales.RNDiario oRnDiario = new WE8Generales.RNDiario(gsIdkatios);

            // The active document type and number come from the three-argument constructor. All
            // other arguments pass through unchanged.
            XmlDocument xResp = oRnDiario.AddDiarioNotificacionn_con_xsl_body(gsTdocActivo,
                gsNdocActivo, sIdPrestamo, sCorreo, bObligaAdjunto, sDescripcion, sPathSaved, xBody,
                sPathXsl, sClaveValidacion);

            // SerializeXmlNode keeps the root name as the single property. So
            // <RESPUESTA><ERROR>0</ERROR></RESPUESTA> becomes {"RESPUESTA":{"ERROR":"0"}}, and the
            // method returns {"ERROR":"0"}.
            string jsonText = JsonConvert.SerializeXmlNode(xResp.SelectSingleNode("/RESPUESTA"));
            return (JObject)JObject.Parse(jsonText)["RESPUESTA"];

        }

        #region ENVIAPUSH HUB
        /// <summary>
        /// Posts the JSON message to the HostNotificacionesPush setting plus the sendnotiV2 path,
        /// using the shared client. The response body is read and then dropped. PostAsync does not
        /// throw for a non-success status code.
        /// </summary>
        public async Task enviarNotificacionPush(string mensaje)
        {

            var httpContent = new StringContent(mensaje, Encoding.UTF8, "application/json");
            var response = await client.PostAsync(ConfigurationManager.AppSettings["HostNotificacionesPush"] + "/notificaciones/myapp/sendnotiV2",
                    httpContent);

            string responseString = await response.Content.ReadAsStringAsync();
        }

        /// <summary>
        /// Builds the push JSON by string concatenation and hands it to addNotificacion. Optional
        /// fields are appended only when non-empty, each ending in a comma, so the fixed idkatios
        /// field can always close the object. With no optional fields the shape is notification
        /// with title, body, icon, vibrate [100, 50, 100] and idkatios.
        /// </summary>
        public XmlDocument addNotificationArmarMensaje(string title, string body, string ubicacion = "", string hub = "", string url = "",
            GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {

            // Title, body, location and hub are escaped as JSON string values before being joined
            // into the JSON.
            string msg = "{ \"notification\" : { \"title\": \"" + HttpUtility.JavaScriptStringEncode(title) + "\", \"body\": \"" + HttpUtility.JavaScriptStringEncode(body) + "\"," +
                "\"icon\": \"https://www.shareicon.net/data/256x256/2015/10/02/110808_blog_512x512.png\"," +
                "\"vibrate\": [100, 50, 100],";
            if (ubicacion != "") msg += "\"ubicacion\": \"" + HttpUtility.JavaScriptStringEncode(ubicacion) + "\",";
            if (hub != "") msg += "\"hub\": \"" + HttpUtility.JavaScriptStringEncode(hub) + "\",";
            // A non-empty url adds a data block holding the fixed path shown.
            if (url != "") msg += "\"data\": { \"url\": \"hub/M3TCProcesos\" } ,";
            msg += "\"idkatios\": \"" + gsIdkatios + "\"} }";
            return addNotificacion(msg, ubicacion, hub, loSQL, oCmdEjecutar);

        }

        /// <summary>
        /// agrega notificacion PUSH
        /// </summary>
        public XmlDocument addNotificacion(string msg, string ubicacion = "", string hub = "", GSQL loSQL = null,
            SqlCommand oCmdEjecutar = null) 
        {
            // Queues the message on the PUSH channel with service GOOGLEPUSH and an empty
            // destination element, reusing the caller's GSQL and command when given. Wait blocks
            // until the post finishes, and an HTTP failure reaches the caller as an
            // AggregateException. With a caller-supplied command, the push is already sent before
            // that caller finishes its own work on the command.
            XmlDocument xResp = addNotificacion("PUSH", "GOOGLEPUSH", "<DESTINATARIO><NULL></NULL></DESTINATARIO>", msg, "", ubicacion, hub, loSQL , oCmdEjecutar);
            // The queued push goes out to the notification server (nothing else sends it).
            if (xResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0") enviarNotificacionPush(msg).Wait();
            return xResp;
        }

        /// <summary>
        /// Agrega notificacion.
        /// </summary>
        public XmlDocument addNotificacion(string canal, string idSrv, string env, string msg, string adj, string ubicacion = "", string hub = "", 
            GSQL loSQL = null,
            SqlCommand oCmdEjecutar = null)
        {
            string sError = "";
            long lError = 0;
            XmlDocument xResp;
            // True means the GSQL and command belong to the caller and stay open. It becomes false
            // only when this method creates its own connection, which it then closes after the
            // insert.
            bool boCerrarObjecGsql = true;
            try
            {
                Trace.we7Trace.GetInstance.escribir(0, "RNMensajeria.addNotificacion", "Entro");

                if (loSQL == null)
                {
                    boCerrarObjecGsql = false;
                    loSQL = new GSQL(gsConexion);
                    oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                }

                SqlParameter oParam = new SqlParameter();


                // A caller's command may still hold parameters and text from earlier work, so both
                // are reset before this procedure runs.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_ADDNotificacion";


                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oParam.Value = gsIdkatios;
                oParam = oCmdEjecutar.Parameters.Add("@CANAL", SqlDbType.VarChar);
                oParam.Value = canal;
                oParam = oCmdEjecutar.Parameters.Add("@IDSRV", SqlDbType.VarChar);
                oParam.Value = idSrv;
                oParam = oCmdEjecutar.Parameters.Add("@ENV", SqlDbType.Text);
                oParam.Value = env;
                oParam = oCmdEjecutar.Parameters.Add("@MSG", SqlDbType.Text);
                // The payload is wrapped in a MENSAJE element before being stored.
                oParam.Value = "<MENSAJE>" + msg + "</MENSAJE>";
                oParam = oCmdEjecutar.Parameters.Add("@ADJ", SqlDbType.Text);
                oParam.Value = "< ADJUNTOS >" + adj + "</ ADJUNTOS >";
                oParam = oCmdEjecutar.Parameters.Add("@FECNOT", SqlDbType.DateTime);
                // The timestamp is the server's local time. Each record starts in state ESPERA,
                // with empty error text and process id 0.
                oParam.Value = DateTime.Now;
                oParam = oCmdEjecutar.Parameters.Add("@ESTADO", SqlDbType.VarChar);
                oParam.Value = "ESPERA";
                oParam = oCmdEjecutar.Parameters.Add("@DESCERRO", SqlDbType.VarChar);
                oParam.Value = "";
                oParam = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.Int);
                oParam.Value = 0;
                oParam = oCmdEjecutar.Parameters.Add("@IDUBICACION", SqlDbType.VarChar);
                oParam.Value = ubicacion;
                oParam = oCmdEjecutar.Parameters.Add("@IDHUB", SqlDbType.VarChar);
                oParam.Value = hub;
               

                // Only lError decides the outcome. The rows returned by the procedure are replaced
                // by a plain error document from ClassError.
                xResp = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                if (lError == 0) xResp = oError.GetXmlError("0", "");
                else xResp = oError.GetXmlError(lError.ToString(), sError);
                if (!boCerrarObjecGsql)
                    loSQL.closeConnection();
            }
            catch (Exception e)
            {
                // Any exception becomes code 9999 carrying its message.
                Trace.we7Trace.GetInstance.escribir(0, "RNMensajeria.addNotificacion", "Exception:" + e.Message);
                xResp = oError.GetXmlError("9999", e.Message);
            }

            Trace.we7Trace.GetInstance.escribir(0, "RNMensajeria.addNotificacion", "Salio");
            return xResp;
            
        }


        #endregion

    }
}
