/*
 * Keeps product price, stock and offers in step with Amazon Selling Partner API listings.
 * Per-connection JSON settings are read from the Integraciones table and drive every call.
 * ActualizarOferta looks up local price and quantity and PATCHes existing listings. CrearPRDUpc
 * finds catalog items by UPC, PUTs a new offer and stores the returned ASIN and product type in
 * M3PGenAdicionales, the rows ActualizarOferta later joins on. Authorization holds the credentials
 * and signs each request twice, first with an LWA access token, then with SigV4 using temporary
 * STS keys. traerJConfig must run before insertsCrearPrdUPC, because it is what sets goConectBD.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;

using Newtonsoft.Json;
using System.Net;
using WE8Persistencia;
using System.Data.SqlClient;
using System.Xml;
using System.Diagnostics;
using RestSharp;
using RestSharp.Authenticators;
using System.Web.Http.Results;
using Amazon.SellingPartnerAPIAA;
using Amazon.SecurityToken;
using Amazon.SecurityToken.Model;
using Amazon.Runtime.Internal.Auth;
using Amazon.Runtime;
using Amazon;
using Amazon.Auth.AccessControlPolicy;
using Amazon.Runtime.Internal.Util;

namespace Websites.Negocio
{
    public class RNAmz
    {
        
        /// <summary>
        /// Identifier given to the constructor; it opens conectBD and is the key value in every
        /// query and insert of this class.
        /// </summary>
        private readonly string gsIdkatios;

        /// <summary>
        /// Picks which Integraciones row traerJConfig reads its JSON settings from.
        /// </summary>
        private string gsIdConexion;

        /// <summary>
        /// Shared signer state: ActualizarOferta and CrearPRDUpc always replace it, while
        /// searchProduct and getlisting create it only when it is still null.
        /// </summary>
        private Authorization _autorizacion;

        public Authorization autorizacion { get => _autorizacion; set => _autorizacion = value;}


        /// <summary>
        /// Set only inside traerJConfig; insertsCrearPrdUPC reads it to find the company database.
        /// </summary>
        private conectBD goConectBD;

        

        public RNAmz(string IdLorrinix, string sIdConexion)
        {
            gsIdkatios = IdLorrinix;
            gsIdConexion = sIdConexion;
        }

        /// <summary>
        /// Loads the JSON settings for this connection: the first matching Integraciones row with a
        /// WS channel and an ACTOFER-suffixed transaction gives its TramaEntrada text, which is
        /// parsed as a JObject. Any failure, including no row found (SelectSingleNode gives null)
        /// or text that is not JSON, is rethrown as ApplicationException.
        /// </summary>
        private JObject traerJConfig()
        {
            try
            {
                goConectBD = new conectBD(gsIdkatios);
                string lcBd = goConectBD.getEmpresaBDat();
                long lnFilasAfectadas = 0;
                XmlDocument lcRespuesta = new XmlDocument();
                GSQL loGSQLAux = new GSQL(lcBd);
                string cError = "";
                // Single quotes are doubled so both values can sit inside the quoted SQL literals
                // below.
                string lcIdLorrinix = (gsIdkatios ?? "").Replace("'", "''");
                string lcIdConexion = (gsIdConexion ?? "").Replace("'", "''");
                string lcQuery = $@"SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION WHERE I.IdLorrinix = '{lcIdLorrinix}' AND I.CANAL = 'WS' AND TI.TRX like '%ACTOFER' AND I.IDCONEXION='{lcIdConexion}' for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";
                lcRespuesta = loGSQLAux.sql_SeleccionRegistrosXMLV2(lcQuery.ToString(), ref lnFilasAfectadas, ref cError);
                // Only the first returned row is used when several match.
                string lParam = lcRespuesta.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;
                loGSQLAux.closeConnection();
                JObject jConfigAMZ = JObject.Parse(lParam);
                return jConfigAMZ;
            } catch (Exception ex)
            {
                throw new ApplicationException("ERROR EN traerJConfig: " + ex.Message);
            }
            
        }

        /// <summary>
        /// Pushes price and stock for each entry of jParams["PRDS"] to Amazon. The result is
        /// {"error":0} once the loop finishes, even if some products were not found or their PATCH
        /// did not return OK; those cases only show in the trace. Any exception ends the loop and
        /// yields {"error":999} with the message.
        /// </summary>
        public JObject ActualizarOferta(string sIdConexion, JObject jParams, GSQL loSQL)
        {
            XmlDocument lcRespuesta = new XmlDocument();
            long lnFilasAfectadas = 0;
            string cError = "";
            string cJson;
            JObject jRta;
            JObject jResponse = null;
            Trace.we7Trace.GetInstance.escribir(1, "Entro ActualizarOferta amz ", jParams.ToString());
            try
            {
                JObject jConfigAMZ = traerJConfig();
                autorizacion = new Authorization(jConfigAMZ);
                // Each SKU is expected as three ';'-separated parts, e.g. "ABC;M;RED" gives the
                // local code "ABCMRED"; fewer than three parts throws and drops into the catch.
                foreach (JToken elemento in jParams["PRDS"]){
                    string[] codigo = elemento["SKU"].ToString().Split(';');
                    string lcSku = codigo[0];
                    string lcTalla = codigo[1];
                    string lcColor = codigo[2];
                    string lcCodigo = lcSku + lcTalla + lcColor;
                    string listingId = "";
                    string lcIdLorrinix = (gsIdkatios ?? "").Replace("'", "''");
                    string lcCodigoSql = lcCodigo.Replace("'", "''");
                    // A row comes back only when the code has both AMZ_IDV and AMZ_PRDTYPE
                    // attributes, a non-negative CANTIDAD balance and a price in list '1'; a
                    // missing piece leads to the not-in-AMZ branch.
                    string lcQueryPreciosCantidades = $@"SELECT(
                                        SELECT 
	                                        COD.SKU AS 'SKU', 
	                                        SALDOS.VALOR AS 'CANTIDADES', 
	                                        PRECIOS.PRECIO AS 'PRECIO', 
	                                        AD.VALOR AS 'ASIN',
	                                        AD2.VALOR AS 'PRDTYPE'
                                        FROM M3CodsXPRD COD WITH(NOLOCK) 
                                        INNER JOIN M3PGenAdicionales AD WITH(NOLOCK) ON 
	                                        COD.IDKATIOS= AD.IDKATIOS AND 
	                                        COD.SKU=AD.SKU AND 
	                                        AD.ATRIBUTO = 'AMZ_IDV' 
                                        INNER JOIN M3PGenAdicionales AD2 WITH(NOLOCK) ON 
	                                        COD.IDKATIOS= AD2.IDKATIOS AND 
	                                        COD.SKU=AD2.SKU AND 
	                                        AD2.ATRIBUTO = 'AMZ_PRDTYPE' 
                                        INNER JOIN M3SaldosItemUb SALDOS WITH(NOLOCK) ON 
	                                        COD.IDKATIOS=SALDOS.Idkatios AND 
	                                        COD.SKU=SALDOS.ITEM AND 
	                                        CAST(SALDOS.VALOR AS FLOAT)>=0 AND 
	                                        SALDOS.CONCEPTO = 'CANTIDAD' 
                                        INNER JOIN M3PRDLISTA PRECIOS WITH(NOLOCK) ON 
	                                        COD.IDKATIOS = PRECIOS.IDKATIOS AND 
	                                        COD.SKU = PRECIOS.SKU AND PRECIOS.IDLISTA='1' 
                                        WHERE 
	                                        COD.IDKATIOS='{lcIdLorrinix}' AND 
	                                        COD.IdCodigo='SKU' AND 
	                                        COD.SKU = '{lcCodigoSql}' 
                                        FOR XML RAW('RTA'), ROOT('RESPUESTA'), TYPE)
                                    ";
                    lcRespuesta = loSQL.sql_SeleccionRegistrosXMLV2(lcQueryPreciosCantidades, ref lnFilasAfectadas, ref cError);
                    XmlNode lcVariacion = lcRespuesta.SelectSingleNode("/RESPUESTA/RTA");
                    if (lcVariacion != null)
                    {
                        // Element 2 of getlisting is the product type, not an id; a listing not
                        // found gives an empty list, so this index throws and the catch ends the
                        // whole call.
                        listingId = getlisting(lcVariacion.Attributes["SKU"].Value, jConfigAMZ)[2];
                        if (listingId != null && listingId != "")
                        {
                            // The product type from the listing is what createJPatch puts in the
                            // patch body.
                            string jListJson = createJPatch(lcVariacion, listingId, jConfigAMZ);
                            var client = new RestClient(jConfigAMZ["URLBaseAmz"].ToString());
                            IRestRequest request = new RestRequest("/listings/2021-08-01/items/" + jConfigAMZ["sellerId"].ToString() + "/" + lcVariacion.Attributes["SKU"].Value, Method.PATCH);
                            request.AddQueryParameter("marketplaceIds", jConfigAMZ["marketPlace"].ToString());
                            request.AddParameter("application/json", jListJson, ParameterType.RequestBody);
                            request = autorizacion.SignWithAccessToken(request);
                            // Access token first, SigV4 last, so the signature covers the headers
                            // already added to the request.
                            request = autorizacion.SignWithSTSKeysAndSecurityTokenn(request, client.BaseUrl.Host);
                            IRestResponse response = client.Execute(request);
                            // Only a 200 status parses the body; other codes leave jResponse as it
                            // was.
                            if (response.StatusCode.ToString() == "OK")
                            {
                                jResponse = JObject.Parse(response.Content);
                            }
                        }
                    } else
                    {
                        // The message carries the concatenated code, not the ';'-separated SKU.
                        string jError = "{\"RESPUESTA\":\"PRD " + lcCodigo + " NO ESTA EN AMZ\"}";
                        jResponse = JObject.Parse(jError);
                    }
                    Trace.we7Trace.GetInstance.escribir(1, "Respuest ActualizarOferta variacion " + lcCodigo, jResponse.ToString());
                }
                cJson = "{\"error\":0,\"RESPUESTA\":\"OK\"}";
                jRta = JObject.Parse(cJson);
            } catch (Exception ex)
            {
                // The exception text is joined into the JSON unescaped, so a quote in the message
                // makes this Parse throw.
                cJson = "{\"error\":999,\"descripcion\":\"" + ex.Message + "\"}";
                jRta = JObject.Parse(cJson);
            }
            Trace.we7Trace.GetInstance.escribir(1, "Termino ActualizarOferta ", cJson);
            return jRta;
        }

        /// <summary>
        /// Builds a JSON Patch body with two replace operations, one for the MXN price in the
        /// configured marketplace and one for DEFAULT-channel quantity. Both values are parsed as
        /// double and written back as text, e.g. PRECIO "199.50" becomes "199.5" and CANTIDADES
        /// "10.0" becomes "10" where '.' is the decimal separator. A value that does not parse
        /// throws, wrapped as ApplicationException.
        /// </summary>
        private string createJPatch(XmlNode variacion, string productType, JObject jConfig)
        {
            try
            {
                String marketPlace = jConfig["marketPlace"].ToString();
                String value = "[{\"op\":\"replace\",\"path\":\"/attributes/purchasable_offer\",\"value\":[{\"currency\":\"MXN\",\"our_price\":[{\"schedule\":[{\"value_with_tax\":\"" + Double.Parse(variacion.Attributes["PRECIO"].Value) + "\",\"hidden\":false}],}],\"marketplace_id\":\"" + marketPlace + "\"}],},{\"op\":\"replace\",\"path\":\"/attributes/fulfillment_availability\",\"value\":[{\"fulfillment_channel_code\":\"DEFAULT\",\"quantity\":\"" + Double.Parse(variacion.Attributes["CANTIDADES"].Value) + "\"}]}]";
                String jResponse = "{\"productType\":\"" + productType + "\",\"patches\":" + value + "}";
                return jResponse;
            } catch (Exception ex)
            {
                throw new ApplicationException("ERROR EN Armar Json: " + ex.Message);
            }
        }

        /// <summary>
        /// Builds the PUT body for a new offer on an existing ASIN: new condition, suggested ASIN,
        /// UPC identifier, DEFAULT-channel quantity and MXN price, all in one marketplace, with
        /// requirements LISTING_OFFER_ONLY. Every argument is placed into the string as given,
        /// without escaping.
        /// </summary>
        private string createJProduct(string marketPlace, string asin, string upc, string quantities, string price, string productType)
        {
            String variations = "{\"condition_type\":[{\"value\":\"new_new\",\"marketplace_id\":\"" + marketPlace + "\"}],\"merchant_suggested_asin\":[{\"value\":\"" + asin + "\",\"marketplace_id\":\"" + marketPlace + "\"}],\"externally_assigned_product_identifier\":[{\"value\":\"" + upc + "\",\"marketplace_id\":\"" + marketPlace + "\",\"type\":\"UPC\"}],\"fulfillment_availability\":[{\"fulfillment_channel_code\":\"DEFAULT\",\"quantity\":\"" + quantities + "\"}],\"purchasable_offer\":[{\"currency\":\"MXN\",\"our_price\":[{\"schedule\":[{\"value_with_tax\":\"" + price + "\",\"hidden\":false}],}],\"marketplace_id\":\"" + marketPlace + "\"}],}";
            String jResponse = "{\"productType\":\"" + productType + "\",\"attributes\":" + variations + ",\"requirements\":\"LISTING_OFFER_ONLY\"}";
            return jResponse;
        }

        /// <summary>
        /// Looks up a catalog item by UPC and returns [productType, asin], the reverse of
        /// getlisting's order, from the first item only. When numberOfResults is 0 the list is
        /// empty. A body that is not JSON or lacks numberOfResults throws unwrapped to the caller.
        /// </summary>
        public List<string> searchProduct(string upc, JObject jConfig)
        {
            if(autorizacion == null){
                autorizacion = new Authorization(jConfig);
            } 
            var client = new RestClient(jConfig["URLBaseAmz"].ToString());
            IRestRequest request = new RestRequest("/catalog/2022-04-01/items", Method.GET);
            string asinValue = null;
            string productTypeValue = null;
            List<String> lcRespuesta = new List<string>();
            request.AddQueryParameter("identifiers", upc);
            request.AddQueryParameter("identifiersType", "UPC");
            request.AddQueryParameter("includedData", "summaries, identifiers, productTypes");
            request.AddQueryParameter("marketplaceIds", jConfig["marketPlace"].ToString());
            request = autorizacion.SignWithAccessToken(request);
            request = autorizacion.SignWithSTSKeysAndSecurityTokenn(request, client.BaseUrl.Host);
            IRestResponse response = client.Execute(request);
            JObject result = JObject.Parse(response.Content);
            if (!(int.Parse(result["numberOfResults"].ToString()).Equals(0)))
            {
                asinValue = result["items"][0]["asin"].ToString();
                productTypeValue = result["items"][0]["productTypes"][0]["productType"].ToString();
                lcRespuesta.Add(productTypeValue);
                lcRespuesta.Add(asinValue);
            }
            return lcRespuesta;
        }

        /// <summary>
        /// Creates an offer for each entry of jParams["PRDS"] whose UPC is found in the catalog,
        /// then records its ASIN and type locally. Nothing is returned; the outcome only reaches
        /// the trace. traerJConfig runs outside the try, so a settings failure propagates to the
        /// caller.
        /// </summary>
        public void CrearPRDUpc(string sIdConexion, JObject jParams, GSQL loSQL)
        {
            JObject jConfigAMZ = traerJConfig();
            autorizacion = new Authorization(jConfigAMZ);
            string cJson = "";
            Trace.we7Trace.GetInstance.escribir(1, "CrearProducto", "Entro");
            Trace.we7Trace.GetInstance.escribir(4, "Entro crarProductoUPC AMZ", jParams.ToString());
            try
            {
                foreach (JToken elemento in jParams["PRDS"])
                {
                    List<String> listResponseSearch = searchProduct(elemento["UPC"].ToString(), jConfigAMZ);
                    // Count checks keep an empty search result from throwing; such products are
                    // skipped silently.
                    string asin = listResponseSearch.Count > 1 ? listResponseSearch[1] : null;
                    string productTypePrd = listResponseSearch.Count > 0 ? listResponseSearch[0] : null;
                    if(asin != null && productTypePrd != null)
                    {
                        String prdJson = createJProduct(jConfigAMZ["marketPlace"].ToString(), asin, elemento["UPC"].ToString(), elemento["CANTIDAD"].ToString(), elemento["PRECIO"].ToString(), productTypePrd);
                        var client = new RestClient(jConfigAMZ["URLBaseAmz"].ToString());
                        IRestRequest request = new RestRequest("/listings/2021-08-01/items/" + jConfigAMZ["sellerId"].ToString() + "/" + elemento["SKU"].ToString(), Method.PUT);
                        request.AddQueryParameter("marketplaceIds", jConfigAMZ["marketPlace"].ToString());
                        request.AddParameter("application/json", prdJson, ParameterType.RequestBody);
                        request = autorizacion.SignWithAccessToken(request);
                        request = autorizacion.SignWithSTSKeysAndSecurityTokenn(request, client.BaseUrl.Host);
                        IRestResponse response = client.Execute(request);
                        JObject jResponse = JObject.Parse(response.Content);
                        // A creation counts as done only when the body reports status ACCEPTED;
                        // anything else is traced and the loop moves on.
                        if (jResponse["status"] != null && jResponse["status"].ToString() == "ACCEPTED")
                        {
                            Trace.we7Trace.GetInstance.escribir(4, elemento["SKU"].ToString() + " Creado", response.Content);
                            // The listing is re-read to take asin and type from getlisting's
                            // [name, asin, type] order; if it is not found yet the empty list
                            // throws and the catch ends the loop.
                            listResponseSearch = getlisting(elemento["SKU"].ToString(), jConfigAMZ);
                            asin = listResponseSearch[1];
                            string typePrd = listResponseSearch[2];
                            insertsCrearPrdUPC(asin, elemento["SKU"].ToString(), typePrd);
                        }
                        else
                        {
                            Trace.we7Trace.GetInstance.escribir(1, "SKU " + elemento["SKU"].ToString(), "error al crear el producto");
                        }
                    }
                }
                cJson = "{\"error\":0,\"descripcion\":\"ok\"}";
            }
            catch (Exception ex)
            {
                // Frame 0 is where the exception was thrown, so the line number points there.
                int lnLinea;
                StackTrace trace = new StackTrace(ex, true);
                lnLinea = trace.GetFrame(0).GetFileLineNumber();
                string lcMensaje = "Linea: " + lnLinea.ToString() + " - Mensaje: " + ex.Message;
                cJson = "{\"error\":999,\"descripcion\":\"" + lcMensaje + "\"}";
            }
            Trace.we7Trace.GetInstance.escribir(1, "Termino crearProductoUPC AMZ: ", cJson);
        }

        /// <summary>
        /// Inserts the AMZ_IDV (ASIN) and AMZ_PRDTYPE rows that ActualizarOferta's price query
        /// needs. It depends on goConectBD having been set by traerJConfig. Both inserts share one
        /// command with parameters cleared between them, and VALUES is positional with a fixed '1'
        /// in the third column. A failure is traced and rethrown with cError attached; the first
        /// insert is not undone if the second fails.
        /// </summary>
        private void insertsCrearPrdUPC(string asin, string sku, string productType)
        {
            string lcBdat = goConectBD.getEmpresaBDat();
            GSQL loGSQL = new GSQL(lcBdat);
            long lnFilasAfectadas = 0;
            string cError = "";
            SqlParameter lcParam = new SqlParameter();
            SqlCommand loComando = loGSQL.crearComando(ref lnFilasAfectadas, ref cError);
            Trace.we7Trace.GetInstance.escribir(1, "insertsCrearPrd", sku);
            try
            {
                loComando.Parameters.Clear();
                var crearIdentifierPrd = "INSERT INTO M3PGenAdicionales VALUES(@IdLorrinix,@Sku,'1','AMZ_IDV',@Valor)";
                loComando.Parameters.AddWithValue("@IdLorrinix", (object)gsIdkatios ?? DBNull.Value);
                loComando.Parameters.AddWithValue("@Sku", (object)sku ?? DBNull.Value);
                loComando.Parameters.AddWithValue("@Valor", (object)asin ?? DBNull.Value);
                loComando.CommandText = crearIdentifierPrd.ToString();
                loGSQL.SQL_EjecutaSentencia(loComando, ref lnFilasAfectadas, ref cError);
                loComando.Parameters.Clear();
                var crearProductType = "INSERT INTO M3PGenAdicionales VALUES(@IdLorrinix,@Sku,'1','AMZ_PRDTYPE',@Valor)";
                loComando.Parameters.AddWithValue("@IdLorrinix", (object)gsIdkatios ?? DBNull.Value);
                loComando.Parameters.AddWithValue("@Sku", (object)sku ?? DBNull.Value);
                loComando.Parameters.AddWithValue("@Valor", (object)productType ?? DBNull.Value);
                loComando.CommandText = crearProductType.ToString();
                loGSQL.SQL_EjecutaSentencia(loComando, ref lnFilasAfectadas, ref cError);
            } catch (Exception ex)
            {
                int lnLinea;
                StackTrace trace = new StackTrace(ex, true);
                lnLinea = trace.GetFrame(0).GetFileLineNumber();
                string lcMensaje = "Linea: " + lnLinea.ToString() + " - sError: " + cError + " - Mensaje: " + ex.Message;
                Trace.we7Trace.GetInstance.escribir(0, "insertsCrearPrd", "CATCH: " + lcMensaje);
                throw new ApplicationException("ERROR AL HACER INSERTS SHOPIFY: " + lcMensaje);
            }
        }

        /// <summary>
        /// Returns [fulfilment name, asin, productType] for a listing. The name is "AMAZON" when an
        /// AMAZON_NA channel exists, otherwise "GarbeMex". A listing that is not found gives an empty
        /// list.
        /// </summary>
        public List<String> getlisting(string sku, JObject jConfig)
        {
            // Created only when missing, so a caller that already set autorizacion keeps its
            // credentials.
            if (autorizacion == null)
            {
                autorizacion = new Authorization(jConfig);
            }
            // lcPrecio and FulfillmentQuantity are filled below but not part of the result.
            string lcPrecio;
            string nombreC = "";
            string FulfillmentQuantity;
            string productTypeValue = null;
            List<String> lcRespuesta = new List<string>();
            try
            {
                var client = new RestClient(jConfig["URLBaseAmz"].ToString());
                IRestRequest request = new RestRequest("/listings/2021-08-01/items/" + jConfig["sellerId"].ToString() + "/" + sku, Method.GET);
                request.AddQueryParameter("includedData", "summaries, attributes");
                request.AddQueryParameter("marketplaceIds", jConfig["marketPlace"].ToString());
                request = autorizacion.SignWithAccessToken(request);
                request = autorizacion.SignWithSTSKeysAndSecurityTokenn(request, client.BaseUrl.Host);
                IRestResponse response = client.Execute(request);
                JObject result = JObject.Parse(response.Content);
                // A response without a sku field, such as an error body, leaves the list empty.
                if (result["sku"] != null) {
                    // A listing without a purchasable_offer price makes this lookup throw,
                    // rethrown below as ApplicationException.
                    lcPrecio = result["attributes"]["purchasable_offer"][0]["our_price"][0]["schedule"][0]["value_with_tax"].ToString();
                    foreach (JObject resp in result["attributes"]["fulfillment_availability"])
                    {
                        // Any AMAZON_NA entry sets the name, whatever the order of entries.
                        if (resp["fulfillment_channel_code"].ToString() == "AMAZON_NA")
                        {
                            nombreC = "AMAZON";
                        }

                        if (resp["fulfillment_channel_code"].ToString() == "DEFAULT")
                        {
                            FulfillmentQuantity = resp["quantity"].ToString();
                        }
                    }

                    // The fixed fallback name is used when no AMAZON_NA entry exists.
                    if(nombreC == null || nombreC == "")
                    {
                        nombreC = "GarbeMex";
                    }
                    lcRespuesta.Add(nombreC);
                    lcRespuesta.Add(result["summaries"][0]["asin"].ToString());
                }

                // Same check as above, so the list is either empty or holds all three elements.
                if (result["sku"] != null)
                {
                    productTypeValue = result["summaries"][0]["productType"].ToString();
                    lcRespuesta.Add(productTypeValue);
                }
                return lcRespuesta;
            } catch (Exception ex)
            {
                throw new ApplicationException("ERROR EN traerPrdType: " + ex.Message);
            }
        }
    }

    /// <summary>
    /// Holds the LWA and IAM credentials taken from the JSON settings and signs RestSharp requests
    /// for the Selling Partner API.
    /// </summary>
    public class Authorization
    {

        private string _clientId { get; set; }

        public string clientId { get => _clientId; set => _clientId = value; }

        private string _clientSecret { get; set; }

        public string clientSecret { get => _clientSecret; set => _clientSecret = value; }

        private string _refreshToken { get; set; }

        public string refreshToken { get => _refreshToken; set => _refreshToken = value; }

        private string _roleARN { get; set; }

        public string roleARN { get => _roleARN; set => _roleARN = value; }

        private string _accessKey { get; set; }

        public string accessKey { get => _accessKey; set => _accessKey = value; }

        private string _secretKey { get; set; }

        public string secretKey { get => _secretKey; set => _secretKey = value; }

        /// <summary>
        /// Keys map as ClientId, ClientSecret, refreshToken, RoleArn, UserKey to accessKey and
        /// UserSecret to secretKey; a missing key throws NullReferenceException on ToString.
        /// </summary>
        public Authorization(JObject jConfig)
        {
            clientId = jConfig["ClientId"].ToString();
            clientSecret = jConfig["ClientSecret"].ToString();
            refreshToken = jConfig["refreshToken"].ToString();
            roleARN = jConfig["RoleArn"].ToString();
            accessKey = jConfig["UserKey"].ToString();
            secretKey = jConfig["UserSecret"].ToString();
        }

        /// <summary>
        /// The LWA signer uses the refresh token against the endpoint in the URLTokenLWA app
        /// setting to get an access token and adds it to the request; a missing or invalid setting
        /// makes new Uri throw.
        /// </summary>
        public IRestRequest SignWithAccessToken(IRestRequest restRequest)
        {
            var awsAuthenticationCredentials = new LWAAuthorizationCredentials
            {
                ClientId = clientId,
                ClientSecret = clientSecret,
                Endpoint = new Uri(System.Configuration.ConfigurationManager.AppSettings["URLTokenLWA"]),
                RefreshToken = refreshToken
            };

            var signer = new LWAAuthorizationSigner(awsAuthenticationCredentials);

            return signer.Sign(restRequest);
        }

        /// <summary>
        /// Assumes the configured role through STS in us-east-1 on every call, so each signed
        /// request costs an extra STS round trip, then signs with the temporary keys.
        /// </summary>
        public IRestRequest SignWithSTSKeysAndSecurityTokenn(IRestRequest restRequest, string host)
        {
            AssumeRoleResponse assumeRoleResponse = null;


            //  Retrieve new STS keys and session token
            using (var stsClient = new AmazonSecurityTokenServiceClient(accessKey, secretKey, RegionEndpoint.USEast1))
            {
                AssumeRoleRequest stsRequest = new AssumeRoleRequest()
                {
                    RoleArn = roleARN,
                    DurationSeconds = 950,
                    RoleSessionName = "ApiFenvalio"
                };
                // Result blocks until STS answers; a failure surfaces as AggregateException.
                assumeRoleResponse = stsClient.AssumeRoleAsync(stsRequest).Result;
            }

            //  Configure the signer with the temporary AWS credentials
            var awsAuthenticationCredentials = new AWSAuthenticationCredentials
            {
                AccessKeyId = assumeRoleResponse.Credentials.AccessKeyId,
                SecretKey = assumeRoleResponse.Credentials.SecretAccessKey,
                Region = "us-east-1"
            };

            //  Set the sts token header
            restRequest.AddHeader("x-amz-security-token", assumeRoleResponse.Credentials.SessionToken);

            //  Create a signer instance and sign the request
            var signer = new AWSSigV4Signer(awsAuthenticationCredentials);

            // The host is passed separately because the signature includes the host the request is
            // sent to.
            return signer.Sign(restRequest, host);
        }
        
    }
}
