/*
 * Registers physical inventory processes, their retakes and a location-closing process, each
 * inside one SQL transaction, and provides query helpers for stored procedures, step states,
 * consecutive numbers (Ctivo), hub configuration and offline processing. The registering methods
 * follow one pattern. They open a transaction through GSQL and build the M3Procesos item list from
 * a getM3Enc* helper. They then number the items from 1, fill the state and location fields, and
 * pass the object to RegistroEventoM3 on the same command. They commit only when each
 * RESPUESTA/ERROR reads "0", and roll back otherwise or on an exception. ValidarCtivosVSLocal
 * chains GetConfiguracionByHUB, GetCtivoBYProceso and Get_MaxCtivoByTRX_Ubic_Hub to compare a
 * client's consecutive against the server's; the query methods create their own GSQL connection
 * and report errors as RESPUESTA XML, a default value or a JSON ERROR key.
 */
using M3.Models.Maestro;
using M3.Models.Procesamiento;
using M3.Models.Registro;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Data;
using System.Diagnostics;
using System.Dynamic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security.Cryptography;
using System.Text;
using System.Xml;
using System.Globalization;
using System.Threading;
using Newtonsoft.Json.Converters;
using RestSharp;
using System.Net.Http.Formatting;
using System.Web.Script.Serialization;
using WE8Persistencia;
using CultureInfo = System.Globalization.CultureInfo;
using WebRequest = System.Net.WebRequest;
using WebResponse = System.Net.WebResponse;
using System.Data.SqlClient;
using Trace;
using WE8Gen = WE8Generales;


namespace M3.Negocio
{
    public partial class RNM3 {

        private static readonly HttpClient client = new HttpClient();
        private static Mutex mutex = new Mutex();

        /// <summary>
        /// Procesa la creacion de un proceso de inventario fisico.
        /// </summary>
        /// <param name="pathFile">Cadena con el formato: <parametroLibre>@<fecha>@<nombreArchivo>@<pickear>@<empacar>@<packing>@<saldoInventario>@<idProcesoInventario></param>
        /// <param name="ubicacion">Numero de la ubicacion local</param>
        /// <returns>Objeto xml respuesta.</returns>
        public XmlDocument crearProcesoInventarioFisico(string pathFile, double ubicacion) {

            // error and sError are filled by reference, first by crearTransaccion and then by the
            // getM3Enc helper; a nonzero error after the helper call sends the method down the
            // error-response branch instead of registering the process.
            long error = 0;
            string sError = "";
            WE8Persistencia.GSQL gsql = new WE8Persistencia.GSQL(gsConexion);
            XmlDocument xRespuesta = new XmlDocument();
            M3Procesos oM3Procesos = new M3Procesos();
            // cmd carries the open transaction and is handed to both the helper and
            // RegistroEventoM3, so every write they make is committed or rolled back together by
            // the cmd.Transaction calls below.
            SqlCommand cmd=gsql.crearTransaccion(ref error,ref sError);
            // Item numbering starts at 1 and is applied in list order after the helper returns.
            int contador = 1;

            try
            {
                Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "crearProcesoInventarioFisico", "Entro");
                //Obtenemos las variables del parametro libre
                string[] vars = pathFile.Split('@');

                // Splitting on '@' gives zero-based parts: index 1 is the date or INVACTUAL, and
                // indexes 3 to 7 are optional. For example, "P@INVACTUAL@archivo@1" has length 4,
                // so pickear is "1", empacar and packing default to "0", saldo to "CANTIDAD" and
                // the process id to "IVF". vars[1] is read without a length check, so a value with
                // no '@' throws inside the try and ends in a rollback.
                string pickear = vars.Length >= 4 ? vars[3] : "0";
                string empacar = vars.Length >= 5 ? vars[4] : "0";

                string packing = vars.Length >= 6 ? vars[5] : "0";

                // saldo is passed to the helper and is also stored later as the SALDO_INV dynamic
                // parameter, where getValorDinamicaFromM3Proceso can read it back.
                string saldo = vars.Length >= 7 ? vars[6] : "CANTIDAD";
                // This value becomes TMIdProceso, so it selects which process definition
                // RegistroEventoM3 registers against.
                string invfisID = vars.Length >= 8 ? vars[7] : "IVF";

                //Obtenemos la información de la planilla y almacenamos en oM3Procesos
                if (vars[1] == "INVACTUAL") {
                    Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "crearProcesoInventarioFisico", "INVACTUAL");
                    // The INVACTUAL path passes no date to the helper and adds no FAPLICADA
                    // parameter.
                    oM3Procesos.M3ENC = getM3EncFromFile(pathFile, ubicacion, pickear, empacar,packing,saldo, gsql, cmd, ref error, ref sError);
                }
                else
                {
                    // The date must be exactly yyyyMMdd. Any other text makes ParseExact throw a
                    // FormatException, which is caught below, rolls back and returns an empty
                    // XmlDocument. The helper receives the yyyy-MM-dd form, while FAPLICADA keeps
                    // the raw yyyyMMdd text.
                    string dateToApply = DateTime.ParseExact(vars[1], "yyyyMMdd", CultureInfo.InvariantCulture).ToString("yyyy-MM-dd");
                    Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "crearProcesoInventarioFisico", "dateToApply - " + dateToApply);
                    oM3Procesos.M3ENC = getM3EncFromFileWithFecha(pathFile, ubicacion,dateToApply, pickear, empacar,packing,saldo, gsql, cmd, ref error, ref sError);
                    var m3Pdinamicas = new M3PDinamicas();
                    m3Pdinamicas.Nombre = "FAPLICADA";
                    m3Pdinamicas.Valor = vars[1];
                    oM3Procesos.lM3PDinamicas.Add(m3Pdinamicas); 
                }
                

                //Save trx.
                if (error != 0) {
                    Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "crearProcesoInventarioFisico", "sError: " + sError);
                    // Builds the same RESPUESTA/ERROR/DESCRIPCION shape that RegistroEventoM3
                    // returns, so the commit check below reads both paths the same way and rolls
                    // back here because error is nonzero.
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>" + error + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                } else {
                    Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "crearProcesoInventarioFisico", "Crear proceso");
                    // Any ID set by the helper is overwritten, so three items always end up with
                    // IDs 1, 2 and 3 regardless of their source.
                    foreach (M3.Models.Registro.M3PEncItems oM3PEncItems in oM3Procesos.M3ENC)
                        oM3PEncItems.ID = contador++;
                    // The process moves from no state to Activo/Registro. TDoc and NDoc stay empty
                    // here, unlike in the retake.
                    oM3Procesos.TMIdProceso = invfisID;
                    oM3Procesos.EstadoAnt = "";
                    oM3Procesos.SubEstadoAnt = "";
                    oM3Procesos.EstadoDes = "Activo";
                    oM3Procesos.SubEstadoDes = "Registro";
                    oM3Procesos.TDoc = "";
                    oM3Procesos.NDoc = "";
                    oM3Procesos.Fecha = DateTime.Now;
                    oM3Procesos.M3FTrabajo.IdUbic = ubicacion;
                    // The hub is fixed at 1 for every inventory process created here.
                    oM3Procesos.M3FTrabajo.IdHub = 1;
                    var m3Pdinamicas = new M3PDinamicas();
                    m3Pdinamicas.Nombre = "SALDO_INV";
                    m3Pdinamicas.Valor = saldo;
                    oM3Procesos.lM3PDinamicas.Add(m3Pdinamicas);

                    // Passing false, 0 and "" together with the shared cmd keeps the registration
                    // inside this method's transaction; its RESPUESTA/ERROR decides commit or
                    // rollback.
                    xRespuesta = RegistroEventoM3(oM3Procesos, cmd, false, 0, "");
                }


                //Verificamos si hubo error para hacer el COMMIT o ROLLBACK.
                if (xRespuesta.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    // The commit happens only when the ERROR text is exactly "0". If
                    // RESPUESTA/ERROR is missing, SelectSingleNode returns null, and the resulting
                    // exception is handled by the catch, which rolls back.
                    Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "crearProcesoInventarioFisico", "Commit");
                    cmd.Transaction.Commit();
                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "crearProcesoInventarioFisico", "Rollback");
                    // The whole RESPUESTA inner text, with the code and description joined, is
                    // logged before the rollback.
                    Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "crearProcesoInventarioFisico", xRespuesta.InnerText);
                    cmd.Transaction.Rollback();
                }
            }
            catch (Exception ex)
            {
                // On an exception, xRespuesta is returned as it stands. It can be an empty
                // document or the last response, so callers may receive a document without a
                // RESPUESTA node.
                Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "crearProcesoInventarioFisico", "Exception - " + ex.Message);
                cmd.Transaction.Rollback();
            }
            // Runs after both the normal path and a handled exception, so the connection opened by
            // the GSQL constructor is released before returning.
            gsql.closeConnection();
            return xRespuesta;
        }
        /// <summary>
        /// Procesa la creacion de un proceso de retoma de inventario fisico.
        /// </summary>
        /// <param name="pathFile">Cadena con el formato: <parametroLibre>@<fecha>@<nombreArchivo></param>
        /// <param name="ubicacion">Numero de la ubicacion local</param>
        /// <returns>Objeto xml respuesta.</returns>
        public XmlDocument crearRetomaInventarioFisico(string pathFile, double ubicacion) {
            // The retake uses the same ref error pair, transaction command and counter as
            // crearProcesoInventarioFisico, but builds its items with getM3EncFromFileWithoutCP
            // and reads no optional flags from pathFile.
            long error = 0;
            string sError = "";
            WE8Persistencia.GSQL gsql = new WE8Persistencia.GSQL(gsConexion);
            XmlDocument xRespuesta = new XmlDocument();
            M3Procesos oM3Procesos = new M3Procesos();
            SqlCommand cmd=gsql.crearTransaccion(ref error,ref sError);
            int contador = 1;

            try {
                //Obtenemos la información de la planilla y almacenamos en oM3Procesos
                oM3Procesos.M3ENC = getM3EncFromFileWithoutCP(pathFile, ubicacion, gsql, cmd, ref error, ref sError);

                //Save trx.
                if (error != 0) {
                    // A helper error skips registration; the commit check below then finds a
                    // nonzero ERROR and rolls back.
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>" + error + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "crearRetomaInventarioFisico","Error: "+ sError);
                } else {
                    // The items are renumbered from 1 in list order, as in inventory creation.
                    foreach (M3.Models.Registro.M3PEncItems oM3PEncItems in oM3Procesos.M3ENC)
                        oM3PEncItems.ID = contador++;
                    // Unlike inventory creation, the retake uses the fixed process id PROCRIVF and
                    // the TDoc and NDoc values "6" and "generico", and it also fills Ubic1 and
                    // IDHub on the process itself.
                    oM3Procesos.TMIdProceso = "PROCRIVF";
                    oM3Procesos.EstadoAnt = "";
                    oM3Procesos.SubEstadoAnt = "";
                    oM3Procesos.EstadoDes = "Activo";
                    oM3Procesos.SubEstadoDes = "Registro";
                    oM3Procesos.TDoc = "6";
                    oM3Procesos.NDoc = "generico";
                    oM3Procesos.Ubic1 = ubicacion;
                    oM3Procesos.IDHub = 1;
                    oM3Procesos.Fecha = DateTime.Now;
                    oM3Procesos.M3FTrabajo.IdUbic = ubicacion;
                    oM3Procesos.M3FTrabajo.IdHub = 1;

                    // Registration runs on the same transaction command, so its result decides the
                    // commit below.
                    xRespuesta = RegistroEventoM3(oM3Procesos, cmd, false, 0, "");
                }


                //Verificamos si hubo error para hacer el COMMIT o ROLLBACK.
                if (xRespuesta.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    cmd.Transaction.Commit();
                }
                else
                {
                    // The full RESPUESTA text is logged so the rejected registration can be traced
                    // before rolling back.
                    Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "crearRetomaInventarioFisico", "Error: " + xRespuesta.SelectSingleNode("RESPUESTA").InnerText);
                    cmd.Transaction.Rollback();
                }
            } catch (Exception ex) {
                Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "crearRetomaInventarioFisico","Error: "+ex.Message);
                // Any exception, including a null RESPUESTA/ERROR node, ends in a rollback, and
                // the method returns whatever xRespuesta held.
                cmd.Transaction.Rollback();
            }
            gsql.closeConnection();
            return xRespuesta;
        }

        /// <summary>
        /// Esta funcion busca hasta donde han sido pagados los envios segun el idFormaPago y el idHub-idUbicacion.
        /// </summary>
        /// <returns>
        /// Valor numerico diferente de 0 cuando ha habido un error controlado.
        /// </returns>
        public XmlDocument M3_GETVALORPAGADOBYFPAGO(string id_ubicacion, string sHub, string sTipoPago) {
            // The result is either the stored procedure's XML as returned by
            // sql_SeleccionRegistrosXMLExplicit or a RESPUESTA error document built below.
            XmlDocument oRespuesta;
            WE8Persistencia.GSQL gsql = new WE8Persistencia.GSQL(gsConexion);

            long lRetorno = 0;
            string sMensaje = "";
            try {
                // crearComando gives a plain command without a transaction, since this procedure
                // only reads.
                SqlCommand cmmComando = gsql.crearComando(ref lRetorno, ref sMensaje);
                SqlParameter prmtParametro = new SqlParameter();

                cmmComando.Parameters.Clear();
                cmmComando.CommandType = CommandType.StoredProcedure;
                cmmComando.CommandText = "M3_GETVALORPAGADOBYFPAGO";

                prmtParametro = cmmComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                prmtParametro.Value = gsIdkatios;
                prmtParametro = cmmComando.Parameters.Add("@ubicacion", SqlDbType.VarChar);
                prmtParametro.Value = id_ubicacion;
                prmtParametro = cmmComando.Parameters.Add("@hub", SqlDbType.VarChar);
                prmtParametro.Value = sHub;
                prmtParametro = cmmComando.Parameters.Add("@TIPOPago", SqlDbType.VarChar);
                prmtParametro.Value = sTipoPago;

                // On success, the procedure's XML is returned unchanged, so its shape depends on
                // M3_GETVALORPAGADOBYFPAGO.
                oRespuesta = gsql.sql_SeleccionRegistrosXMLExplicit(cmmComando, ref lRetorno, ref sMensaje, false, false);

                if (lRetorno != 0) {
                    oRespuesta = new XmlDocument();
                    // A nonzero code from GSQL replaces the result with RESPUESTA carrying that
                    // code and message.
                    oRespuesta.LoadXml("<RESPUESTA><ERROR>" + lRetorno + "</ERROR><DESCRIPCION>" + sMensaje + "</DESCRIPCION></RESPUESTA>");
                }
            } catch {
                oRespuesta = new XmlDocument();
                // Any exception yields code 9999 with a fixed description, so the original
                // exception message is not returned.
                oRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3_GETVALORPAGADOBYFPAGO</DESCRIPCION></RESPUESTA>");
            }
            gsql.closeConnection();
            return oRespuesta;
        }
        

        /// <summary>
        /// Returns the single value produced by GET_DIARIOSPRINCIPALES for the given ids. Both a
        /// nonzero error code and an exception yield an empty string, so callers cannot tell "no
        /// value" from "failure".
        /// </summary>
        public string GET_DIARIOSPRINCIPALES(string sIdDiarios) {
            string sValorSp = "";
            WE8Persistencia.GSQL gsql = new WE8Persistencia.GSQL(gsConexion);

            long lcodError = 0;
            string sMSError = "";
            try {
                SqlCommand cmmComando = gsql.crearComando(ref lcodError, ref sMSError);
                SqlParameter prmtParametro = new SqlParameter();

                cmmComando.Parameters.Clear();
                cmmComando.CommandType = CommandType.StoredProcedure;
                cmmComando.CommandText = "GET_DIARIOSPRINCIPALES";

                prmtParametro = cmmComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                prmtParametro.Value = gsIdkatios;

                prmtParametro = cmmComando.Parameters.Add("@IDDIARIOS", SqlDbType.VarChar);
                prmtParametro.Value = sIdDiarios;

                // sql_valorSPQuery returns the scalar as text and reports failures through
                // lcodError and sMSError instead of throwing.
                sValorSp = gsql.sql_valorSPQuery(cmmComando, ref lcodError, ref sMSError);

                if (lcodError != 0) {
                    sValorSp = "";
                }
            } catch {
                ;
            }
            gsql.closeConnection();
            return sValorSp;
        }

        /// <summary>
        /// Reads the Estados column for one step of a process and parses it as JSON. The step key
        /// joins the two substates with an underscore, so "Registro" and "Finalizar" look up ID
        /// "Registro_Finalizar". Failures are returned as a JObject with an ERROR key rather than
        /// thrown.
        /// </summary>
        public JObject getEstadosXPasos(string idProceso, string subEstadoAnt, string subEstadoDes) {
            Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "getEstadosXPasos","Entro");
            WE8Persistencia.GSQL conSQL = new WE8Persistencia.GSQL(gsConexion);
            long codError = 0;
            string msgError = "";
            SqlCommand myCommand = conSQL.crearComando(ref codError, ref msgError);

            // FOR XML PATH('ESTADOS') wraps the value in an ESTADOS element, which is why the
            // parser reads RESPUESTA/ESTADOS; the CAST turns the column into text so it can be
            // placed in the element.
            string sqlQuery = "SELECT CAST(Estados AS VARCHAR(MAX)) FROM M3EstadosXPasos WITH(NOLOCK) WHERE IDKATIOS=@IDKATIOS AND IDPROCESO=@IDPROCESO AND ID=@ID FOR XML PATH('ESTADOS'), TYPE";
            myCommand.CommandType = System.Data.CommandType.Text;
            myCommand.Parameters.Clear();
            // Null ids are sent as empty strings, so the query finds no row instead of failing on
            // a null parameter.
            myCommand.Parameters.Add("@IDKATIOS", SqlDbType.VarChar).Value = gsIdkatios ?? "";
            myCommand.Parameters.Add("@IDPROCESO", SqlDbType.VarChar).Value = idProceso ?? "";
            myCommand.Parameters.Add("@ID", SqlDbType.VarChar).Value = subEstadoAnt + "_" + subEstadoDes;
            myCommand.CommandText = sqlQuery;

            XmlDocument xresultado = conSQL.sql_SeleccionRegistrosXMLExplicit(myCommand, ref codError, ref msgError, false, false);
            // The connection is closed right after the query, before parsing, because nothing else
            // touches the database.
            conSQL.closeConnection();


            JObject estados;

            // An empty RESPUESTA means no row matched the key, and the method returns
            // {"ERROR":"RESPUESTA VACIA"}.
            if (xresultado.SelectSingleNode("RESPUESTA").InnerXml != "")
            {
                try
                {
                    // Invalid JSON in the column, or a missing ESTADOS node, throws here and
                    // becomes an ERROR object carrying the exception message.
                    estados = JObject.Parse(xresultado.SelectSingleNode("RESPUESTA/ESTADOS").InnerText);
                }
                catch(Exception e)
                {
                    estados = JObject.Parse("{\"ERROR\":\""+e.Message+"\"}");
                    Trace.we7Trace.GetInstance.escribir(LogTrace.Level.ERROR, "getEstadosXPasos", "Error parseando");
                }
            }
            else
            {
                estados = JObject.Parse("{\"ERROR\":\"RESPUESTA VACIA\"}");
                Trace.we7Trace.GetInstance.escribir(LogTrace.Level.ERROR, "getEstadosXPasos", "Sin respuesta");
            }
            
            // The returned object is logged on every path, including the error objects.
            Trace.we7Trace.GetInstance.escribir(LogTrace.Level.ERROR, "getEstadosXPasos", "Devuelve: "+ estados);
            return estados;
        }

        /// <summary>
        /// Computes the next consecutive for a process at a location and hub. Col1 of the first row
        /// from M3_SPObtenerCtivo plus 1 gives the result, so Col1 "41" returns "42". When
        /// bCompleto is true, the number is turned into the full id by GetIdM3Convert.
        /// </summary>
        public string GetCtivoBYProceso(string sIdProceso, string sUbicacion, string sIdHub, bool bCompleto) {
            WE8Persistencia.GSQL gsql = new WE8Persistencia.GSQL(gsConexion);
            XmlDocument xRespuesta;
            string sCtivo;
            long error = 0;
            string sError = "";
            SqlCommand cmm = gsql.crearComando(ref error, ref sError);

            // The procedure is keyed by transaction id, not process name, so the process name is
            // first resolved under the "DEFAULT" group.
            string sIdTrx = GetIdTrxPPalByName("DEFAULT", sIdProceso);
            // The values are embedded in the SQL text inside single quotes, and each goes through
            // textoSql, which doubles any quote. The trailing 0 is passed to the procedure
            // unchanged.
            String sQuery = "M3_SPObtenerCtivo '" + textoSql(gsIdkatios) + "','" + textoSql(sIdTrx) + "','" + textoSql(sUbicacion) + "', '" + textoSql(sIdHub) + "', 0";

            xRespuesta = gsql.sql_SP(sQuery, cmm, ref error, ref sError);

            // There is no try block here. A missing row, a missing Col1 or non-numeric text throws
            // to the caller, and double.Parse uses the current culture.
            sCtivo = (double.Parse(xRespuesta.SelectSingleNode("/RESPUESTA/row").Attributes["Col1"].Value) + 1).ToString();
            if (bCompleto) {
                // sUbicacion and sIdHub must be numeric text in this branch, because both are
                // parsed as doubles for GetIdM3Convert.
                sCtivo = GetIdM3Convert(sCtivo, double.Parse(sUbicacion), double.Parse(sIdHub), sIdProceso);
            }
            gsql.closeConnection();
            return sCtivo;
        }

        /// <summary>
        /// Checks each Ctivos entry of xInfoPrd whose IdProceso is listed under Procesos/OFF in the
        /// hub configuration. It returns ERROR 2 or ERROR 1 at the first entry that fails, and
        /// ERROR 0 otherwise.
        /// </summary>
        public XmlDocument ValidarCtivosVSLocal(string sUbicacion, string sIdHub, XmlDocument xInfoPrd) {
            XmlDocument xRespuesta = new XmlDocument();
            try {
                XmlDocument xConfig = new XmlDocument();
                // GetConfiguracionByHUB returns null when the hub has no configuration. The
                // SelectSingleNode call on null then throws, the empty catch absorbs it, and the
                // result is ERROR 0.
                xConfig = GetConfiguracionByHUB(sUbicacion, sIdHub);
                if (xConfig.SelectSingleNode("/Respuesta/Procesos/OFF") != null) {
                    foreach (XmlNode oNParametro in xInfoPrd.SelectNodes("/Respuesta/Ctivos")) {

                        string sIdProceso = oNParametro.SelectSingleNode("IdProceso").InnerText; ;

                        // The XPath is built from the process id and matches an OFF element whose
                        // Proceso child equals it exactly; processes not listed there are skipped.
                        if (xConfig.SelectSingleNode("/Respuesta/Procesos/OFF[Proceso = '" + sIdProceso + "']") != null) {

                            // The client's value arrives in full id form and is reduced to its
                            // bare consecutive by GetCtivoConvertFromIdM3.
                            string iCtivoRealCliente = GetCtivoConvertFromIdM3(oNParametro.SelectSingleNode("Ctivo").InnerText);
                            // GetCtivoBYProceso with bCompleto false returns the last value plus
                            // 1, so subtracting 1 gives the server's current consecutive: Col1 41
                            // becomes "42" and then "41".
                            string iCtivoRealServidor = (double.Parse(GetCtivoBYProceso(oNParametro.SelectSingleNode("IdProceso").InnerText, sUbicacion, sIdHub, false)) - 1).ToString();
                            
                            //validacion para los casos en que se haya llegado al maximo CTIVO (caso 1000000.doc #ins:1734) para la trx de este Hub & Ubi, que no retorne "1" por ser MENOR
                            string idTrx = GetIdTrxPPalByName("DEFAULT", sIdProceso);
                            string iMaximoCtivoServidor = this.Get_MaxCtivoByTRX_Ubic_Hub(sIdHub, sUbicacion, idTrx); 
                            // Get_MaxCtivoByTRX_Ubic_Hub returns "0" on any error, which never
                            // exceeds a non-negative server value, so a failed lookup does not
                            // trigger ERROR 2. A stored maximum of 50 against a server value of 41
                            // does trigger it.
                            if (double.Parse(iMaximoCtivoServidor) > double.Parse(iCtivoRealServidor))
                            {
                                xRespuesta.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESCRIPCION>ERROR EL CTIVO TRX ES MAYOR AL CTIVO SERVIDOR.</DESCRIPCION></RESPUESTA>");
                                return xRespuesta;
                            }

                            // Only a client value below the server value fails, for example 40
                            // against 41. Equal or greater values pass on to the next entry.
                            if (double.Parse(iCtivoRealCliente) < double.Parse(iCtivoRealServidor)) {
                                xRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>ERROR EL CTIVO LOCAL ES MENOS AL CTIVO SERVIDOR.</DESCRIPCION></RESPUESTA>");
                                return xRespuesta;
                            }
                        }
                    }
                }
            } catch (Exception) {
            }

            // Reached when every listed entry passes, when the configuration has no OFF node, or
            // after any exception, including parse errors, is absorbed by the empty catch; all of
            // these cases report ERROR 0.
            xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
            return xRespuesta;
        }

        /// <summary>
        /// Reads the hub's Configuracion text from M3Hubs and converts it from JSON to XML under a
        /// "Respuesta" root, the form ValidarCtivosVSLocal queries with /Respuesta/Procesos/OFF. It
        /// returns null for an empty value or on any exception, so callers must check for null.
        /// </summary>
        public XmlDocument GetConfiguracionByHUB(string ubicacion,string idHub){
            string gsCampoError = "";
            long lErrorSql = 0;
            WE8Persistencia.GSQL gsql = new WE8Persistencia.GSQL(gsConexion);
            string sContenido = "";           
            XmlDocument xRespuesta = new XmlDocument();
            WE8Generales.ConvertJson cjson = new WE8Generales.ConvertJson();
            try {
                SqlCommand cmmcomando = gsql.crearComando(ref lErrorSql, ref gsCampoError);
                //*recuperar la configuracion on & off por proceso del Hub
                String sQueryconfiguracion = " select Configuracion from M3Hubs where idkatios='" + textoSql(gsIdkatios) + "' and IDUbicacion='" + textoSql(ubicacion) + "' and IdHub='" + textoSql(idHub) + "'  ";
                // sql_SeleccionValor returns the first value as text, and an empty string is
                // treated below as "no configuration".
                sContenido = gsql.sql_SeleccionValor(sQueryconfiguracion, cmmcomando, ref lErrorSql, ref gsCampoError);
                if (sContenido == "") {
                    xRespuesta =null;
                } else {
                    xRespuesta = cjson.convertJsonToXML(sContenido, "Respuesta");
                }
            } catch {
                xRespuesta = null;
            }
            gsql.closeConnection();
            return xRespuesta;
        }

        /// <summary>
        /// Returns the stored maximum consecutive for a transaction at a hub and location, as text.
        /// It starts at "0" and is reset to "0" on an error code, so callers can always parse it as
        /// a number.
        /// </summary>
        public string Get_MaxCtivoByTRX_Ubic_Hub(string sIdHub, string sUbicacion, string sIdTrx){
            string sValorSp = "0";
            WE8Persistencia.GSQL gsql = new WE8Persistencia.GSQL(gsConexion);

            long lcodError = 0;
            string sMSError = "";
            try {
                SqlCommand cmmComando = gsql.crearComando(ref lcodError, ref sMSError);
                SqlParameter prmtParametro = new SqlParameter();
                cmmComando.Parameters.Clear();
                cmmComando.CommandType = CommandType.StoredProcedure;
                cmmComando.CommandText = "Get_MaxCtivoByTRX_Ubic_Hub";
                prmtParametro = cmmComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); prmtParametro.Value = gsIdkatios;
                prmtParametro = cmmComando.Parameters.Add("@IDHUB", SqlDbType.VarChar); prmtParametro.Value = sIdHub;
                prmtParametro = cmmComando.Parameters.Add("@UBICACION", SqlDbType.VarChar); prmtParametro.Value = sUbicacion;
                prmtParametro = cmmComando.Parameters.Add("@IDTRX", SqlDbType.VarChar); prmtParametro.Value = sIdTrx;
               
                sValorSp = gsql.sql_valorSPQuery(cmmComando, ref lcodError, ref sMSError);
                if (lcodError != 0){
                    sValorSp = "0";
                }
            } catch {
                ;
            }
            gsql.closeConnection();
            return sValorSp;
        }

        /// <summary>
        /// Runs getPrdsGeneralFromM3Proceso and deserializes its XML into a Listm3PrdGeneral. xResp
        /// always receives a RESPUESTA with the final code and message, and the returned list stays
        /// empty when the code is nonzero.
        /// </summary>
        public Listm3PrdGeneral getPrdsGeneralFromM3Proceso(string idM3,string idProceso, ref XmlDocument xResp) {
            var xRespuesta = new XmlDocument();
            var gsql = new WE8Persistencia.GSQL(gsConexion);
            var obj = new Listm3PrdGeneral();
            long lcodError = 0;
            string sMSError = "";
            try
            {
                var cmmComando = gsql.crearComando(ref lcodError, ref sMSError);
                var prmtParametro = new SqlParameter();
                cmmComando.Parameters.Clear();
                cmmComando.CommandType = CommandType.StoredProcedure;
                cmmComando.CommandText = "getPrdsGeneralFromM3Proceso";
                prmtParametro = cmmComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); prmtParametro.Value = gsIdkatios;
                prmtParametro = cmmComando.Parameters.Add("@IDPROCESO", SqlDbType.VarChar); prmtParametro.Value = idProceso;
                prmtParametro = cmmComando.Parameters.Add("@IDM3", SqlDbType.VarChar); prmtParametro.Value = idM3;
                // The V2 selector is used here, and its XML is what
                // Listm3PrdGeneral.serializarFromXML expects.
                xRespuesta = gsql.sql_SeleccionRegistrosXMLExplicitV2(cmmComando, ref lcodError, ref sMSError, false,false);
                gsql.closeConnection();
                if (lcodError == 0)
                {
                    obj = obj.serializarFromXML(xRespuesta);
                }
                

            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(LogTrace.Level.ERROR, "getPrdsGrpFromM3Proceso", "Catch: " + ex.Message);
                sMSError = ex.Message;
                // An error code already reported by GSQL is kept; only an exception with no prior
                // code becomes 9999.
                if (lcodError == 0) lcodError = 9999;
            }
            // xResp must be a non-null document supplied by the caller, and LoadXml replaces its
            // previous contents.
            xResp.LoadXml("<RESPUESTA><ERROR>" + lcodError + "</ERROR><DESCRIPCION>" + sMSError + "</DESCRIPCION></RESPUESTA>");
            return obj;
            
        }

        
        /// <summary>
        /// Returns the working location as text. An IdUbic of -1 or 0 counts as unset and falls
        /// back to Ubic1: IdUbic 0 with Ubic1 15 gives "15", while IdUbic 7 gives "7" whatever
        /// Ubic1 holds.
        /// </summary>
        public string getUbiActualFromM3Procesos(M3Procesos oM3Procesos) {
            double ubicacionActual=-1;
            if (oM3Procesos.M3FTrabajo.IdUbic == -1 || oM3Procesos.M3FTrabajo.IdUbic == 0)
            {
                ubicacionActual = oM3Procesos.Ubic1;
            }
            else
            {
                ubicacionActual = oM3Procesos.M3FTrabajo.IdUbic;
            }
            return ubicacionActual.ToString();
        }
        

        /// <summary>
        /// Builds a CENTEROFPAYMENTS XML that marks a payment as approved, then either forwards it
        /// to payment integration or writes it to a file, depending on the reference.
        /// </summary>
        public void procesarPagoCompletado(string sAutorizacion, string sExternalReference, string subEstado="Entrega")
        {
            Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "procesarPagoCompletado", "Entro: " + sExternalReference);

            string sResponse = "approved";
            string sReference, sIdProceso, sStringXML, sMensajeErr;

            // The external reference is split on '-'. Part 1 is the process id and part 2 is the
            // reference, so "A-PROC-REF" gives IDPROCESO "PROC" and reference "REF". Parts after
            // index 2 are ignored, and fewer than three parts make GetValue throw to the caller,
            // since there is no try block.
            sIdProceso = sExternalReference.Split('-').GetValue(1).ToString();
            sReference = sExternalReference.Split('-').GetValue(2).ToString();

            sStringXML = "<CENTEROFPAYMENTS>";
            // SecurityElement.Escape turns XML special characters into entities, so the LoadXml
            // call below accepts any reference or authorization text.
            sStringXML += "<reference>" + System.Security.SecurityElement.Escape(sReference) + "</reference>";
            // The response is always "approved", because this method is only reached for completed
            // payments.
            sStringXML += "<response>" + sResponse + "</response>";
            sStringXML += "<auth>" + System.Security.SecurityElement.Escape(sAutorizacion) + "</auth>";
            sStringXML += "<datos_adicionales>";
            sStringXML += "<data><label>IDPROCESO</label><value>" + System.Security.SecurityElement.Escape(sIdProceso) + "</value></data>";
            sStringXML += "</datos_adicionales>";
            sStringXML += "</CENTEROFPAYMENTS>";
            
            XmlDocument xResultado = new XmlDocument();
            xResultado.LoadXml(sStringXML);
            Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "procesarPagoCompletado", xResultado.OuterXml);
            //Valido el ReFerencia para que procese.
            if (!sReference.Contains("M3E999"))
            {
                // References without "M3E999" go to PagoIntegraciones.ProcesarPagoConfirmadoMIT
                // with the given subEstado ("Entrega" by default); its returned message is only
                // logged.
                var oPago = new Integraciones.PagoIntegraciones(this, gsIdkatios);
                sMensajeErr = oPago.ProcesarPagoConfirmadoMIT(xResultado, subEstado);
                Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "procesarPagoCompletado", sMensajeErr);
            }
            else
            {
                // Other references are saved as V_<reference>.xml under the PathXmls folder.
                // GetFullPath resolves ".." segments first, so a reference that lands outside the
                // base folder fails the StartsWith check and is logged instead of written.
                string sDirBase = System.IO.Path.GetFullPath(System.Configuration.ConfigurationManager.AppSettings["PathXmls"]);
                string sRutaArchivo = System.IO.Path.GetFullPath(System.IO.Path.Combine(sDirBase, "V_" + sReference + ".xml"));
                if (sRutaArchivo.StartsWith(sDirBase, StringComparison.OrdinalIgnoreCase))
                {
                    xResultado.Save(sRutaArchivo);
                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir(LogTrace.Level.ERROR, "procesarPagoCompletado", "Referencia no valida para nombre de archivo: " + sReference);
                }
                Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "procesarPagoCompletado validado", sReference);
            }
        }

        /// <summary>
        /// Follows the same pattern as getPrdsGeneralFromM3Proceso, but uses the
        /// getDetalleBySKUFromM3Proceso procedure and ListM3ProcEnc. xResp always receives the
        /// final code, and the list stays empty on error.
        /// </summary>
        public ListM3ProcEnc getDetalleBySKUFromM3Proceso(string idM3, string idProceso, ref XmlDocument xResp) {
            var xRespuesta = new XmlDocument();
            var gsql = new WE8Persistencia.GSQL(gsConexion);
            var obj = new ListM3ProcEnc();
            long lcodError = 0;
            string sMSError = "";
            try
            {
                var cmmComando = gsql.crearComando(ref lcodError, ref sMSError);
                var prmtParametro = new SqlParameter();
                cmmComando.Parameters.Clear();
                cmmComando.CommandType = CommandType.StoredProcedure;
                cmmComando.CommandText = "getDetalleBySKUFromM3Proceso";
                prmtParametro = cmmComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); prmtParametro.Value = gsIdkatios;
                prmtParametro = cmmComando.Parameters.Add("@IDPROCESO", SqlDbType.VarChar); prmtParametro.Value = idProceso;
                prmtParametro = cmmComando.Parameters.Add("@IDM3", SqlDbType.VarChar); prmtParametro.Value = idM3;
                xRespuesta = gsql.sql_SeleccionRegistrosXMLExplicitV2(cmmComando, ref lcodError, ref sMSError, false, false);
                gsql.closeConnection();
                if (lcodError == 0)
                {
                    obj = obj.serializarFromXML(xRespuesta);
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(LogTrace.Level.ERROR, "getDetalleBySKUFromM3Proceso", "Catch: " + ex.Message);
                sMSError = ex.Message;
                // A code already set by GSQL is kept, so 9999 only marks exceptions that happened
                // before any SQL error was reported.
                if (lcodError == 0) lcodError = 9999;
            }
            xResp.LoadXml("<RESPUESTA><ERROR>" + lcodError + "</ERROR><DESCRIPCION>" + sMSError + "</DESCRIPCION></RESPUESTA>");
            return obj;
        }

        /// <summary>
        /// Returns the Valor of the first dynamic parameter whose Nombre matches exactly, with case
        /// counting. An empty list or no match returns "", because First throws when nothing
        /// matches and the catch turns that into "". For example, "SALDO_INV" on a process from
        /// crearProcesoInventarioFisico returns its saldo.
        /// </summary>
        public string getValorDinamicaFromM3Proceso(M3Procesos m3Proceso, string nombre)
        {
            if (m3Proceso.lM3PDinamicas.Count == 0) return "";
            M3PDinamicas m3DinamicaVariable;
            try { m3DinamicaVariable = m3Proceso.lM3PDinamicas.First(x => x.Nombre == nombre); }catch(Exception) { return ""; } 
            return m3DinamicaVariable.Valor;
        }

        /// <summary>
        /// Registers a closing process for a location from the items getM3EncFromNegativosUbi
        /// returns. Two RegistroEventoM3 calls run on one transaction: first from no state to
        /// Activo/Registro, then from Activo/Registro to Terminado/Finalizar. The method commits
        /// only if both return ERROR 0, and a failed first event skips the second.
        /// </summary>
        public XmlDocument procesoAlCierreUbic(string ubicacion, string idproceso) {
            XmlDocument xRespuesta = new XmlDocument();
            WE8Persistencia.GSQL gsql = new WE8Persistencia.GSQL(gsConexion);
            long error = 0;
            string sErrorSql = "";

            M3Procesos oM3Procesos = new M3Procesos();
            SqlCommand cmd=gsql.crearTransaccion(ref error,ref sErrorSql);
            int contador = 1;


            try
            {
                Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "procesoAlCierreUbic", "Entro");
                // The helper shares cmd, so any rows it touches belong to the same transaction as
                // both registrations.
                oM3Procesos.M3ENC = getM3EncFromNegativosUbi(ubicacion,gsql,cmd,ref error, ref sErrorSql);

                if (error != 0) {
                    Trace.we7Trace.GetInstance.escribir(LogTrace.Level.ERROR, "procesoAlCierreUbic", "sError getM3EncFromNegativosUbi: " + sErrorSql);
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>" + error + "</ERROR><DESCRIPCION>" + sErrorSql + "</DESCRIPCION></RESPUESTA>");
                } else {
                    Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "procesoAlCierreUbic", "Crear proceso");
                    foreach (M3.Models.Registro.M3PEncItems oM3PEncItems in oM3Procesos.M3ENC)
                        oM3PEncItems.ID = contador++;
                    oM3Procesos.TMIdProceso = idproceso;
                    oM3Procesos.EstadoAnt = "";
                    oM3Procesos.SubEstadoAnt = "";
                    oM3Procesos.EstadoDes = "Activo";
                    oM3Procesos.SubEstadoDes = "Registro";
                    // TDoc and NDoc come from the gsTdocActivo and gsNdocActivo fields rather than
                    // literals, unlike in the inventory methods.
                    oM3Procesos.TDoc = gsTdocActivo;
                    oM3Procesos.NDoc = gsNdocActivo;
                    oM3Procesos.Fecha = DateTime.Now;
                    // ubicacion must be integer text. Otherwise int.Parse throws, the catch rolls
                    // back, and the method returns the empty document.
                    oM3Procesos.Ubic1 = int.Parse(ubicacion);
                    // Ubic2, IdUbicPre and IdHubPre are set to -1, and both hubs are fixed at 1.
                    oM3Procesos.Ubic2 = -1;
                    oM3Procesos.IDHub = 1;
                    oM3Procesos.TipoTercero = 1;
                    oM3Procesos.M3FTrabajo.IdUbic = int.Parse(ubicacion);
                    oM3Procesos.M3FTrabajo.IdUbicPre = -1;
                    oM3Procesos.M3FTrabajo.IdHub = 1;
                    oM3Procesos.M3FTrabajo.IdHubPre = -1;

                    Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "procesoAlCierreUbic", "Primer cambio de estado");
                    xRespuesta = RegistroEventoM3(oM3Procesos, cmd, false, 0, "");
                    Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "procesoAlCierreUbic", xRespuesta.OuterXml);

                    if (xRespuesta.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                    {
                        Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "procesoAlCierreUbic", "Segundo cambio de estado");
                        // The second event reuses the same object with the item IDs already
                        // assigned. Its previous state must match the state the first event just
                        // wrote, or the transition is not Activo/Registro to Terminado/Finalizar.
                        oM3Procesos.EstadoAnt = "Activo";
                        oM3Procesos.SubEstadoAnt = "Registro";
                        oM3Procesos.EstadoDes = "Terminado";
                        oM3Procesos.SubEstadoDes = "Finalizar";

                        xRespuesta = RegistroEventoM3(oM3Procesos, cmd, false, 0, "");
                        Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "procesoAlCierreUbic", xRespuesta.OuterXml);

                        if (xRespuesta.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                        {
                            Trace.we7Trace.GetInstance.escribir(LogTrace.Level.INFO, "procesoAlCierreUbic", "Commit");
                            cmd.Transaction.Commit();
                        }
                        else
                        {
                            Trace.we7Trace.GetInstance.escribir(LogTrace.Level.ERROR, "procesoAlCierreUbic", "Rollback");
                            // A failed second event also undoes the first, since both ran on the
                            // same uncommitted transaction.
                            cmd.Transaction.Rollback();
                        }
                    }
                    else
                    {
                        Trace.we7Trace.GetInstance.escribir(LogTrace.Level.ERROR, "procesoAlCierreUbic", "Rollback");
                        cmd.Transaction.Rollback();
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(LogTrace.Level.ERROR, "procesoAlCierreUbic", "Exception - " + ex.Message);
                cmd.Transaction.Rollback();
            }
            gsql.closeConnection();
            return xRespuesta;
        }
        /// <summary>
        /// Runs sf_getM3Procesos for a process and returns its text result parsed as JSON under the
        /// "data" key. An empty JObject means no rows or an error, which is only logged, so callers
        /// must check for "data".
        /// </summary>
        public JObject getM3Procesos(string idProceso, string estado = null) {
            JObject j = new JObject();
            WE8Persistencia.GSQL gsql = new WE8Persistencia.GSQL(gsConexion);
            long lcodError = 0;
            string sMSError = "";
            try
            {
                SqlCommand cmmComando = gsql.crearComando(ref lcodError, ref sMSError);
                SqlParameter prmtParametro = new SqlParameter();
                cmmComando.Parameters.Clear();
                cmmComando.CommandType = CommandType.StoredProcedure;
                cmmComando.CommandText = "sf_getM3Procesos";
                prmtParametro = cmmComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                prmtParametro.Value = gsIdkatios;
                prmtParametro = cmmComando.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
                prmtParametro.Value = idProceso;
                // @ESTADO is added only when a state is given, so a null estado leaves that
                // parameter out of the call.
                if(estado != null)
                {
                    prmtParametro = cmmComando.Parameters.Add("@ESTADO", SqlDbType.VarChar);
                    prmtParametro.Value = estado;
                }
                gsql.sql_EjecutaSPQuery(cmmComando, ref lcodError, ref sMSError);
                var rdr = cmmComando.ExecuteReader();
                // The GSQL error code is checked after the reader opens; a nonzero code throws and
                // is logged by the catch.
                if (lcodError != 0) throw new Exception("Error en comando: " + sMSError);
                if (rdr.HasRows)
                {
                    // The first column of every row is concatenated before parsing, so JSON text
                    // split across several rows is parsed as one value.
                    string result = "";
                    while (rdr.Read()) result += rdr.GetString(0);
                    j["data"] = JToken.Parse(result);
                }
                rdr.Close();
            }
            catch (Exception ex)
            {
                // The log records the file name and column of the exception's top frame next to
                // its message.
                StackTrace st = new StackTrace(ex);
                Trace.we7Trace.GetInstance.escribir(LogTrace.Level.ERROR, "getM3Procesos", ex.Message + "Linea " + st.GetFrame(0).GetFileName() + ", " + st.GetFrame(0).GetFileColumnNumber());
                sMSError = ex.Message;
                if (lcodError == 0) lcodError = 9999;
            }
            gsql.closeConnection();
            return j;
        }
        
        /// <summary>
        /// Returns true when M3ProcOffline2 has a row for IdM3 whose Procesada is not '1' and whose
        /// value is not empty, for example Procesada '0'. No match, an empty value, an error code
        /// or an exception all give false, and each is logged at error level.
        /// </summary>
        public bool seEncuentraProcesandoOffline(string IdM3) {
            string sValor="";
            long lcodError = 0;
            string sMSError = "";
            WE8Persistencia.GSQL gslGSQL = new WE8Persistencia.GSQL(gsConexion);
            SqlCommand cmmComando;
            Boolean bEstado = false;

            try {
                cmmComando = gslGSQL.crearComando(ref lcodError, ref sMSError);

                // Under SQL comparison rules, rows whose Procesada is NULL do not satisfy
                // PROCESADA!='1', so only non-null values other than '1' can be returned.
                String sQuery = "select ISNULL(Procesada,'') from M3ProcOffline2 with(nolock) where Idkatios='" + textoSql(gsIdkatios) + "' and IdM3 ='" + textoSql(IdM3) + "' AND PROCESADA!='1' ";
                sValor = gslGSQL.sql_SeleccionValor(sQuery, cmmComando, ref lcodError, ref sMSError);

                if (lcodError == 0 && !sValor.Equals("")){
                    bEstado = true;
                }else{
                    Trace.we7Trace.GetInstance.escribir(LogTrace.Level.ERROR, "seEncuentraProcesandoOffline", "Error en idm3: " + IdM3 + " - " + lcodError + " - " + sMSError);
                }
            }catch (Exception ex) {
                Trace.we7Trace.GetInstance.escribir(LogTrace.Level.ERROR, "seEncuentraProcesandoOffline", "Error en idm3: " + IdM3 + " - " + ex.Message);
            }
            gslGSQL.closeConnection();

            return bEstado;
        }

        /// <summary>
        /// Doubles each single quote so the value fits inside a quoted T-SQL literal, and turns
        /// null into an empty string: "d'a" becomes "d''a". Every query above that is built by
        /// concatenation runs its values through this.
        /// </summary>
        private static string textoSql(string valor) {
            return (valor ?? "").Replace("'", "''");
        }

    }
}
