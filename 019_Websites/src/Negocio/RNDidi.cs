/*
 * Calls the DiDi order and auth endpoints on behalf of one tenant, gsIdkatios. The constructor can
 * load a single shop's token from TRXINTEGRACIONES through llamarToken. ConfirmarPedido and
 * EntregarPedido each read the connection's TramaEntrada JSON with the same ACTOFER query, take
 * its base URL, and send the token and order id in the query string. refreshToken walks the apps
 * and shops listed in that JSON and stamps each shop's TOKEN row when DiDi answers ok. Every
 * public method builds a {"RESPUESTA": ...} string and parses it into the JObject it returns.
 */
using System;
using Newtonsoft.Json.Linq;
using RestSharp;
using System.Net;
using WE8Persistencia;

namespace Websites.Negocio
{
    /// <summary>
    /// Keeps the tenant key, the optional shop token and prdsOmitidos for the life of the instance.
    /// Each public method receives its own GSQL and builds its own query.
    /// </summary>
    public class RNDidi
    {
        /// <summary>
        /// Tenant key used in every WHERE clause, always passed through sqlTexto first.
        /// </summary>
        private readonly string gsIdkatios;
        private string gsConexion;
        /// <summary>
        /// Set to "" in the constructor and not changed by any shown code, so the OMITIDOS branch
        /// in EntregarPedido runs only if something else assigns it.
        /// </summary>
        private string prdsOmitidos;
        /// <summary>
        /// Filled only when jShopid is given. When it stays null, string concatenation writes
        /// nothing after auth_token=.
        /// </summary>
        private string token;
        private conectBD goConectBD;
        /// <summary>
        /// When jShopid is not null it must contain shop_id, because a missing key gives a null
        /// JToken and ToString then throws out of the constructor.
        /// </summary>
        public RNDidi(string IdKatios,JObject jShopid = null)
        {
            this.gsIdkatios = IdKatios;
            this.goConectBD = new conectBD(this.gsIdkatios);
            this.gsConexion = this.goConectBD.getEmpresaBDat();
            this.prdsOmitidos = "";

            if (jShopid != null)
            {
                String shopid = jShopid["shop_id"].ToString();

                // The token is read once, at construction. A later refreshToken does not change
                // this field, so a new instance is needed to see a newer stored value.
                this.token = this.llamarToken(shopid);
            }
            
        }
        /// <summary>
        /// Confirms the DiDi order idOrden["id"] through a GET carrying the shop token in the query
        /// string. It returns {"RESPUESTA": "OK"} when the lookup and call complete, or the exception
        /// message otherwise; the real reply is only traced.
        /// </summary>
        public JObject ConfirmarPedido(string sIdConexion,JObject idOrden, GSQL loSQL)
        {
            conectBD localConnBD = new conectBD(this.gsIdkatios);
            long sqlRegistrosAfectados = 0;
            string sqlMensajeError = "";
            string sSql;
            string result = "{\"RESPUESTA\": \"NO HICE NADA\"}";
            Trace.we7Trace.GetInstance.escribir(1, "ConfirmarPedido", "Entro");
            object Sqltrx;
            System.Xml.XmlDocument xmlTrx = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xml = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlRTemplateIn = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlRepuestaTrx = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlpago = new System.Xml.XmlDocument();

            // Reads TramaEntrada from the ACTOFER transaction of this tenant's DIDI WS connection.
            // FOR XML RAW/ROOT returns rows as <RESPUESTA><Integraciones
            // TramaEntrada="..."/></RESPUESTA>, which is the path the try block reads.
            Sqltrx = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION WHERE I.IdKatios = '"+sqlTexto(this.gsIdkatios)+ "' AND I.Conexion = 'DIDI' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='"+ sqlTexto(sIdConexion) + "' for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";
            Trace.we7Trace.GetInstance.escribir(1, "ConfirmarPedido", Sqltrx.ToString());
            // This call is outside the try, so any exception it throws reaches the caller instead
            // of becoming a RESPUESTA.
            xmlTrx = loSQL.sql_SeleccionRegistrosXMLV2(Sqltrx.ToString(), ref sqlRegistrosAfectados, ref sqlMensajeError);

            try
            {
                // No matching row, or a NULL TramaEntrada (FOR XML RAW leaves NULL columns out),
                // makes this line throw. The catch below then returns the message.
                sSql = xmlTrx.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;
                JObject jTramaIn = JObject.Parse(sSql);

                // ServicePointManager is process-wide, so this TLS setting also applies to every
                // later HTTPS connection in the application.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                var client = new RestClient(jTramaIn["URL"] + "/v1/order/order/confirm?auth_token=" + this.token + "&order_id=" + idOrden["id"]);
                client.Timeout = -1;
                var request = new RestRequest(Method.GET);
                // RestSharp's Execute reports HTTP and transport failures through the response
                // object instead of throwing, so reaching the next lines does not mean DiDi
                // accepted the call.
                IRestResponse response = client.Execute(request);
                Trace.we7Trace.GetInstance.escribir(1, "ConfirmarPedido", response.Content);
                // Level-3 trace of the error text, status code and body, the only place the
                // outcome of the call is recorded.
                Trace.we7Trace.GetInstance.escribir(3, "ConfirmarPedido", response.ErrorMessage + "-" + response.StatusCode.ToString() + "-" + response.Content);
                result = "{\"RESPUESTA\": \"OK\"}";


            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "ConfirmarPedido","Error" + ex.Message);
                // Returned to the caller as the error text.
                result = "{\"RESPUESTA\": \"" + ex.Message + "\"}";
            }


            Trace.we7Trace.GetInstance.escribir(1, "ConfirmarPedido", "Salio");
            return JObject.Parse(result);
        }

        /// <summary>
        /// Marks the DiDi order ready. With prdsOmitidos always empty, success returns "OK" and an
        /// exception returns its message. A double quote in that message makes the
        /// final JObject.Parse throw.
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

            // Reads the same ACTOFER row as ConfirmarPedido. Only the endpoint and the HTTP verb
            // differ.
            Sqltrx = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION WHERE I.IdKatios = '" + sqlTexto(this.gsIdkatios) + "' AND I.Conexion = 'DIDI' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + sqlTexto(sIdConexion) + "' for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";
            Trace.we7Trace.GetInstance.escribir(1, "EntregarPedido", Sqltrx.ToString());
            xmlTrx = loSQL.sql_SeleccionRegistrosXMLV2(Sqltrx.ToString(), ref sqlRegistrosAfectados, ref sqlMensajeError);

            try
            {
                sSql = xmlTrx.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;
                JObject jTramaIn = JObject.Parse(sSql);

                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                // The ready call is a POST with no body. The token and order id travel only in the
                // query string.
                var client = new RestClient(jTramaIn["URL"] + "/v1/order/order/ready?auth_token=" + this.token + "&order_id=" + idOrden["id"]);
                client.Timeout = -1;
                var request = new RestRequest(Method.POST);

                IRestResponse response = client.Execute(request);
                Trace.we7Trace.GetInstance.escribir(1, "EntregarPedido", response.Content);
                // OK is set whenever Execute returns, whatever status code DiDi sent.
                result = "{\"RESPUESTA\": \"OK\"}";



            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "EntregarPedido", "Error" + ex.Message);
                result = "{\"RESPUESTA\": \"" + ex.Message + "\"}";
            }
            // Runs after the catch, so a non-empty prdsOmitidos replaces an error message with OK.
            if(this.prdsOmitidos!="")
            {
                // Produces OMITIDOS with a leading space. For example, "A,B" gives {"RESPUESTA":
                // "OK", "OMITIDOS":" A,B"}.
                result = "{\"RESPUESTA\": \"OK\", \"OMITIDOS\":\" " + this.prdsOmitidos+"\"}";
            }
            Trace.we7Trace.GetInstance.escribir(1, "EntregarPedido", "Salio");
            return JObject.Parse(result);
        }
        
        /// <summary>
        /// Refreshes the token of each shop under each app listed in TramaEntrada["apps"]. A
        /// successful refresh only stamps FUltActualizacion on row TOKEN&lt;app_shop_id&gt;, and
        /// the token value is not stored. An exception for one shop is traced and the remaining
        /// shops continue.
        /// </summary>
        public JObject refreshToken(string sIdConexion, GSQL loSQL)
        {
            conectBD localConnBD = new conectBD(this.gsIdkatios);
            long sqlRegistrosAfectados = 0;
            string sqlMensajeError = "";
            string sSql;
            string result = "{\"RESPUESTA\": \"NO HICE NADA\"}";
            string appId, appSecret, url;
            // Each successful refresh overwrites this value, so at the end it holds the SQL result
            // for the last shop whose reply had errmsg "ok".
            Boolean updated = false;
            Trace.we7Trace.GetInstance.escribir(1, "refreshToken", "Entro");
            Trace.we7Trace.GetInstance.escribir(1, "refreshToken", sIdConexion);
            object Sqltrx;
            System.Xml.XmlDocument xmlTrx = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xml = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlRTemplateIn = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlRepuestaTrx = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xmlpago = new System.Xml.XmlDocument();

            Sqltrx = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION WHERE I.IdKatios = '" + sqlTexto(this.gsIdkatios) + "' AND I.Conexion = 'DIDI' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + sqlTexto(sIdConexion) + "' for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";
            Trace.we7Trace.GetInstance.escribir(1, "refreshToken", Sqltrx.ToString());
            xmlTrx = loSQL.sql_SeleccionRegistrosXMLV2(Sqltrx.ToString(), ref sqlRegistrosAfectados, ref sqlMensajeError);

            try
            {
                sSql = xmlTrx.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;
                JObject jTramaIn = JObject.Parse(sSql);
                // Expects TramaEntrada shaped as {"URL": ..., "apps": [{"app_id", "app_secret",
                // "IDUBIC": [{"app_shop_id"}]}]}. A missing URL throws here and ends the whole
                // refresh in the outer catch.
                url = jTramaIn["URL"].ToString();
                // A missing apps array yields a null token, and foreach over it throws into the
                // outer catch before any shop is tried.
                foreach (JToken app in jTramaIn["apps"])
                {

                    appId = app["app_id"].ToString();
                    appSecret = app["app_secret"].ToString();

                    // Each shop has its own try, so a bad reply or a failed UPDATE for one shop
                    // does not stop the rest.
                    foreach (JToken idTienda in app["IDUBIC"])
                    {
                        try
                        {
                            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                            // The app_id, app_secret and app_shop_id values go into the query
                            // string unencoded.
                            var client = new RestClient(url + "/v1/auth/authtoken/refresh?app_id=" + appId + "&app_secret="+ appSecret + "&app_shop_id="+ idTienda["app_shop_id"]);
                            client.Timeout = -1;
                            var request = new RestRequest(Method.GET);
                            IRestResponse response = client.Execute(request);

                            string body = response.Content;
                            // A body that is not JSON (for example, an empty body after a network
                            // failure) throws and skips only this shop.
                            JObject jResponse = JObject.Parse(body);
                            // Throws when the reply has no errmsg key, which skips only this shop.
                            if (jResponse["errmsg"].ToString().Equals("ok"))
                            {
                                // The row key is TOKEN plus the shop id, for example app_shop_id
                                // 123 gives TOKEN123. llamarToken reads the same key under
                                // IdConexion 'FFDIDI', so its row is touched only when sIdConexion
                                // is that value.
                                Sqltrx = "UPDATE TRXINTEGRACIONES SET FUltActualizacion=GETDATE() WHERE IdKatios='" + sqlTexto(this.gsIdkatios) + "' AND IdConexion='" + sqlTexto(sIdConexion) + "' AND TRX='TOKEN" + sqlTexto(idTienda["app_shop_id"]) + "'";
                                Trace.we7Trace.GetInstance.escribir(1, "refreshToken", Sqltrx.ToString());
                                updated = loSQL.SQL_EjecutaSentencia(Sqltrx.ToString(), ref sqlRegistrosAfectados, ref sqlMensajeError);
                            }
                        }
                        catch (Exception exTienda)
                        {
                            Trace.we7Trace.GetInstance.escribir(1, "refreshToken", "Error" + exTienda.Message);
                        }
                        
                    }

                }
                
                
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "refreshToken", "Error" + ex.Message);
                result = "{\"RESPUESTA\": \"" + ex.Message + "\"}";
            }
            // A true updated overrides both "NO HICE NADA" and an outer error message. Otherwise
            // the caller gets whichever of those was set last.
            if (updated)
            {
                result = "{\"RESPUESTA\": \"OK\"}";
            }
            Trace.we7Trace.GetInstance.escribir(1, "refreshToken", "Salio");
            return JObject.Parse(result);
        }

        /// <summary>
        /// Opens its own GSQL on the connection string from getEmpresaBDat and reads RPTEMPLATEOUT
        /// of row TOKEN&lt;shopid&gt; under IdConexion 'FFDIDI'. It returns "" when the row is
        /// missing or any step throws, and the error is traced under the label "getToken".
        /// </summary>
        private string llamarToken(string shopid)
        {
            long sqlRegistrosAfectados = 0;
            string sqlMensajeError = "";

            string ConnectionString = this.goConectBD.getEmpresaBDat(); ;
            string token = "";

            object sqlSentencia;

            GSQL loSQL = new GSQL(ConnectionString);

            
            System.Xml.XmlDocument xmlSentencia = new System.Xml.XmlDocument();
            Trace.we7Trace.GetInstance.escribir(1, "llamarToken", "Entro");
            sqlSentencia = "SELECT RPTEMPLATEOUT FROM TRXINTEGRACIONES WITH(NOLOCK) WHERE IdKatios='" + sqlTexto(this.gsIdkatios) + "' AND IdConexion='FFDIDI' AND TRX='TOKEN"+ sqlTexto(shopid) + "' for xml RAW('Token'), ROOT('RESPUESTA'), TYPE";
            Trace.we7Trace.GetInstance.escribir(3, "llamarToken", sqlSentencia.ToString());
            try {

                xmlSentencia = loSQL.sql_SeleccionRegistrosXMLV2(sqlSentencia.ToString(), ref sqlRegistrosAfectados, ref sqlMensajeError);
                // A NULL RPTEMPLATEOUT is left out by FOR XML RAW, so the missing attribute throws
                // and token stays "".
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
        /// Makes a value fit inside a single-quoted SQL literal: null becomes "" and each ' is
        /// doubled, so O'Neil becomes O''Neil. It takes object so JTokens can be passed directly.
        /// </summary>
        private static string sqlTexto(object valor)
        {
            return valor == null ? "" : valor.ToString().Replace("'", "''");
        }
    }

}
