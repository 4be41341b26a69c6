/*
 * Bridges a marketplace ordering API and an internal hub. TraerOrdenes polls order events for each
 * store, acknowledges each one through ConfirmarOrden, fetches its details with GetOrderDetails
 * and hands the order to the hub through ImportarOrden, AceptarPedidoPre or CancelarOrden. Other
 * methods cancel, confirm or dispatch orders, publish product availability, or read a store's
 * status and details. Most methods first read a JSON configuration (base URL, store list,
 * credentials) from the connection's Integraciones row and then make one REST call. The bearer
 * token is read once, in the constructor, from the TOKEN row that getToken rewrites. Caught
 * exceptions are logged; methods that return a JObject report them under RESPUESTA.
 */
using System;
using System.Web;
using Newtonsoft.Json.Linq;
using RestSharp;

namespace Websites.Negocio
{
    /// <summary>
    /// An instance is bound to one tenant id and to the token stored for the connection given at
    /// construction; every marketplace call made through it sends that same token.
    /// </summary>
    public class RNIfood
    {
        /// <summary>
        /// Tenant id placed, escaped, in the WHERE clause of every query here; it is readonly, so
        /// an instance never switches tenant.
        /// </summary>
        readonly string gsIdkatios;
        /// <summary>
        /// Company database connection string returned by getEmpresaBDat, read once at
        /// construction.
        /// </summary>
        string gsConexion;
        string prdsOmitidos;
        /// <summary>
        /// Bearer token read from the database by llamarToken when the instance is built. Nothing
        /// in this class changes it afterwards, so a token stored later by getToken is only picked
        /// up by a new instance. If no token row exists it is empty, and requests carry just
        /// "Bearer ".
        /// </summary>
        string token;
        /// <summary>
        /// Kept as a field because llamarToken, called from the constructor, reads the connection
        /// string through it.
        /// </summary>
        WE8Persistencia.conectBD goConectBD;
        /// <summary>
        /// The order of assignments matters: gsIdkatios must be set before conectBD is built from
        /// it, and goConectBD must be set before llamarToken, which uses it. sIdConexion selects
        /// which TOKEN row is read. Any exception from getEmpresaBDat propagates out of the
        /// constructor.
        /// </summary>
        public RNIfood(string IdKatios, string sIdConexion)
        {
            gsIdkatios = IdKatios;
            goConectBD = new WE8Persistencia.conectBD(gsIdkatios);
            gsConexion = goConectBD.getEmpresaBDat();
            token = llamarToken(sIdConexion);
            prdsOmitidos = "";

        }

        /// <summary>
        /// Doubles single quotes so a value can sit inside a quoted SQL literal; for example a'b
        /// becomes a''b. Null comes back as null, and string concatenation then turns it into an
        /// empty literal.
        /// </summary>
        private static string EscaparSQL(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }

        /// <summary>
        /// Polls each configured store for order events and handles each event by its code. PLC is
        /// acknowledged, its details are fetched and it is imported. CAN is acknowledged and its id
        /// is forwarded to the internal cancel. CFM is acknowledged, its details are fetched and it
        /// is imported only if not already recorded. Returns the error message if processing fails;
        /// otherwise OK, with OMITIDOS added when prdsOmitidos holds text.
        /// </summary>
        public JObject TraerOrdenes(string sIdConexion, WE8Persistencia.GSQL loSQL)
        {
            WE8Persistencia.conectBD goConectBD = new WE8Persistencia.conectBD(gsIdkatios);
            long lnTamanoRS = 0;
            string lsTextoError = "";
            string lsResultado = "";
            string sDetalleId = "";
            string lsRetorno = "{\"RESPUESTA\": \"NO HICE NADA\"}";
            bool lbError = false;

            Trace.we7Trace.GetInstance.escribir(1, "TraerOrdenes", "Entro");

            object lsSQL;

            System.Xml.XmlDocument oXmlIntegraciones = new System.Xml.XmlDocument();
            System.Xml.XmlDocument oXmlUbics = new System.Xml.XmlDocument();
            System.Xml.XmlDocument oXmlProds = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlRespuesta = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlUbic = new System.Xml.XmlDocument();

            // Selects the connection's configuration. FOR XML RAW with ROOT turns the row into a
            // RESPUESTA root holding one Integraciones element whose attributes are the selected
            // columns, which the XPath RESPUESTA/Integraciones reads. Only the row whose
            // TrxIntegraciones entry has TRX 'ACTOFER' matches, and most methods here repeat this
            // query.
            lsSQL = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) " +
                                " INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION " +
                                " WHERE I.IdKatios = '" + EscaparSQL(gsIdkatios) + "' AND I.Conexion = 'IFOOD' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + EscaparSQL(sIdConexion) + "'" +
                                " for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";

            Trace.we7Trace.GetInstance.escribir(1, "TraerOrdenes", lsSQL.ToString());

            // This call sits outside the try block, so an exception it raises reaches the caller
            // instead of becoming a RESPUESTA error.
            oXmlIntegraciones = loSQL.sql_SeleccionRegistrosXMLV2(lsSQL.ToString(), ref lnTamanoRS, ref lsTextoError);

            try
            {
                // With no matching row, SelectSingleNode returns null and this line throws. The
                // catch below logs the error, and the method returns that error.
                lsResultado = oXmlIntegraciones.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;

                // TramaEntrada holds JSON; this method needs its URL and an IDUBIC array whose
                // entries carry IdIfood.
                JObject jParams = JObject.Parse(lsResultado);

                // One polling request is sent per configured store. The try block encloses the
                // whole loop, so an exception on any store or event stops every store and event
                // after it.
                foreach (JToken jUbic in jParams["IDUBIC"])
                {
                    Trace.we7Trace.GetInstance.escribir(1, "TraerOrdenes", "Ubicacion: " + jUbic["IdIfood"].ToString());

                    // ServicePointManager.SecurityProtocol is process-wide, so this assignment
                    // also applies to every HTTPS connection the process opens afterwards.
                    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls | System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;
                    // %2C is the encoded comma, so the query asks for the three event codes PLC,
                    // CAN and CFM that are handled below.
                    var client = new RestClient(jParams["URL"].ToString() + "/order/v1.0/events:polling?" + "types=PLC%2CCAN%2CCFM");
                    client.Timeout = -1;

                    var request = new RestRequest(Method.GET);
                    // Limits the poll to the marketplace id of the current store.
                    request.AddHeader("x-polling-merchants", jUbic["IdIfood"].ToString());
                    request.AddHeader("Authorization", "Bearer " + token);
                    request.AddHeader("Content-Type", "application/json");

                    var response = client.Execute(request);

                    // Logs the HTTP status code of each poll. No status check follows, only the
                    // test for an empty body.
                    Trace.we7Trace.GetInstance.escribir(1, "TraerOrdenes", response.StatusCode.ToString());

                    string jResponse = response.Content;

                    // Wraps the body so that an array answer becomes the RESPUESTA property; for
                    // example [{...}] turns into { RESPUESTA: [{...}] }. Json.NET accepts the
                    // unquoted property name.
                    jResponse = "{ RESPUESTA: " + jResponse + "}";

                    // The test is on the raw content, since the wrapped string is never empty; a
                    // poll that returns no body is skipped.
                    if (response.Content != "")
                    {
                        JObject jRespuesta = JObject.Parse(jResponse);

                        // Each event is read for its code and orderId. Codes other than the three
                        // below are passed over without acknowledgment.
                        foreach (JToken jUbicOrd in jRespuesta["RESPUESTA"])
                        {


                            if (jUbicOrd["code"].ToString().Equals("PLC"))
                            {
                                // The acknowledgment endpoint takes an array, so the single event
                                // is wrapped, giving for example [ {"code":"PLC",...} ].
                                string jParamsPLC = "[ " + jUbicOrd.ToString() + " ]";
                                // The event is acknowledged before its details are fetched.
                                // ConfirmarOrden only logs its failures, so the event is still
                                // processed when acknowledgment fails.
                                ConfirmarOrden(sIdConexion, loSQL, jParamsPLC);

                                sDetalleId = jUbicOrd["orderId"].ToString();

                                // GetOrderDetails returns null when its request or parse fails;
                                // that null is passed on as is.
                                JObject jDetalle = GetOrderDetails(sIdConexion, loSQL, sDetalleId);

                                // PLC events are imported without the duplicate check that CFM
                                // events get in AceptarPedidoPre.
                                ImportarOrden(jDetalle);
                            }
                            else if (jUbicOrd["code"].ToString().Equals("CAN"))
                            {
                                string jParamsCAN = "[ " + jUbicOrd.ToString() + " ]";
                                ConfirmarOrden(sIdConexion, loSQL, jParamsCAN);

                                sDetalleId = jUbicOrd["orderId"].ToString();
                                // CAN events send only the order id to the hub; no details are
                                // fetched.
                                CancelarOrden(sDetalleId);
                            }
                            else if (jUbicOrd["code"].ToString().Equals("CFM"))
                            {
                                string jParamsCFM = "[ " + jUbicOrd.ToString() + " ]";
                                ConfirmarOrden(sIdConexion, loSQL, jParamsCFM);

                                sDetalleId = jUbicOrd["orderId"].ToString();

                                JObject jDetalle = GetOrderDetails(sIdConexion, loSQL, sDetalleId);

                                // Imports only when no IDORDENIFOOD record exists for the order.
                                // The JObject it returns is not used here.
                                AceptarPedidoPre(loSQL, jDetalle);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Events acknowledged earlier in this run stay acknowledged; the answer carries
                // only this exception's message.
                Trace.we7Trace.GetInstance.escribir(1, "TraerOrdenes", "Error" + ex.Message);
                lsRetorno = "{\"RESPUESTA\": \"" + ex.Message + "\"}";
                lbError = true;
            }

            // lbError decides the result, so the default NO HICE NADA never survives: the catch
            // has already replaced it with the error message, or it becomes OK here.
            if (!lbError && prdsOmitidos != "")
            {
                // The OMITIDOS value begins with a space before the text of prdsOmitidos.
                lsRetorno = "{\"RESPUESTA\": \"OK\", \"OMITIDOS\":\" " + prdsOmitidos + "\"}";
            }
            else if (!lbError)
            {
                lsRetorno = "{\"RESPUESTA\": \"OK\"}";
            }


            Trace.we7Trace.GetInstance.escribir(1, "TraerOrdenes", "Salio");

            return JObject.Parse(lsRetorno);
        }

        /// <summary>
        /// Posts the given JSON text, unchanged, as the acknowledgment body; TraerOrdenes passes a
        /// one-element array holding the polled event. Nothing is returned, and failures, including
        /// a missing configuration row, are only logged.
        /// </summary>
        public void ConfirmarOrden(string sIdConexion, WE8Persistencia.GSQL loSQL, string jParams)
        {
            WE8Persistencia.conectBD goConectBD = new WE8Persistencia.conectBD(gsIdkatios);
            long lnTamanoRS = 0;
            string lsTextoError = "";
            string lsResultado = "";

            Trace.we7Trace.GetInstance.escribir(1, "ConfirmarOrden", "Entro");

            object lsSQL;

            System.Xml.XmlDocument oXmlIntegraciones = new System.Xml.XmlDocument();
            System.Xml.XmlDocument oXmlUbics = new System.Xml.XmlDocument();
            System.Xml.XmlDocument oXmlProds = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlRespuesta = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlUbic = new System.Xml.XmlDocument();

            lsSQL = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) " +
                                " INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION " +
                                " WHERE I.IdKatios = '" + EscaparSQL(gsIdkatios) + "' AND I.Conexion = 'IFOOD' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + EscaparSQL(sIdConexion) + "'" +
                                " for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";

            Trace.we7Trace.GetInstance.escribir(1, "ConfirmarOrden", lsSQL.ToString());

            oXmlIntegraciones = loSQL.sql_SeleccionRegistrosXMLV2(lsSQL.ToString(), ref lnTamanoRS, ref lsTextoError);

            try
            {
                // Without a configuration row this throws; the catch logs it and no acknowledgment
                // is sent.
                lsResultado = oXmlIntegraciones.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;

                JObject jParams1 = JObject.Parse(lsResultado);

                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls | System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;
                // Acknowledgments go to the same configured base URL as the polling call.
                var client = new RestClient(jParams1["URL"].ToString() + "/order/v1.0/events/acknowledgment");
                client.Timeout = -1;
                var request = new RestRequest(Method.POST);
                request.AddHeader("Authorization", "Bearer " + token);
                request.AddHeader("Content-Type", "application/json");
                request.AddParameter("application/json", jParams, ParameterType.RequestBody);
                var response = client.Execute(request);
                // ResponseStatus tells whether the exchange completed, not the HTTP status code,
                // so a rejected acknowledgment still logs Completed.
                Trace.we7Trace.GetInstance.escribir(1, "ConfirmarOrden", response.ResponseStatus.ToString());

            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "ConfirmarOrden", "Error" + ex.Message);
            }


            Trace.we7Trace.GetInstance.escribir(1, "ConfirmarOrden", "Salio");
        }

        

        /// <summary>
        /// Asks the marketplace to cancel the order whose id is orderId["id"], sending a fixed
        /// reason and cancellation code. Returns OK once the request has been executed, or the
        /// exception message.
        /// </summary>
        public JObject cancelOrder(string sIdConexion, JObject orderId, WE8Persistencia.GSQL loSQL)
        {
            WE8Persistencia.conectBD goConectBD = new WE8Persistencia.conectBD(gsIdkatios);
            long lnTamanoRS = 0;
            string lsTextoError = "";
            string lsResultado = "";
            string lsRetorno = "{\"RESPUESTA\": \"NO HICE NADA\"}";
            
            Trace.we7Trace.GetInstance.escribir(1, "cancelOrder", "Entro");

            object lsSQL;
            
            System.Xml.XmlDocument oXmlIntegraciones = new System.Xml.XmlDocument();
            
            lsSQL = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) " +
                                " INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION " +
                                " WHERE I.IdKatios = '" + EscaparSQL(gsIdkatios) + "' AND I.Conexion = 'IFOOD' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + EscaparSQL(sIdConexion) + "'" +
                                " for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";

            // Runs before its trace line and outside the try block, so a database failure here
            // propagates to the caller.
            oXmlIntegraciones = loSQL.sql_SeleccionRegistrosXMLV2(lsSQL.ToString(), ref lnTamanoRS, ref lsTextoError);

            Trace.we7Trace.GetInstance.escribir(2, "cancelOrder", lsSQL.ToString());

            try
            {
                lsResultado = oXmlIntegraciones.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;

                JObject jParams = JObject.Parse(lsResultado);

                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls | System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;
                // A string JValue concatenates as its bare text. A missing id leaves an empty
                // segment, giving orders//requestCancellation.
                var client = new RestClient(jParams["URL"].ToString() + "/order/v1.0/orders/" + orderId["id"] + "/requestCancellation");
                client.Timeout = -1;

                var request = new RestRequest(Method.POST);
                request.AddHeader("Authorization", "Bearer " + token);
                request.AddHeader("Content-Type", "application/json");
                // Fixed body: every cancellation sends the same reason text and code 501.
                var jVar = "{" +
                                "  \"reason\": \"El restaurante ha cancelado el pedido.\"," +
                                " \"cancellationCode\": \"501\"" +
                                "}";


                request.AddParameter("application/json", jVar, ParameterType.RequestBody);
                var response = client.Execute(request);
                Trace.we7Trace.GetInstance.escribir(1, "cancelOrder", response.StatusDescription);
                // RestSharp's Execute returns the response instead of throwing on an HTTP error
                // status, so OK is set whatever the marketplace answered. Json.NET accepts the
                // unquoted RESPUESTA name.
                lsRetorno = "{RESPUESTA: \"OK\"}";
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "cancelOrder", "Error" + ex.Message);
                lsRetorno = "{\"RESPUESTA\": \"" + ex.Message + "\"}";

            }


            Trace.we7Trace.GetInstance.escribir(1, "cancelOrder", "Salio");

            return JObject.Parse(lsRetorno);
        }

        /// <summary>
        /// Fetches one order's full detail from the marketplace and returns the parsed body. Any
        /// failure, including a missing configuration row or a non-JSON body, returns null, so
        /// callers get no error message.
        /// </summary>
        public JObject GetOrderDetails(string sIdConexion, WE8Persistencia.GSQL loSQL, string idOrder)
        {
            JObject jDetalleOrden = null;
            WE8Persistencia.conectBD goConectBD = new WE8Persistencia.conectBD(gsIdkatios);
            long lnTamanoRS = 0;
            string lsTextoError = "";
            string lsResultado = "";
            Trace.we7Trace.GetInstance.escribir(1, "GetOrderDetails", "Entro");

            object lsSQL;

            System.Xml.XmlDocument oXmlIntegraciones = new System.Xml.XmlDocument();
            System.Xml.XmlDocument oXmlUbics = new System.Xml.XmlDocument();
            System.Xml.XmlDocument oXmlProds = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlRespuesta = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlUbic = new System.Xml.XmlDocument();

            lsSQL = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) " +
                                " INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION " +
                                " WHERE I.IdKatios = '" + EscaparSQL(gsIdkatios) + "' AND I.Conexion = 'IFOOD' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + EscaparSQL(sIdConexion) + "'" +
                                " for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";

            Trace.we7Trace.GetInstance.escribir(1, "GetOrderDetails", lsSQL.ToString());

            oXmlIntegraciones = loSQL.sql_SeleccionRegistrosXMLV2(lsSQL.ToString(), ref lnTamanoRS, ref lsTextoError);

            try
            {
                // With no configuration row this throws, and null is returned.
                lsResultado = oXmlIntegraciones.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;

                JObject jParams = JObject.Parse(lsResultado);
                

                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls | System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;
                // idOrder is appended as given, without URL encoding.
                var client = new RestClient(jParams["URL"].ToString() + "/order/v1.0/orders/" + idOrder);
                client.Timeout = -1;

                var request = new RestRequest(Method.GET);
                request.AddHeader("Authorization", "Bearer " + token);

                var response = client.Execute(request);

                // An error page or an empty body makes this parse throw, which leaves
                // jDetalleOrden null.
                jDetalleOrden = JObject.Parse(response.Content);

                Trace.we7Trace.GetInstance.escribir(1, "GetOrderDetails", response.ResponseStatus.ToString());
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "GetOrderDetails", "Error" + ex.Message);
            }

            Trace.we7Trace.GetInstance.escribir(1, "GetOrderDetails", "Salio");
            return jDetalleOrden;
        }
        /// <summary>
        /// Forwards an order detail to the hub import endpoint. Errors are only logged, so callers
        /// cannot tell whether the import succeeded.
        /// </summary>
        public void ImportarOrden(JObject orderDetail)
        {
            Trace.we7Trace.GetInstance.escribir(1, "ImportarOrden", "Entro");

            try
            {
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls | System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;
                // The hub base URL comes from the URLHub app setting, and no Authorization header
                // is sent to the hub.
                var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLHub"] + "/ServGenerales/General/importarData/FF/VENTAIFOOD");
                client.Timeout = -1;
                var request = new RestRequest(Method.POST);
                request.AddHeader("Content-Type", "application/json");
                // The JObject itself is handed to RestSharp as the request body.
                request.AddParameter("application/json", orderDetail, ParameterType.RequestBody);
                var response = client.Execute(request);
                // Logs only whether the exchange completed; the hub's answer body is not read.
                Trace.we7Trace.GetInstance.escribir(1, "ImportarOrden", response.ResponseStatus.ToString());
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "ImportarOrden", "Error" + ex.Message);
            }

            Trace.we7Trace.GetInstance.escribir(1, "ImportarOrden", "Salio");
        }

        /// <summary>
        /// Tells the hub, by order id only, that an order was cancelled on the marketplace side.
        /// Errors are only logged.
        /// </summary>
        public void CancelarOrden(string idOrden)
        {
            Trace.we7Trace.GetInstance.escribir(1, "CancelarOrden", "Entro");

            try
            {
                // Built by concatenation, so an id of 123 gives { "idOrden" : "123" }.
                string oCancelar = "{ \"idOrden\" : \"" + idOrden + "\" }";
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls | System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;
                // Uses the same hub base URL as ImportarOrden, with the CANCELARORDEN target.
                var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLHub"] + "/ServGenerales/General/importarData/FF/CANCELARORDEN");
                client.Timeout = -1;
                var request = new RestRequest(Method.POST);
                request.AddHeader("Content-Type", "application/json");
                request.AddParameter("application/json", oCancelar, ParameterType.RequestBody);
                var response = client.Execute(request);
                Trace.we7Trace.GetInstance.escribir(1, "CancelarOrden", response.ResponseStatus.ToString());
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "CancelarOrden", "Error" + ex.Message);
            }

            Trace.we7Trace.GetInstance.escribir(1, "CancelarOrden", "Salio");
        }


        /// <summary>
        /// Publishes availability for each SKU in jParams["PRDS"], using the DISPONIBILIDAD value
        /// stored for ubicacion '1'. Configuration is read from the row with Conexion = 'IFOOD',
        /// like the other methods here.
        /// </summary>
        public JObject actualizarOferta(string sIdConexion, JObject jParams, WE8Persistencia.GSQL loSQL)
        {

            WE8Persistencia.conectBD goConectBD = new WE8Persistencia.conectBD(gsIdkatios);
            long lnTamanoRS = 0;
            string lsTextoError = "";
            string lsResultado;
            string lsResultadoJParams;
            string lsRetorno = "{\"RESPUESTA\": \"NO HICE NADA\"}";

            Trace.we7Trace.GetInstance.escribir(1, "actualizarOferta", "Entro");

            object lsSQL;

            System.Xml.XmlDocument oXmlIntegraciones = new System.Xml.XmlDocument();
            System.Xml.XmlDocument oXmlUbics = new System.Xml.XmlDocument();
            System.Xml.XmlDocument oXmlProds = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlRespuesta = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlUbic = new System.Xml.XmlDocument();

            lsSQL = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) " +
                                " INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION " +
                                " WHERE I.IdKatios = '" + EscaparSQL(gsIdkatios) + "' AND I.Conexion = 'IFOOD' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + EscaparSQL(sIdConexion) + "'" +
                                " for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";

            Trace.we7Trace.GetInstance.escribir(1, "actualizarOferta", lsSQL.ToString());

            oXmlIntegraciones = loSQL.sql_SeleccionRegistrosXMLV2(lsSQL.ToString(), ref lnTamanoRS, ref lsTextoError);

            try
            {
                // FOR XML RAW leaves out NULL columns. A NULL TramaEntrada or RPTEMPLATEIN
                // therefore drops the attribute, Attributes returns null and .Value throws, so
                // both columns must be filled for this method.
                lsResultado = oXmlIntegraciones.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;
                lsResultadoJParams = oXmlIntegraciones.SelectSingleNode("RESPUESTA/Integraciones").Attributes["RPTEMPLATEIN"].Value;

                // RPTEMPLATEIN must also be valid JSON, or this parse throws and the method
                // returns the error.
                JObject jRPTEMPLATEIN = JObject.Parse(lsResultadoJParams);
                JObject jConfiguracion = JObject.Parse(lsResultado);

                // The PATCH body is built as text: each product adds one object followed by ", ",
                // and the trailing separator is trimmed after the loop.
                string jProdsIfood = "[";

                // jParams must hold a PRDS array whose entries carry SKU.
                foreach (JToken jPrd in jParams["PRDS"])
                {

                        // One query runs per product, reading its DISPONIBILIDAD at ubicacion '1'
                        // only.
                        lsSQL = "SELECT Valor FROM M3SaldosItemUb WITH(NOLOCK) " +
                                                "WHERE IdKatios = '" + EscaparSQL(gsIdkatios) + "'" +
                                                " AND concepto = 'DISPONIBILIDAD' " +
                                                "AND ubicacion = '1' AND item = '" + EscaparSQL(Convert.ToString(jPrd["SKU"])) + "'" +
                                                " for xml RAW('DISPONIBILIDAD'), ROOT('RESPUESTA'), TYPE";

                        Trace.we7Trace.GetInstance.escribir(1, "actualizarOferta", lsSQL.ToString());
                        oXmlUbics = loSQL.sql_SeleccionRegistrosXMLV2(lsSQL.ToString(), ref lnTamanoRS, ref lsTextoError);

                        // A product with no such row makes this throw. The whole loop is then
                        // abandoned and nothing is sent, not even the products already processed.
                        string disponibilidad = oXmlUbics.SelectSingleNode("RESPUESTA/DISPONIBILIDAD").Attributes["Valor"].Value;

                        // Only the exact text 1 counts as available; any other value, such as 0 or
                        // 1.00, marks the product UNAVAILABLE.
                        if (disponibilidad.Equals("1"))
                        {
                            jProdsIfood += "{" +
                                               " \"externalCode\": \"" + jPrd["SKU"] + "\", " +
                                               " \"status\": \"AVAILABLE\"" +
                                               " }, ";
                        }
                        else
                        {
                            jProdsIfood += "{" +
                                               " \"externalCode\": \"" + jPrd["SKU"] + "\", " +
                                               " \"status\": \"UNAVAILABLE\"" +
                                               " }, ";
                        }
                }


                // For SKU A with value 1 and SKU B with value 0, the text ends in "}, " and
                // becomes [{ "externalCode": "A", "status": "AVAILABLE" }, { "externalCode": "B",
                // "status": "UNAVAILABLE" }]. With no products the result is [].
                jProdsIfood = jProdsIfood.TrimEnd(' ', ',') + "]";


                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls | System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;
                // Always targets the first store in IDUBIC, however many stores are configured.
                var client = new RestClient(jConfiguracion["URL"].ToString() + "/catalog/v1.0/merchants/" + jConfiguracion["IDUBIC"][0]["IdIfood"] + "/products/status");
                client.Timeout = -1;

                var request = new RestRequest(Method.PATCH);

                // This catalog call sends the token in an x-authorization header; the order and
                // merchant calls send it in Authorization.
                request.AddHeader("x-authorization", "Bearer " + token);
                request.AddHeader("Content-Type", "application/json");
                request.AddParameter("application/json", jProdsIfood, ParameterType.RequestBody);

                var response = client.Execute(request);
                // OK is set once Execute returns; the response is not inspected.
                lsRetorno = "{\"RESPUESTA\": \"OK\" }";

            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "actualizarOferta", "Error" + ex.Message);
                lsRetorno = "{\"RESPUESTA\": \"" + ex.Message + "\"}";

            }

            Trace.we7Trace.GetInstance.escribir(1, "actualizarOferta", "Salio");

            return JObject.Parse(lsRetorno);


        }

        /// <summary>
        /// Requests a new access token with the client credentials from the configuration and
        /// stores it in the TOKEN row of TrxIntegraciones. Answers OK only when that UPDATE reports
        /// success; otherwise it answers with the exception message or NO HICE NADA.
        /// </summary>
        public JObject getToken(string sIdConexion, WE8Persistencia.GSQL loSQL)
        {

            WE8Persistencia.conectBD goConectBD = new WE8Persistencia.conectBD(gsIdkatios);
            long lnTamanoRS = 0;
            string lsTextoError = "";
            string lsResultado = "";
            string lsRetorno = "{\"RESPUESTA\": \"NO HICE NADA\"}";
            bool lbRetorno = false;

            Trace.we7Trace.GetInstance.escribir(1, "getToken", "Entro");

            object lsSQL;

            System.Xml.XmlDocument oXmlIntegraciones = new System.Xml.XmlDocument();
            System.Xml.XmlDocument oXmlUbics = new System.Xml.XmlDocument();
            System.Xml.XmlDocument oXmlProds = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlRespuesta = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlUbic = new System.Xml.XmlDocument();

            lsSQL = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) " +
                                " INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION " +
                                " WHERE I.IdKatios = '" + EscaparSQL(gsIdkatios) + "' AND I.Conexion = 'IFOOD' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + EscaparSQL(sIdConexion) + "'" +
                                " for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";

            Trace.we7Trace.GetInstance.escribir(1, "getToken", lsSQL.ToString());

            oXmlIntegraciones = loSQL.sql_SeleccionRegistrosXMLV2(lsSQL.ToString(), ref lnTamanoRS, ref lsTextoError);

            try
            {
                lsResultado = oXmlIntegraciones.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;

                JObject jParams = JObject.Parse(lsResultado);

                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls | System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;
                // The authentication URL is its own setting, not the configured URL used by the
                // other calls.
                var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLTokenIfood"]);
                client.Timeout = -1;

                var request = new RestRequest(Method.POST);

                // client_id and client_secret come from the TramaEntrada JSON; on a POST,
                // RestSharp sends these parameters in the form body.
                request.AddParameter("clientId", jParams["client_id"]);
                request.AddParameter("clientSecret", jParams["client_secret"]);
                // The grant type is fixed to client credentials.
                request.AddParameter("grantType", "client_credentials");

                IRestResponse response = client.Execute(request);

                string jResponse = response.Content;

                // An empty or non-JSON body makes this parse throw, so the emptiness test below is
                // only reached after a successful parse.
                JObject jToken = JObject.Parse(jResponse);

                if (response.Content != "")
                {
                    // Stores accessToken in RPTEMPLATEOUT together with the update time. A missing
                    // accessToken converts to an empty string and is stored as such. The token
                    // field of this instance does not change; llamarToken reads this row only when
                    // a new instance is built.
                    lsSQL = "UPDATE TRXINTEGRACIONES SET RPTEMPLATEOUT='" + EscaparSQL(Convert.ToString(jToken["accessToken"])) + "', FUltActualizacion=GETDATE() WHERE IdKatios='" + EscaparSQL(gsIdkatios) + "' AND IdConexion='" + EscaparSQL(sIdConexion) + "' AND TRX='TOKEN'";

                    Trace.we7Trace.GetInstance.escribir(1, "getToken", "Actualizando token de acceso");

                    // lbRetorno holds the success flag reported by SQL_EjecutaSentencia.
                    lbRetorno = loSQL.SQL_EjecutaSentencia(lsSQL.ToString(), ref lnTamanoRS, ref lsTextoError);
                }

            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "getToken", "Error" + ex.Message);
                lsRetorno = "{\"RESPUESTA\": \"" + ex.Message + "\"}";

            }
            // A successful UPDATE replaces any earlier text with OK; after a failed one, the
            // default or the error message stays.
            if (lbRetorno)
            {
                lsRetorno = "{\"RESPUESTA\": \"OK\"}";
            }
            Trace.we7Trace.GetInstance.escribir(1, "getToken", "Salio");

            return JObject.Parse(lsRetorno);


        }

        /// <summary>
        /// Returns the marketplace status for the store whose IdFenvalio equals sIdUbi, wrapped under
        /// RESPUESTA. If no store matches, the default NO HICE NADA answer is returned without
        /// calling the API.
        /// </summary>
        public JObject storeStatus(string sIdConexion, WE8Persistencia.GSQL loSQL, string sIdUbi)
        {
            WE8Persistencia.conectBD goConectBD = new WE8Persistencia.conectBD(gsIdkatios);
            long lnTamanoRS = 0;
            string lsTextoError = "";
            string lsResultado = "";
            string lsRetorno = "{\"RESPUESTA\": \"NO HICE NADA\"}";
            string sIdIfood = "";

            Trace.we7Trace.GetInstance.escribir(1, "storeStatus", "Entro");

            object lsSQL;

            System.Xml.XmlDocument oXmlIntegraciones = new System.Xml.XmlDocument();

            lsSQL = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) " +
                                " INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION " +
                                " WHERE I.IdKatios = '" + EscaparSQL(gsIdkatios) + "' AND I.Conexion = 'IFOOD' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + EscaparSQL(sIdConexion) + "'" +
                                " for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";

            Trace.we7Trace.GetInstance.escribir(1, "storeStatus", lsSQL.ToString());

            oXmlIntegraciones = loSQL.sql_SeleccionRegistrosXMLV2(lsSQL.ToString(), ref lnTamanoRS, ref lsTextoError);

            try
            {
                lsResultado = oXmlIntegraciones.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;

                JObject jParams = JObject.Parse(lsResultado);
                

                // The first store whose IdFenvalio equals sIdUbi exactly, by ordinal and
                // case-sensitive comparison, supplies its marketplace id.
                foreach (JToken jUbic in jParams["IDUBIC"])
                {
                    if (jUbic["IdFenvalio"].ToString().Equals(sIdUbi))
                    {
                        sIdIfood = jUbic["IdIfood"].ToString();
                        break;
                    }
                }

                // An empty sIdIfood means no store matched, or the match had an empty IdIfood;
                // either way no request is made.
                if (sIdIfood != "")
                {
                    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls | System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;
                    var client = new RestClient(jParams["URL"].ToString() + "/merchant/v1.0/merchants/" + sIdIfood + "/status");
                    client.Timeout = -1;

                    var request = new RestRequest(Method.GET);
                    request.AddHeader("Authorization", "Bearer " + token);

                    var response = client.Execute(request);
                    // Both the status description and the raw body are logged.
                    Trace.we7Trace.GetInstance.escribir(1, "storeStatus", response.StatusDescription);
                    Trace.we7Trace.GetInstance.escribir(1, "storeStatus", response.Content);
                    // The body is inserted raw. An empty or non-JSON body makes the parse below
                    // throw, and the catch then returns the error.
                    lsRetorno = "{RESPUESTA: " + response.Content + "}";
                    // This parse only validates. Its result is discarded, and the return statement
                    // parses lsRetorno again.
                    JObject.Parse(lsRetorno);

                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir(1, "storeStatus", "No se encontró el id de la tienda de iFood.");
                }
        }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "storeStatus", "Error" + ex.Message);
                lsRetorno = "{\"RESPUESTA\": \"" + ex.Message + "\"}";

            }

            Trace.we7Trace.GetInstance.escribir(1, "storeStatus", "Salio");

            return JObject.Parse(lsRetorno);
        }

        /// <summary>
        /// Posts to the order's confirm endpoint, with no body, using orderId["id"]. Returns OK
        /// once the request has run, whatever the HTTP status, or the exception message.
        /// </summary>
        public JObject EmpezarPreparacion(string sIdConexion, JObject orderId, WE8Persistencia.GSQL loSQL)
        {
            WE8Persistencia.conectBD goConectBD = new WE8Persistencia.conectBD(gsIdkatios);
            long lnTamanoRS = 0;
            string lsTextoError = "";
            string lsResultado = "";
            string lsRetorno = "{\"RESPUESTA\": \"NO HICE NADA\"}";
            string sIdIfood = "";

            Trace.we7Trace.GetInstance.escribir(1, "EmpezarPreparacion", "Entro");

            object lsSQL;

            System.Xml.XmlDocument oXmlIntegraciones = new System.Xml.XmlDocument();

            lsSQL = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) " +
                                " INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION " +
                                " WHERE I.IdKatios = '" + EscaparSQL(gsIdkatios) + "' AND I.Conexion = 'IFOOD' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + EscaparSQL(sIdConexion) + "'" +
                                " for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";

            // Runs outside the try block, so a database failure here reaches the caller.
            oXmlIntegraciones = loSQL.sql_SeleccionRegistrosXMLV2(lsSQL.ToString(), ref lnTamanoRS, ref lsTextoError);
            Trace.we7Trace.GetInstance.escribir(2, "EmpezarPreparacion", lsSQL.ToString());
            try
            {
                lsResultado = oXmlIntegraciones.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;

                JObject jParams = JObject.Parse(lsResultado);


                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls | System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;
                // orderId["id"] is inserted as bare text; a missing id leaves an empty path
                // segment.
                var client = new RestClient(jParams["URL"].ToString() + "/order/v1.0/orders/" + orderId["id"] + "/confirm");
                client.Timeout = -1;

                var request = new RestRequest(Method.POST);
                request.AddHeader("Authorization", "Bearer " + token);

                var response = client.Execute(request);
                Trace.we7Trace.GetInstance.escribir(1, "EmpezarPreparacion", response.StatusDescription);
                lsRetorno = "{RESPUESTA: \"OK\"}";

            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "EmpezarPreparacion", "Error" + ex.Message);
                lsRetorno = "{\"RESPUESTA\": \"" + ex.Message + "\"}";

            }
            Trace.we7Trace.GetInstance.escribir(1, "EmpezarPreparacion", "Salio");

            return JObject.Parse(lsRetorno);


        }

        /// <summary>
        /// Posts to the order's dispatch endpoint with no body. As in EmpezarPreparacion, OK means
        /// the request was executed, not that it was accepted.
        /// </summary>
        public JObject EntregarPedido(string sIdConexion, JObject orderId, WE8Persistencia.GSQL loSQL)
        {

            WE8Persistencia.conectBD goConectBD = new WE8Persistencia.conectBD(gsIdkatios);
            long lnTamanoRS = 0;
            string lsTextoError = "";
            string lsResultado = "";
            string lsRetorno = "{\"RESPUESTA\": \"NO HICE NADA\"}";

            Trace.we7Trace.GetInstance.escribir(1, "EntregarPedido", "Entro");

            object lsSQL;

            System.Xml.XmlDocument oXmlIntegraciones = new System.Xml.XmlDocument() ;

            lsSQL = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) " +
                                " INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION " +
                                " WHERE I.IdKatios = '" + EscaparSQL(gsIdkatios) + "' AND I.Conexion = 'IFOOD' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + EscaparSQL(sIdConexion) + "'" +
                                " for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";

            oXmlIntegraciones = loSQL.sql_SeleccionRegistrosXMLV2(lsSQL.ToString(), ref lnTamanoRS, ref lsTextoError);
            Trace.we7Trace.GetInstance.escribir(2, "EntregarPedido", lsSQL.ToString());
            try
            {
                lsResultado = oXmlIntegraciones.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;

                JObject jParams = JObject.Parse(lsResultado);


                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls | System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;
                // The order id is taken from orderId["id"], as in EmpezarPreparacion.
                var client = new RestClient(jParams["URL"].ToString() + "/order/v1.0/orders/" + orderId["id"] + "/dispatch");
                client.Timeout = -1;

                var request = new RestRequest(Method.POST);
                request.AddHeader("Authorization", "Bearer " + token);

                var response = client.Execute(request);
                Trace.we7Trace.GetInstance.escribir(1, "EntregarPedido", response.StatusDescription);
                lsRetorno = "{RESPUESTA: \"OK\"}";

            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "EntregarPedido", "Error" + ex.Message);
                lsRetorno = "{\"RESPUESTA\": \"" + ex.Message + "\"}";

            }
            Trace.we7Trace.GetInstance.escribir(1, "EntregarPedido", "Salio");

            return JObject.Parse(lsRetorno);

        }

        /// <summary>
        /// Imports an order only if no M3PDinamicas row named IDORDENIFOOD holds its id. This
        /// method only reads that table and writes no such row itself.
        /// </summary>
        public JObject AceptarPedidoPre(WE8Persistencia.GSQL loSQL, JObject detalleOrden)
        {

            WE8Persistencia.conectBD goConectBD = new WE8Persistencia.conectBD(gsIdkatios);
            long lnTamanoRS = 0;
            string lsTextoError = "";
            string lsRetorno = "{\"RESPUESTA\": \"NO HICE NADA\"}";

            Trace.we7Trace.GetInstance.escribir(1, "AceptarPedidoPre", "Entro");

            object lsSQL;

            System.Xml.XmlDocument oXmlValid = new System.Xml.XmlDocument();
            try
            {
                // detalleOrden["id"] is read inside the try block, so a null detalleOrden from a
                // failed GetOrderDetails ends in the catch and is reported as an error.
                lsSQL = "SELECT * FROM M3PDinamicas WITH(NOLOCK) " +
                                        "WHERE IdKatios = '" + EscaparSQL(gsIdkatios) + "'" + 
                                        " AND NOMBRE = 'IDORDENIFOOD' " +
                                        "AND VALOR='" + EscaparSQL(detalleOrden["id"].ToString())+"'"+
                                        " for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";


                oXmlValid = loSQL.sql_SeleccionRegistrosXMLV2(lsSQL.ToString(), ref lnTamanoRS, ref lsTextoError);

                Trace.we7Trace.GetInstance.escribir(2, "AceptarPedidoPre", oXmlValid.ToString());

                // An empty InnerXml is taken to mean no row. Any returned row means the order is
                // already recorded, and it is not imported again.
                if (oXmlValid.InnerXml.Equals(""))
                {
                    ImportarOrden(detalleOrden);
                    Trace.we7Trace.GetInstance.escribir(1, "AceptarPedidoPre", "No existía orden, creando a partir de preparación.");
                }
                else
                    Trace.we7Trace.GetInstance.escribir(4, "AceptarPedidoPre", "La orden ya existía.");

                // OK covers both outcomes. ImportarOrden only logs its failures, so an import
                // error still answers OK.
                lsRetorno = "{RESPUESTA: \"OK\"}";

            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "AceptarPedidoPre", "Error" + ex.Message);
                lsRetorno = "{\"RESPUESTA\": \"" + ex.Message + "\"}";
            }
 
            Trace.we7Trace.GetInstance.escribir(1, "AceptarPedidoPre", "Salio");

            return JObject.Parse(lsRetorno);
        }

        /// <summary>
        /// Reads the stored access token for sIdConexion from RPTEMPLATEOUT of its TOKEN row.
        /// Returns an empty string when the row or the value is missing.
        /// </summary>
        private string llamarToken(string sIdConexion)
        {
            long lnTamanoRS = 0;
            string lsTextoError = "";
            // Uses the goConectBD field, so the constructor must assign it before calling this
            // method.
            string lsConexion = goConectBD.getEmpresaBDat();
            string lsToken = "";
            // The constructor receives no GSQL, so one is created here from the company connection
            // string.
            WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(lsConexion);
            System.Xml.XmlDocument oXmlUbics = new System.Xml.XmlDocument();

            Trace.we7Trace.GetInstance.escribir(1, "llamarToken", "Entro");

            object sSQL = "SELECT RPTEMPLATEOUT FROM TRXINTEGRACIONES WITH(NOLOCK) WHERE IdKatios='" + EscaparSQL(gsIdkatios) + "' AND IdConexion='" + EscaparSQL(sIdConexion) + "' AND TRX='TOKEN'" +
                            " for xml RAW('Token'), ROOT('RESPUESTA'), TYPE";

            Trace.we7Trace.GetInstance.escribir(1, "llamarToken", sSQL.ToString());
            try
            {
                oXmlUbics = loSQL.sql_SeleccionRegistrosXMLV2(sSQL.ToString(), ref lnTamanoRS, ref lsTextoError);

                // With no TOKEN row, SelectSingleNode returns null and this throws; the catch logs
                // it and lsToken stays empty.
                lsToken = oXmlUbics.SelectSingleNode("RESPUESTA/Token").Attributes["RPTEMPLATEOUT"].Value;
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "getToken", "Error" + ex.Message);
            }


            return lsToken;
        }

        /// <summary>
        /// Does the same store lookup as storeStatus but reads the store's general merchant record
        /// instead of its status. Returns the body under RESPUESTA, NO HICE NADA when no store
        /// matches, or the exception message.
        /// </summary>
        public JObject TraerInforMerchant(string sIdConexion, WE8Persistencia.GSQL loSQL, string sIdUbi)
        {
            WE8Persistencia.conectBD goConectBD = new WE8Persistencia.conectBD(gsIdkatios);
            long lnTamanoRS = 0;
            string lsTextoError = "";
            string lsResultado = "";
            string lsRetorno = "{\"RESPUESTA\": \"NO HICE NADA\"}";
            string sIdIfood = "";

            Trace.we7Trace.GetInstance.escribir(1, "TraerInforMerchant", "Entro");

            object lsSQL;

            System.Xml.XmlDocument oXmlIntegraciones = new System.Xml.XmlDocument();

            lsSQL = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) " +
                                " INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION " +
                                " WHERE I.IdKatios = '" + EscaparSQL(gsIdkatios) + "' AND I.Conexion = 'IFOOD' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + EscaparSQL(sIdConexion) + "'" +
                                " for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";

            Trace.we7Trace.GetInstance.escribir(1, "TraerInforMerchant", lsSQL.ToString());

            oXmlIntegraciones = loSQL.sql_SeleccionRegistrosXMLV2(lsSQL.ToString(), ref lnTamanoRS, ref lsTextoError);

            try
            {
                lsResultado = oXmlIntegraciones.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;

                JObject jParams = JObject.Parse(lsResultado);


                // Exact match on IdFenvalio; the first matching store wins.
                foreach (JToken jUbic in jParams["IDUBIC"])
                {
                    if (jUbic["IdFenvalio"].ToString().Equals(sIdUbi))
                    {
                        sIdIfood = jUbic["IdIfood"].ToString();

                        break;
                    }
                }

                if (sIdIfood != "")
                {
                    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls | System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;
                    // Has no trailing segment, so it addresses the merchant record itself.
                    var client = new RestClient(jParams["URL"].ToString() + "/merchant/v1.0/merchants/" + sIdIfood );
                    client.Timeout = -1;

                    var request = new RestRequest(Method.GET);
                    request.AddHeader("Authorization", "Bearer " + token);

                    var response = client.Execute(request);
                    Trace.we7Trace.GetInstance.escribir(1, "TraerInforMerchant", response.StatusDescription);
                    Trace.we7Trace.GetInstance.escribir(1, "TraerInforMerchant", response.Content);
                    // The response content is embedded without quoting. Any non-JSON body makes
                    // the JObject.Parse below throw, and the catch then returns the error.
                    lsRetorno = "{RESPUESTA: " + response.Content + "}";
                    // This parse only validates; the return statement parses lsRetorno again.
                    JObject.Parse(lsRetorno);

                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir(1, "TraerInforMerchant", "No se encontró el id de la tienda de iFood.");
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "storeStatus", "Error" + ex.Message);
                lsRetorno = "{\"RESPUESTA\": \"" + ex.Message + "\"}";

            }

            Trace.we7Trace.GetInstance.escribir(1, "storeStatus", "Salio");

            return JObject.Parse(lsRetorno);
        }
    }
}
