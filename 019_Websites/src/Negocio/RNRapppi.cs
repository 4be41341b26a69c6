/*
 * Connects a local store database to a remote restaurant-integrations API through RestSharp. Each
 * public method reads the connection's JSON configuration from the TramaEntrada column of
 * Integraciones joined with TrxIntegraciones (TRX 'ACTOFER'), builds a request body by string
 * concatenation and calls the API with the bearer token held in the token field. The constructor
 * loads that token from the TOKEN row written by getToken, so getToken must have stored one before
 * other calls can authenticate. Results come back as a JObject with a RESPUESTA key, and
 * exceptions are caught and turned into that shape rather than rethrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Web;
using Newtonsoft.Json;
using System.Xml;
using RestSharp;
using RestSharp.Authenticators;
using WE8Persistencia;
using TraductorEngine;
using RestSharp.Authenticators.OAuth;
using Newtonsoft.Json.Linq;
using Trace;
using System.Data;
using System.Data.SqlClient;

namespace Websites.Negocio
{
    public class RNRapppi
    {

        /// <summary>
        /// Tenant key that every query filters on; it is set once in the constructor and is also
        /// passed to each conectBD created here.
        /// </summary>
        private readonly string gsIdkatios;
        /// <summary>
        /// Company connection string from getEmpresaBDat; enviarMenu and armarMenu open their own
        /// GSQL with it, while the other public methods use the GSQL their caller passes in.
        /// </summary>
        private string gsConexion;
        /// <summary>
        /// Starts empty; when it holds text, actualizarOferta and EntregarPedido replace whatever
        /// answer they built with an OK that lists these values.
        /// </summary>
        private string prdsOmitidos;
        /// <summary>
        /// Read once at construction; getToken saves a new token to the database but does not
        /// change this field, so a fresh instance is needed to use it.
        /// </summary>
        private string token;
        conectBD goConectBD;

        /// <summary>
        /// goConectBD must be assigned before llamarToken runs, because llamarToken calls
        /// getEmpresaBDat on it to open its connection.
        /// </summary>
        public RNRapppi(string IdLorrinix, string sIdConexion) 
        {
            gsIdkatios = IdLorrinix;
            goConectBD = new conectBD(gsIdkatios);
            gsConexion = goConectBD.getEmpresaBDat();
            prdsOmitidos = "";
            token = llamarToken(sIdConexion);
        }

        /// <summary>
        /// Calls URL + "/wp-json/wc/v3/products/" + finURL, signing with OAuth 1.0a HMAC-SHA1 from
        /// ConsumerKey and ConsumerSecret in jConfig. Any method value other than "POST" gives a
        /// GET, and sTraducido is attached as the JSON body in both cases.
        /// </summary>
        private JObject execPeticionRappi(JObject jConfig, string sTraducido, string finURL, string method = "POST")
        {

            JObject jRetorno;

            we7Trace.GetInstance.escribir(1, "execPeticionRappi", "Entro");

            // ServicePointManager is process-wide, so this narrows every later connection in the
            // process to TLS 1.2 until another method here sets Tls|Tls11|Tls12 again.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            RestClient client = new RestClient(jConfig["URL"] + "/wp-json/wc/v3/products/" + finURL);

            // ForRequestToken signs with the consumer key and secret only; no access token or
            // token secret is involved.
            OAuth1Authenticator oauthHandler = OAuth1Authenticator.ForRequestToken(jConfig["ConsumerKey"].ToString(), jConfig["ConsumerSecret"].ToString(), OAuthSignatureMethod.HmacSha1);

            RestRequest request = new RestRequest(Method.POST);
            if (method != "POST")
                request = new RestRequest(Method.GET);

            we7Trace.GetInstance.escribir(1, "execPeticionRappi", "URL  :" + jConfig["URL"] + "/wp-json/wc/v3/products/" + finURL);
            we7Trace.GetInstance.escribir(1, "execPeticionRappi", "CK   :" + jConfig["ConsumerKey"]);

            we7Trace.GetInstance.escribir(1, "execPeticionRappi", "Json :" + sTraducido);
            // 300000 ms is a five-minute limit, unlike the -1 used by the other methods.
            client.Timeout = 300000;
            oauthHandler.Authenticate(client, request);
            request.AddHeader("content-type", "application/json");
            request.AddParameter("application/json", sTraducido, ParameterType.RequestBody);
            IRestResponse response = client.Execute(request);
            string json = "";
            try
            {
                json = response.Content;
                // Handles bodies that carry HTML before the JSON: the text after "</body>" is
                // kept. For example "<html><body>x</body>{\"id\":5}" becomes "{\"id\":5}".
                if (json.Contains("</body>"))
                {
                    json = response.Content.Replace("</body>", "~");
                    json = json.Split('~')[1];
                    jRetorno = JObject.Parse(json);
                }
                else
                { jRetorno = JObject.Parse(json); }

            }
            catch (Exception excep)
            {
                // Reached when the body is not parseable JSON; the caller gets an object with an
                // Error array holding RestSharp's transport message rather than an exception.
                we7Trace.GetInstance.escribir(1, "execPeticionRappi", "Error :" + excep.Message+" "+response.ErrorMessage);
                jRetorno = JObject.Parse("{ \"Error\": [" + JsonConvert.ToString(response.ErrorMessage) + "] }");
            }
            
            we7Trace.GetInstance.escribir(1, "execPeticionRappi", "Salio: " + jRetorno);

            return jRetorno;
        }


        /// <summary>
        /// Builds one availability update for a store: each SKU in jParams["PRDS"] is looked up in
        /// M3SaldosItemUb (concepto DISPONIBILIDAD, ubicacion '1') and listed under turn_on when
        /// its value is exactly "1", otherwise under turn_off, then everything is sent in a single
        /// PUT.
        /// </summary>
        public JObject actualizarOferta(string sIdConexion, JObject jParams, GSQL loSQL)
        {
            conectBD loConexion = new conectBD(gsIdkatios);

            long lFilas = 0;
            string lError = "";
            string sSQL, sConfig;
            string sSKus = "";
            // Only a failed PUT, an exception or a non-empty prdsOmitidos overwrites this, so a
            // successful PUT returns this initial text.
            string respuesta = "{\"RESPUESTA\": \"NO HICE NADA\"}";


            we7Trace.GetInstance.escribir(1, "actualizarOferta", "Entro");

            XmlDocument loXML = new XmlDocument();
            XmlDocument loXMLConfig = new XmlDocument();
            XmlDocument loXMLPedido = new XmlDocument();
            XmlDocument loXMLRespuesta = new XmlDocument();
            XmlDocument loXMLInventario = new XmlDocument();

            sSQL = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION WHERE I.IdLorrinix = '" + sqlTexto(gsIdkatios) + "' AND I.Conexion = 'RAPPI' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + sqlTexto(sIdConexion) + "' for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";

            we7Trace.GetInstance.escribir(1, "actualizarOferta", sSQL);

            // lFilas and lError are not checked; if no configuration row matches, SelectSingleNode
            // returns null and the resulting exception inside the try becomes the RESPUESTA text.
            loXML = loSQL.sql_SeleccionRegistrosXMLV2(sSQL, ref lFilas, ref lError);
      
            try
            {
                sConfig = loXML.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;
                string sConfigTrad = loXML.SelectSingleNode("RESPUESTA/Integraciones").Attributes["RPTEMPLATEIN"].Value;
                // RPTEMPLATEIN must hold valid JSON, since parsing it here throws into the catch
                // otherwise.
                JObject jConfigTrad = JObject.Parse(sConfigTrad);
                JObject jConfig = JObject.Parse(sConfig);

                TradEngine oTrad = new TradEngine(gsIdkatios, false);
               // Only the first IDUBIC entry is used, and its IdRappi text is inserted without
               // quotes, so it appears in the body as a bare JSON number.
               string ubica = "\"store_integration_id\": "+jConfig["IDUBIC"][0]["IdRappi"].ToString();
               string turnOn = "\"turn_on\":[";
               string turnOff = "\"turn_off\":[";

                // loXML is reused for each SKU lookup; the configuration it held was already
                // extracted above.
                foreach (var prd in jParams["PRDS"])
                {
                   //Buscamos el inventario del sku y lo marcamos on u off según su disponibilidad
                  
                   sSQL = "SELECT Valor FROM M3SaldosItemUb WITH(NOLOCK) WHERE IdLorrinix = '" + sqlTexto(gsIdkatios) + "' AND concepto = 'DISPONIBILIDAD' AND ubicacion = '1' AND item = '"+sqlTexto(prd["SKU"]?.ToString())+"' for xml RAW('DISPONIBILIDAD'), ROOT('RESPUESTA'), TYPE";

                   we7Trace.GetInstance.escribir(1, "actualizarOferta", sSQL);

                   loXML = loSQL.sql_SeleccionRegistrosXMLV2(sSQL, ref lFilas, ref lError);

                   // A SKU with no DISPONIBILIDAD row makes SelectSingleNode return null, and the
                   // exception aborts the whole batch before any request is sent.
                   string vlrStock = loXML.SelectSingleNode("RESPUESTA/DISPONIBILIDAD").Attributes["Valor"].Value;
                    // Example: PRDS [{"SKU":"A"},{"SKU":"B"}] with A valued "1" and B valued "0"
                    // gives turn_on ["A"] and turn_off ["B"].
                    if (vlrStock.Equals("1"))
                    {
                        turnOn += "\"" + prd["SKU"] + "\"" + ",";
                    }
                    else
                    {
                        turnOff += "\"" + prd["SKU"]+ "\"" + ",";
                    }

                }

                // Trimming drops the trailing comma; a list that received no SKU goes from
                // "\"turn_off\":[" to an empty array "[]".
                turnOn = turnOn.TrimEnd(',');
                turnOn+="]";
                turnOff =turnOff.TrimEnd(',');
                turnOff+="]";
                  
                // With store 123 the body is [{ "store_integration_id": 123, "items": {
                // "turn_on":["A"], "turn_off":["B"] }}].
                string jsonData="[{ "+ubica+", \"items\": { "+turnOn+", "+turnOff+" }}]";
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                RestClient client = new RestClient(jConfig["URL"]+"/api/v2/restaurants-integrations-public-api/availability/stores/items");
                // -1 leaves the request without a client-side time limit.
                client.Timeout = -1;

                RestRequest request = new RestRequest(Method.PUT);
                request.AddHeader("x-authorization", "Bearer "+token);
                request.AddHeader("Content-Type", "application/json");
                request.AddParameter("application/json", jsonData, ParameterType.RequestBody);
                
                IRestResponse response = client.Execute(request);
                // ErrorMessage is preferred because RestSharp fills it for transport failures; for
                // an HTTP error status it is null, so the response body is reported instead.
                if (!response.IsSuccessful)
                    respuesta = "{\"RESPUESTA\": " + JsonConvert.ToString(response.ErrorMessage ?? response.Content) + "}";

            }
            catch (Exception excep)
            {
                we7Trace.GetInstance.escribir(1, "actualizarOferta", "Error" + excep.Message);
                respuesta = "{\"RESPUESTA\": \"" + excep.Message + "\"}";
            }

            // This replaces any earlier result, including an error message, with OK plus the
            // listed values.
            if(prdsOmitidos!=""){
            respuesta = "{\"RESPUESTA\": \"OK\", \"OMITIDOS\":\" "+prdsOmitidos+"\"}";
            }
            we7Trace.GetInstance.escribir(1, "actualizarOferta", "Salio");

            return JObject.Parse(respuesta);
        }

        /// <summary>
        /// Sends the menu of one brand: the configuration is read, armarMenu builds the menu JSON,
        /// the store id is taken from the configuration property whose name equals marca["marca"],
        /// and the two are merged into one POST to the menu endpoint.
        /// </summary>
        public JObject enviarMenu(string sIdConexion, JObject marca){
             conectBD loConexion = new conectBD(gsIdkatios);
            GSQL loSQL = new GSQL(gsConexion);
            long lFilas = 0;
            string lError = "";
            string sSQL;
            string respuesta = "{\"RESPUESTA\": \"NO HICE NADA\"}";

            string menu = "";

            we7Trace.GetInstance.escribir(1, "enviarMenu", "Entro");

            XmlDocument loXML = new XmlDocument();
            XmlDocument loXMLConfig = new XmlDocument();
            XmlDocument loXMLPedido = new XmlDocument();
            XmlDocument loXMLRespuesta = new XmlDocument();
            XmlDocument loXMLInventario = new XmlDocument();

            sSQL = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION WHERE I.IdLorrinix = '" + sqlTexto(gsIdkatios) + "' AND I.Conexion = 'RAPPI' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + sqlTexto(sIdConexion) + "' for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";

            we7Trace.GetInstance.escribir(3, "enviarMenu", sSQL);

            loXML = loSQL.sql_SeleccionRegistrosXMLV2(sSQL, ref lFilas, ref lError);
            // The connection is closed right after reading the configuration; armarMenu opens and
            // closes its own GSQL.
            loSQL.closeConnection();
            try
            {
                string sConfig = loXML.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;
                JObject jConfig = JObject.Parse(sConfig);

                var menuObj = armarMenu(marca);

                string menuStr = menuObj.ToString();
                
                // If the configuration has no property named after the brand, storeId is null and
                // the concatenation below writes an empty string, producing "storeId": "".
                JToken storeId = jConfig[marca["marca"].ToString()];
                

                // Removing the first and last characters strips the menu object's outer braces so
                // its properties can be spliced after storeId. Example: "{ \"items\": [] }"
                // becomes " \"items\": [] ", then "{ \"storeId\": \"55\",  \"items\": [] }". If
                // armarMenu failed, its Error property is what gets sent.
                menuStr = menuStr.Remove(0, 1);
                menuStr = menuStr.Remove(menuStr.Length-1, 1);


                menu = "{ \"storeId\": \"" + storeId + "\", " + menuStr + " }";

                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                RestClient client = new RestClient(jConfig["URL"] + "/api/v2/restaurants-integrations-public-api/menu");
                client.Timeout = -1;
                RestRequest request = new RestRequest(Method.POST);
                request.AddHeader("x-authorization", "Bearer " + token);
                // RestSharp uses the parameter name as the body's content type, which is why no
                // Content-Type header is added here.
                request.AddParameter("application/json", menu, ParameterType.RequestBody);
                IRestResponse response = client.Execute(request);
                we7Trace.GetInstance.escribir(1, "enviarMenu", response.ErrorMessage + "-" + response.StatusCode + "-" + response.Content);
                // Any unsuccessful response is passed back as an error, with the platform's body
                // escaped as a JSON string. A successful status is reported as OK.
                if (!response.IsSuccessful)
                    respuesta = "{\"RESPUESTA\": " + JsonConvert.ToString(response.Content) + "}";
                else
                    respuesta = "{\"RESPUESTA\": \"OK\"}";

            }
            catch (Exception excep)
            {
                we7Trace.GetInstance.escribir(1, "ConfirmarPedido", "Error" + excep.Message);
                respuesta = "{\"RESPUESTA\": \"" + excep.Message + "\"}";
            }

            we7Trace.GetInstance.escribir(1, "ConfirmarPedido", "Salio");

            return JObject.Parse(respuesta);
        }

        public JObject armarMenu(JObject param)
        {
            we7Trace.GetInstance.escribir(1, "armarMenu", "Entro");
            JObject jReturn = new JObject();

            try
            {
                GSQL loSQL = new GSQL(gsConexion);
                long liFilasAfectadas = 0;
                string lsError;
                lsError = string.Empty;
                SqlCommand lcSQLComando = loSQL.crearComando(ref liFilasAfectadas, ref lsError);
                SqlParameter lsParametros = new SqlParameter();
                lcSQLComando.CommandType = System.Data.CommandType.StoredProcedure;
                lcSQLComando.CommandText = "Get_MenuRappi";//nombre del procedimiento almacenado encargado de obtener el menu
                lsParametros = lcSQLComando.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                lsParametros.Value = gsIdkatios;
                lsParametros = lcSQLComando.Parameters.Add("@MARCA", System.Data.SqlDbType.VarChar);
                lsParametros.Value = param["marca"];
                lsParametros = lcSQLComando.Parameters.Add("@SKP2", System.Data.SqlDbType.VarChar);
                lsParametros.Value = param["skp2"];
                // Size -1 declares NVARCHAR(MAX), so the output JSON is not truncated.
                lsParametros = lcSQLComando.Parameters.Add("@result", System.Data.SqlDbType.NVarChar, -1);
                lsParametros.Direction = ParameterDirection.Output;
                lcSQLComando.ExecuteNonQuery();
                // ExecuteNonQuery fills output parameters before it returns, so @result is still
                // readable after the connection is closed.
                loSQL.closeConnection();
                // A NULL result reads as DBNull, whose text is empty, so parsing throws and the
                // catch returns an Error entry.
                jReturn = JObject.Parse(lcSQLComando.Parameters["@result"].Value.ToString());
                we7Trace.GetInstance.escribir(1, "armarMenu", "Salió");

            }
            catch (Exception excep)
            {
                we7Trace.GetInstance.escribir(1, "armarMenu", "Error: " + excep.Message);
                // The parse is the last step in the try, so on any failure jReturn is still empty
                // and ends up holding only this Error key.
                jReturn["Error"] = excep.Message;
            }

            return jReturn;
        }
       
        /// <summary>
        /// Accepts an order by sending PUT to orders/{idOrden["id"]}/take with no body, using the
        /// stored bearer token.
        /// </summary>
        public JObject ConfirmarPedido(string sIdConexion, JObject idOrden, GSQL loSQL){

            conectBD loConexion = new conectBD(gsIdkatios);

            long lFilas = 0;
            string lError = "";
            string respuesta = "{\"RESPUESTA\": \"NO HICE NADA\"}";


            we7Trace.GetInstance.escribir(1, "ConfirmarPedido", "Entro");
            string sSQL;

            XmlDocument loXML = new XmlDocument();
            XmlDocument loXMLConfig = new XmlDocument();
            XmlDocument loXMLPedido = new XmlDocument();
            XmlDocument loXMLRespuesta = new XmlDocument();
            XmlDocument loXMLInventario = new XmlDocument();

            sSQL = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION WHERE I.IdLorrinix = '" + sqlTexto(gsIdkatios) + "' AND I.Conexion = 'RAPPI' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='"+sqlTexto(sIdConexion)+"' for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";

            we7Trace.GetInstance.escribir(1, "ConfirmarPedido", sSQL);

            loXML = loSQL.sql_SeleccionRegistrosXMLV2(sSQL, ref lFilas, ref lError);

            try
            {
                string sConfig = loXML.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;

                JObject jConfig = JObject.Parse(sConfig);
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                
                we7Trace.GetInstance.escribir(3, "ConfirmarPedido", jConfig["URL"] + "/api/v2/restaurants-integrations-public-api/orders/"+idOrden["id"] + "/take");
                
                RestClient client = new RestClient(jConfig["URL"] + "/api/v2/restaurants-integrations-public-api/orders/" + idOrden["id"] + "/take");
                client.Timeout = -1;
                RestRequest request = new RestRequest(Method.PUT);
                request.AddHeader("x-authorization", "Bearer " + token);
                IRestResponse response = client.Execute(request);
                we7Trace.GetInstance.escribir(3, "ConfirmarPedido", response.ErrorMessage + "-" + response.StatusCode + "-" + response.Content);
                // A 502 status triggers exactly one resend of the same PUT; the second response is
                // not inspected.
                if (response.StatusCode.ToString().Equals("BadGateway"))//Se debe reintentar el envío porque rappi falla
                {
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

                    we7Trace.GetInstance.escribir(3, "ConfirmarPedido", jConfig["URL"] + "/api/v2/restaurants-integrations-public-api/orders/" + idOrden["id"] + "/take");

                    RestClient client2 = new RestClient(jConfig["URL"] + "/api/v2/restaurants-integrations-public-api/orders/" + idOrden["id"] + "/take");
                    client2.Timeout = -1;
                    RestRequest request2 = new RestRequest(Method.PUT);
                    request2.AddHeader("x-authorization", "Bearer " + token);
                    IRestResponse response2 = client2.Execute(request2);
                }
                // Once no exception occurred, OK is returned whatever status code the API
                // answered.
                respuesta = "{\"RESPUESTA\": \"OK\"}";

            }
            catch (Exception excep)
            {
                we7Trace.GetInstance.escribir(1, "ConfirmarPedido", "Error" + excep.Message);
                respuesta = "{\"RESPUESTA\": \"" + excep.Message + "\"}";
            }
            
            we7Trace.GetInstance.escribir(1, "ConfirmarPedido", "Salio");

            return JObject.Parse(respuesta);
        }

        /// <summary>
        /// Marks an order ready for pickup with a POST to orders/{idOrden["id"]}/ready-for-pickup;
        /// OK is returned only when RestSharp reports a successful status.
        /// </summary>
        public JObject EntregarPedido(string sIdConexion, JObject idOrden, GSQL loSQL)
        {

            conectBD loConexion = new conectBD(gsIdkatios);

            long lFilas = 0;
            string lError = "";
            string respuesta = "{\"RESPUESTA\": \"NO HICE NADA\"}";


            we7Trace.GetInstance.escribir(1, "ConfirmarPedido", "Entro");
            string sSQL;

            XmlDocument loXML = new XmlDocument();
            XmlDocument loXMLConfig = new XmlDocument();
            XmlDocument loXMLPedido = new XmlDocument();
            XmlDocument loXMLRespuesta = new XmlDocument();
            XmlDocument loXMLInventario = new XmlDocument();

            sSQL = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION WHERE I.IdLorrinix = '" + sqlTexto(gsIdkatios) + "' AND I.Conexion = 'RAPPI' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + sqlTexto(sIdConexion) + "' for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";

            we7Trace.GetInstance.escribir(1, "ConfirmarPedido", sSQL);

            loXML = loSQL.sql_SeleccionRegistrosXMLV2(sSQL, ref lFilas, ref lError);

            try
            {
                string sConfig = loXML.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;

                JObject jConfig = JObject.Parse(sConfig);
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                RestClient client = new RestClient(jConfig["URL"] + "/api/v2/restaurants-integrations-public-api/orders/" + idOrden["id"] + "/ready-for-pickup");
                client.Timeout = -1;
                RestRequest request = new RestRequest(Method.POST);
                request.AddHeader("x-authorization", "Bearer " + token);
                IRestResponse response = client.Execute(request);
                if (response.IsSuccessful)
                    respuesta = "{\"RESPUESTA\": \"OK\"}";
                else
                    respuesta = "{\"RESPUESTA\": " + JsonConvert.ToString(response.ErrorMessage ?? response.Content) + "}";

            }
            catch (Exception excep)
            {
                we7Trace.GetInstance.escribir(1, "ConfirmarPedido", "Error" + excep.Message);
                respuesta = "{\"RESPUESTA\": \"" + excep.Message + "\"}";
            }

            // As in actualizarOferta, a non-empty prdsOmitidos overrides the answer, even after a
            // failed request.
            if (prdsOmitidos != "")
            {
                respuesta = "{\"RESPUESTA\": \"OK\", \"OMITIDOS\":\" " + prdsOmitidos + "\"}";
            }
            
            we7Trace.GetInstance.escribir(1, "ConfirmarPedido", "Salio");

            return JObject.Parse(respuesta);
        }


        /// <summary>
        /// Obtains a new access token by posting client_id, client_secret, audience and grant_type
        /// from the configuration to URLTOKEN, then stores access_token in RPTEMPLATEOUT of the
        /// connection's TOKEN row with the current time.
        /// </summary>
        public JObject getToken(string sIdConexion, GSQL loSQL)
        {

            conectBD loConexion = new conectBD(gsIdkatios);

            long lFilas = 0;
            string lError = "";
            string respuesta = "{\"RESPUESTA\": \"NO HICE NADA\"}";
            // Only a successful UPDATE sets this, so OK is returned only when the token was both
            // received and written.
            bool lOk = false;

            we7Trace.GetInstance.escribir(1, "getToken", "Entro");
            we7Trace.GetInstance.escribir(1, "getToken", sIdConexion);

            string sSQL;

            XmlDocument loXML = new XmlDocument();
            XmlDocument loXMLConfig = new XmlDocument();
            XmlDocument loXMLPedido = new XmlDocument();
            XmlDocument loXMLRespuesta = new XmlDocument();
            XmlDocument loXMLInventario = new XmlDocument();

            sSQL = "SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION WHERE I.IdLorrinix = '" + sqlTexto(gsIdkatios) + "' AND I.Conexion = 'RAPPI' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + sqlTexto(sIdConexion) + "' for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";

            we7Trace.GetInstance.escribir(1, "getToken", sSQL.ToString());

            loXML = loSQL.sql_SeleccionRegistrosXMLV2(sSQL, ref lFilas, ref lError);

            try
            {
                string sConfig = loXML.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;

                JObject jConfig = JObject.Parse(sConfig);
                // The configuration values are inserted between quotes without JSON escaping, so
                // they must not contain quotes or backslashes.
                string jsonData = "{ \"client_id\": \"" + jConfig["client_id"] + "\", \"client_secret\": \"" + jConfig["client_secret"] + "\", \"audience\": \"" + jConfig["audience"] + "\", \"grant_type\": \"" + jConfig["grant_type"] + "\" }";
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                RestClient client = new RestClient(jConfig["URLTOKEN"].ToString());
                Trace.we7Trace.GetInstance.escribir(3, "getToken", jConfig["URLTOKEN"].ToString());
                client.Timeout = -1;
                RestRequest request = new RestRequest(Method.POST);
                request.AddHeader("Content-Type", "application/json");
                // A fixed cookie value is sent with every token request.
                request.AddHeader("Cookie", "did=s%3Av0%3Aac337250-e0e8-11ec-b7a4-cdf5a77b9f23.HLJ1Gd9mlrUmvTvfLOl%2FAyjXur3KJAQaoQ2hiw8YJtI; did_compat=s%3Av0%3Aac337250-e0e8-11ec-b7a4-cdf5a77b9f23.HLJ1Gd9mlrUmvTvfLOl%2FAyjXur3KJAQaoQ2hiw8YJtI");
                request.AddParameter("application/json", jsonData, ParameterType.RequestBody);
                IRestResponse response = client.Execute(request);
                string res = response.Content;
                // Parsing runs before the emptiness check, so an empty or non-JSON body goes to
                // the catch and the stored token is left unchanged.
                JObject jsonResp = JObject.Parse(res);
                if (response.Content != "")
                {
                    // If the response has no access_token, sqlTexto passes null through and the
                    // concatenation writes an empty string into RPTEMPLATEOUT.
                    sSQL = "UPDATE TRXINTEGRACIONES SET RPTEMPLATEOUT='" + sqlTexto(jsonResp["access_token"]?.ToString()) + "', FUltActualizacion=GETDATE() WHERE IdLorrinix='" + sqlTexto(gsIdkatios) + "' AND IdConexion='" + sqlTexto(sIdConexion) + "' AND TRX='TOKEN'"; 
                    Trace.we7Trace.GetInstance.escribir(1, "getToken", "Actualizando token de la conexion " + sIdConexion);
                    lOk = loSQL.SQL_EjecutaSentencia(sSQL,ref lFilas,ref lError);

                }

            }
            catch (Exception excep)
            {
                we7Trace.GetInstance.escribir(1, "getToken", "Error" + excep.Message);
                respuesta = "{\"RESPUESTA\": \"" + excep.Message + "\"}";
            }

            if (lOk)
            {
                
                respuesta = "{\"RESPUESTA\": \"OK\"}";
            }
           
            we7Trace.GetInstance.escribir(1, "getToken", "Salio");

            return JObject.Parse(respuesta);
        }

        /// <summary>
        /// Reads the token last stored by getToken for this connection; if the row is missing or
        /// the query fails, the error is logged and an empty string is returned, so later requests
        /// send "Bearer " with no token.
        /// </summary>
        private string llamarToken(string idConexion){
            long lFilas = 0;
            string lError = "";
            string sEmpresaBD = goConectBD.getEmpresaBDat();
            String token = "";
            string sSQL;
            // Opens its own GSQL, because the constructor calls this before any caller-supplied
            // connection exists.
            GSQL loSql = new GSQL(sEmpresaBD);
            XmlDocument loXML = new XmlDocument();
            we7Trace.GetInstance.escribir(1, "llamarToken", "Entro");

            sSQL = "SELECT RPTEMPLATEOUT FROM TRXINTEGRACIONES WITH(NOLOCK) WHERE IdLorrinix='" + sqlTexto(gsIdkatios) + "' AND IdConexion='"+sqlTexto(idConexion)+"' AND TRX='TOKEN' for xml RAW('Token'), ROOT('RESPUESTA'), TYPE";
            Trace.we7Trace.GetInstance.escribir(3, "llamarToken", sSQL.ToString());

            try
            {
                loXML = loSql.sql_SeleccionRegistrosXMLV2(sSQL, ref lFilas, ref lError);

                token = loXML.SelectSingleNode("RESPUESTA/Token").Attributes["RPTEMPLATEOUT"].Value;
                Trace.we7Trace.GetInstance.escribir(3, "llamarToken", "Token obtenido");
            }
            catch (Exception excep)
            {
                we7Trace.GetInstance.escribir(1, "getToken", "Error" + excep.Message);
            }

            return token;
        }

        /// <summary>
        /// Doubles single quotes so a value can sit inside a quoted SQL literal: O'Neil becomes
        /// O''Neil. Null stays null, which string concatenation then writes as nothing.
        /// </summary>
        private static string sqlTexto(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }

    }
}
