/*
 * Calls the Uber endpoints on behalf of one tenant, gsIdkatios, with a token read once in the
 * constructor from the TOKEN row under IdConexion 'FFUBER'. ConfirmarPedido and EntregarPedido
 * look up the connection's TramaEntrada JSON through the ACTOFER query, then call the order
 * endpoints. refreshToken requests a client-credentials token and writes it to RPTEMPLATEOUT of
 * that connection's TOKEN row, the column llamarToken reads. A refreshed token therefore reaches
 * order calls only through a newly constructed RNUber. Each public method returns {"RESPUESTA":
 * ...} as a JObject.
 */
using System;
using Newtonsoft.Json.Linq;
using RestSharp;
using System.Net;
using WE8Persistencia;

namespace Websites.Negocio
{
    /// <summary>
    /// Holds the tenant key and one bearer token, fixed at construction, for all order calls made
    /// by the instance.
    /// </summary>
    public class RNUber
    {
        private readonly string gsIdkatios;
        private string gsConexion;
        /// <summary>
        /// Not updated by refreshToken, so an instance keeps the token it started with.
        /// </summary>
        private string token;
        private conectBD goConectBD;
        public RNUber(string IdKatios)
        {
            this.gsIdkatios = IdKatios;
            this.goConectBD = new conectBD(this.gsIdkatios);
            this.gsConexion = this.goConectBD.getEmpresaBDat();
            // llamarToken swallows its own errors, so construction succeeds with an empty token
            // when no row exists.
            this.token = this.llamarToken();

        }
        /// <summary>
        /// Accepts the order given by idOrden["id"] on Uber. The reply is {"RESPUESTA": "OK"}
        /// only when the platform accepts the call; a failed lookup or call returns the error,
        /// and a rejected reply returns "NO HICE NADA".
        /// </summary>
        public JObject ConfirmarPedido(string sIdConexion,JObject idOrden, GSQL loSQL)
        {
            conectBD localConnBD = new conectBD(this.gsIdkatios);
            long sqlRegistrosAfectados = 0;
            string sqlMensajeError = "";
            string sSql;
            string result = "{\"RESPUESTA\": \"NO HICE NADA\"}";
            // Set only from the HTTP outcome. An exception leaves it false, so the error message
            // survives to the end.
            bool aceptado = false;
            Trace.we7Trace.GetInstance.escribir(1, "ConfirmarPedido", "Entro");
            object Sqltrx;
            System.Xml.XmlDocument xmlTrx = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xml = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlRTemplateIn = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlRepuestaTrx = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlpago = new System.Xml.XmlDocument();
            
            // The same lookup as in RNDidi, but filtered on Conexion 'UBER'. A missing row or a
            // NULL TramaEntrada makes the XPath read below throw.
            Sqltrx = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION WHERE I.IdKatios = '"+sqlTexto(this.gsIdkatios)+ "' AND I.Conexion = 'UBER' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='"+ sqlTexto(sIdConexion) + "' for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";
            Trace.we7Trace.GetInstance.escribir(1, "ConfirmarPedido", Sqltrx.ToString());
            // Runs outside the try, so any exception from the query goes to the caller.
            xmlTrx = loSQL.sql_SeleccionRegistrosXMLV2(Sqltrx.ToString(), ref sqlRegistrosAfectados, ref sqlMensajeError);

            try
            {
                sSql = xmlTrx.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;
                JObject jTramaIn = JObject.Parse(sSql);


                // A process-wide setting that affects every later HTTPS call in the application.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                var client = new RestClient(jTramaIn["URL"] + "/v1/eats/orders/" + idOrden["id"] + "/accept_pos_order");
                client.Timeout = -1;
                var request = new RestRequest(Method.POST);
                // With an empty token the header becomes just "Bearer ", and the call's result
                // depends on how Uber answers that.
                request.AddHeader("Authorization", "Bearer " + token);
                request.AddHeader("Content-Type", "application/json");

                // Fixed JSON body carrying the acceptance reason text sent with every accept.
                var body = @"{
   ""reason"": ""La orden ha sido aceptada.""
}";
                request.AddParameter("application/json", body, ParameterType.RequestBody);
                IRestResponse response = client.Execute(request);
                Trace.we7Trace.GetInstance.escribir(3, "ConfirmarPedido", response.ErrorMessage + "-" + response.StatusCode.ToString() + "-" + response.Content);
                // In RestSharp, IsSuccessful requires a completed response with a 2xx status. A
                // 401 or a network failure leaves the result "NO HICE NADA".
                aceptado = response.IsSuccessful;
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "ConfirmarPedido","Error" + ex.Message);
                // Returned to the caller as the reply.
                result = "{\"RESPUESTA\": \"" + ex.Message + "\"}";
            }


            // Success is reported only when the platform accepted the call.
            if (aceptado)
            {
                result = "{\"RESPUESTA\": \"OK\"}";
            }
            Trace.we7Trace.GetInstance.escribir(1, "ConfirmarPedido", "Salio");
            return JObject.Parse(result);
        }

        /// <summary>
        /// Looks up the connection row with Conexion 'DIDI' and POSTs to /v1/order/order/ready with
        /// this instance's token in the query string. It returns OK whenever Execute completes.
        /// </summary>
        public JObject EntregarPedido(string sIdConexion, JObject idOrden, GSQL loSQL)
        {
            conectBD localConnBD = new conectBD(this.gsIdkatios);
            long sqlRegistrosAfectados = 0;
            string sqlMensajeError = "";
            string sSql;
            string result = "{\"RESPUESTA\": \"NO HICE NADA\"}";
            Trace.we7Trace.GetInstance.escribir(1, "EntregarPedido", "Entro");
            object Sqltrx;
            System.Xml.XmlDocument xmlTrx = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xml = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlRTemplateIn = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlRepuestaTrx = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlpago = new System.Xml.XmlDocument();

            // Filters on Conexion 'DIDI', so sIdConexion must name a DIDI connection row for this
            // tenant, or the XPath read below throws.
            Sqltrx = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION WHERE I.IdKatios = '" + sqlTexto(this.gsIdkatios) + "' AND I.Conexion = 'DIDI' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + sqlTexto(sIdConexion) + "' for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";
            Trace.we7Trace.GetInstance.escribir(1, "EntregarPedido", Sqltrx.ToString());
            xmlTrx = loSQL.sql_SeleccionRegistrosXMLV2(Sqltrx.ToString(), ref sqlRegistrosAfectados, ref sqlMensajeError);

            try
            {
                sSql = xmlTrx.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;
                JObject jTramaIn = JObject.Parse(sSql);


                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                // Token and order id are concatenated into the query string without encoding.
                var client = new RestClient(jTramaIn["URL"] + "/v1/order/order/ready?auth_token=" + this.token + "&order_id=" + idOrden["id"]);
                client.Timeout = -1;
                var request = new RestRequest(Method.POST);

                IRestResponse response = client.Execute(request);
                Trace.we7Trace.GetInstance.escribir(1, "EntregarPedido", response.Content);
                // Set regardless of the status code, because Execute does not throw on HTTP
                // errors.
                result = "{\"RESPUESTA\": \"OK\"}";



            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "EntregarPedido", "Error" + ex.Message);
                result = "{\"RESPUESTA\": \"" + ex.Message + "\"}";
            }
            
            Trace.we7Trace.GetInstance.escribir(1, "EntregarPedido", "Salio");
            // result is OK when the call completes and the error message when an exception is
            // thrown. An exception message containing a double
            // quote makes JObject.Parse throw here.
            return JObject.Parse(result);
        }
        /// <summary>
        /// Fetches a new client-credentials token and stores it in the connection's TOKEN row. It
        /// returns OK only when that UPDATE reports success, the exception message on failure, and
        /// otherwise "NO HICE NADA".
        /// </summary>
        public JObject refreshToken(string sIdConexion, GSQL loSQL)
        {
            conectBD localConnBD = new conectBD(this.gsIdkatios);
            long sqlRegistrosAfectados = 0;
            string sqlMensajeError = "";
            string sSql;
            string result = "{\"RESPUESTA\": \"NO HICE NADA\"}";
            bool actualizado = false;
            Trace.we7Trace.GetInstance.escribir(1, "refreshToken", "Entro");
            Trace.we7Trace.GetInstance.escribir(1, "refreshToken", sIdConexion);
            object Sqltrx;
            System.Xml.XmlDocument xmlTrx = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xml = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlRTemplateIn = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlRepuestaTrx = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlpago = new System.Xml.XmlDocument();

            // Reads TramaEntrada for the UBER connection. Only the client_id, client_secret and
            // scopes keys are used.
            Sqltrx = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION WHERE I.IdKatios = '" + sqlTexto(this.gsIdkatios) + "' AND I.Conexion = 'UBER' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + sqlTexto(sIdConexion) + "' for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";
            Trace.we7Trace.GetInstance.escribir(1, "refreshToken", Sqltrx.ToString());
            xmlTrx = loSQL.sql_SeleccionRegistrosXMLV2(Sqltrx.ToString(), ref sqlRegistrosAfectados, ref sqlMensajeError);

            try
            {
                sSql = xmlTrx.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;
                JObject jTramaIn = JObject.Parse(sSql);


                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                // The token endpoint comes from the URLTokenUber app setting, not from
                // TramaEntrada, so every connection shares it.
                var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLTokenUber"]);
                client.Timeout = -1;
                var request = new RestRequest(Method.POST);
                // Sent as form fields. client_credentials needs only the app's id and secret, with
                // no user involved.
                request.AddHeader("Content-Type", "application/x-www-form-urlencoded");
                request.AddParameter("client_id", jTramaIn["client_id"]);
                request.AddParameter("client_secret", jTramaIn["client_secret"]);
                request.AddParameter("grant_type", "client_credentials");
                request.AddParameter("scope", jTramaIn["scopes"]);
                IRestResponse response = client.Execute(request);

                string body = response.Content;
                // A body that is not JSON throws into the catch, and the reply carries the
                // parser's message.
                JObject jResponse = JObject.Parse(body);
                // An error reply without access_token skips the UPDATE and leaves the result "NO
                // HICE NADA".
                if (jResponse["access_token"] != null)
                {
                    // Stores the token under TRX 'TOKEN' for sIdConexion and stamps the time.
                    // llamarToken reads this row only when sIdConexion is 'FFUBER'.
                    Sqltrx = "UPDATE TRXINTEGRACIONES SET RPTEMPLATEOUT='" + sqlTexto(jResponse["access_token"]) + "',FUltActualizacion=GETDATE() WHERE IdKatios='"+ sqlTexto(this.gsIdkatios)+ "' AND IdConexion='"+ sqlTexto(sIdConexion)+ "' AND TRX='TOKEN'";
                    Trace.we7Trace.GetInstance.escribir(1, "refreshToken", "UPDATE TRXINTEGRACIONES TOKEN IdConexion=" + sIdConexion);
                    actualizado = loSQL.SQL_EjecutaSentencia(Sqltrx.ToString(), ref sqlRegistrosAfectados, ref sqlMensajeError);
                    
                }



            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "refreshToken", "Error" + ex.Message);
                result = "{\"RESPUESTA\": \"" + ex.Message + "\"}";
            }
            // Success from the UPDATE takes precedence over the initial text.
            if(actualizado)
            {
                result = "{\"RESPUESTA\": \"OK\"}"; 
            }
            Trace.we7Trace.GetInstance.escribir(1, "refreshToken", "Salio");
            return JObject.Parse(result);
        }
        /// <summary>
        /// Reads RPTEMPLATEOUT of the TOKEN row under IdConexion 'FFUBER' on a fresh GSQL. It
        /// returns "" when the row or value is missing or any step throws, and the error is traced
        /// as "getToken".
        /// </summary>
        private string llamarToken()
        {
            long sqlRegistrosAfectados = 0;
            string sqlMensajeError = "";

            string ConnectionString = this.goConectBD.getEmpresaBDat(); ;
            string token = "";

            object sqlSentencia;

            GSQL loSQL = new GSQL(ConnectionString);

            
            System.Xml.XmlDocument xmlSentencia = new System.Xml.XmlDocument();
            Trace.we7Trace.GetInstance.escribir(1, "llamarToken", "Entro");
            sqlSentencia = "SELECT RPTEMPLATEOUT FROM TRXINTEGRACIONES WITH(NOLOCK) WHERE IdKatios='" + sqlTexto(this.gsIdkatios) + "' AND IdConexion='FFUBER' AND TRX='TOKEN' for xml RAW('Token'), ROOT('RESPUESTA'), TYPE";
            Trace.we7Trace.GetInstance.escribir(3, "llamarToken", sqlSentencia.ToString());
            try
            {

                xmlSentencia = loSQL.sql_SeleccionRegistrosXMLV2(sqlSentencia.ToString(), ref sqlRegistrosAfectados, ref sqlMensajeError);
                // FOR XML RAW leaves out NULL columns, so a NULL token throws here and the method
                // returns "".
                token = xmlSentencia.SelectSingleNode("RESPUESTA/Token").Attributes["RPTEMPLATEOUT"].Value;
                Trace.we7Trace.GetInstance.escribir(3, "llamarToken", token != "" ? "Token obtenido" : "Token vacio");
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "getToken", "Error" + ex.Message);
            }
            return token;
        }

        /// <summary>
        /// Returns "" for null and doubles each single quote so the value stays inside its SQL
        /// literal. For example, a'b becomes a''b.
        /// </summary>
        private static string sqlTexto(object valor)
        {
            return valor == null ? "" : valor.ToString().Replace("'", "''");
        }
    }

}
