/*
 * Creates products in the Shopify admin API from catalog rows, and pushes stock and price updates
 * for existing ones, saving the store's ids back into the database. traerConfig supplies two JSON
 * objects per call: the API URL and access token, and the stored-procedure names. CrearProducto
 * gets candidate groups from traerSkp1Skp2 or from the request, has traerJBody run a stored
 * procedure to build each product body, posts it, and on success calls insertsCrearPrd to store
 * the returned ids. actualizarOferta walks SKUs through actualizarCantidades then
 * actualizarPrecio, and calls CambiarFechaPrd when either returns a failing status. Each database
 * step opens its own GSQL on the company connection string.
 */
using System;
using System.Web;
using System.Collections.Generic;
using System.Xml;
using WE8Persistencia;
using System.Xml.Linq;
using System.Data.SqlClient;
using Newtonsoft.Json.Linq;
using Trace;
using RestSharp;
using static System.Net.Mime.MediaTypeNames;

namespace Websites.Negocio
{
    public class RNShopify
    {
        string gsIdkatios;
        conectBD goConectBD;
        String gsConexion;
        /// <summary>
        /// Selects the Integraciones row that traerConfig reads. The public methods take a
        /// parameter with the same name, but traerConfig uses this field.
        /// </summary>
        string sIdConexion;
        public RNShopify(string gsIdkatios, string sIdConexion)
        {
            this.gsIdkatios = gsIdkatios;
            goConectBD = new conectBD(gsIdkatios);
            gsConexion = goConectBD.getEmpresaBDat();
            this.sIdConexion = sIdConexion;
        }
        /// <summary>
        /// Returns the distinct SKP1/SKP2/TIPO groups under the given SKP1 that have at least one
        /// SKU meeting three conditions: the SKU has no SHPF_IDV attribute, an active FILESYSTEM
        /// entry exists at path TIPO/SKP1/SKP2, and the stock at location '1' is above zero. The
        /// result is a JObject whose RESPUESTA array CrearProducto iterates, or null when nothing
        /// qualifies. Any failure is rethrown as ApplicationException with the original message.
        /// </summary>
        public JObject traerSkp1Skp2(JToken item) {
            string connStrConf = goConectBD.getEmpresaBDat();
            GSQL loSql = new GSQL(connStrConf);
            string sSql, sJson;
            long Regs = 0;
            string sError = "";
            try
            {
                // Single quotes in SKP1 are doubled, so O'X is sent as 'O''X'. Because the
                // SHPF_IDV join is a LEFT JOIN tested for null, SKUs already saved by
                // insertsCrearPrd drop out of the result.
                sSql = @"SELECT DISTINCT GEN.SKP1 AS SKP1, GEN.SKP2 AS SKP2, GEN.TIPO AS TIPO FROM M3PRDGRP GRP WITH(NOLOCK) INNER JOIN M3PRDGENERAL GEN WITH(NOLOCK) ON GRP.IDKATIOS = GEN.IDKATIOS AND GRP.SKP1 = GEN.SKP1 AND GEN.SKP1 = '" + item["SKP1"].ToString().Replace("'", "''") + @"' LEFT JOIN M3PGenAdicionales HIJO WITH(NOLOCK) ON HIJO.IDKATIOS = GEN.IDKATIOS AND HIJO.SKU = GEN.SKU AND HIJO.ATRIBUTO = 'SHPF_IDV' LEFT JOIN M3SaldosItemUb SIU WITH(NOLOCK) ON SIU.IDKATIOS = GEN.IDKATIOS AND SIU.ITEM = GEN.SKU AND SIU.UBICACION IN ('1') AND SIU.CONCEPTO = 'CANTIDAD' LEFT JOIN FILESYSTEM F WITH(NOLOCK) ON GEN.IDKATIOS = F.IDKATIOS AND F.PATH = CONCAT(GEN.TIPO, '/', GEN.SKP1, '/', GEN.SKP2) AND F.ESTADO = 'ACT' WHERE GRP.IDKATIOS = '" + gsIdkatios + "' and HIJO.VALOR is null and F.IDKATIOS IS NOT NULL AND cast(SIU.VALOR as numeric) > 0 FOR JSON PATH, ROOT('RESPUESTA')";
                sJson = loSql.sql_SeleccionValor(sSql, ref Regs, ref sError);
                loSql.closeConnection();
                
                // FOR JSON gives no text when no rows match, so an empty result becomes null
                // instead of a parse error.
                return string.IsNullOrWhiteSpace(sJson) ? null : JObject.Parse(sJson);
            }
            catch (Exception e) {
                throw new ApplicationException("ERROR TRAER CODIGOS CREAR PRD SHOPIFY: " + e.Message);
            }
        }

        public JObject traerJBody(JToken variacion, string sp, string metodo)
        {
            string connStrConf = goConectBD.getEmpresaBDat();
            GSQL loSql = new GSQL(connStrConf);
            String sResultado = "";
            long iRegs = 0;
            string sErr = "";
            SqlParameter loParam = new SqlParameter();
            SqlCommand cmd = loSql.crearComando(ref iRegs, ref sErr);
            try
            {
                // CrearProducto passes "CREARPRD" + METODO, so this branch matches METODO
                // "SKP1SKP2" and the next one matches "SKP1".
                if (metodo == "CREARPRDSKP1SKP2")
                {
                    cmd.CommandType = System.Data.CommandType.StoredProcedure;
                    cmd.CommandText = sp;
                    loParam = cmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                    loParam.Value = gsIdkatios;
                    loParam = cmd.Parameters.Add("@SKP1", System.Data.SqlDbType.VarChar);
                    loParam.Value = variacion["SKP1"].ToString();
                    loParam = cmd.Parameters.Add("@SKP2", System.Data.SqlDbType.VarChar);
                    loParam.Value = variacion["SKP2"].ToString();
                    loParam = cmd.Parameters.Add("@TIPO", System.Data.SqlDbType.VarChar);
                    // In this mode TIPO is the first character of SKP1, so SKP1 "A123" gives TIPO
                    // "A". An empty SKP1 makes Substring throw, and that ends in the catch below.
                    loParam.Value = variacion["SKP1"].ToString().Substring(0,1);
                    // Declared as an output parameter with a large size so the whole JSON body
                    // fits. It starts as an empty string.
                    loParam = cmd.Parameters.Add("@RESULT", System.Data.SqlDbType.NVarChar, 999999);
                    loParam.Value = "";
                    loParam.Direction = System.Data.ParameterDirection.Output;
                }
                if (metodo == "CREARPRDSKP1")
                {
                    cmd.CommandType = System.Data.CommandType.StoredProcedure;
                    cmd.CommandText = sp;
                    loParam = cmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                    loParam.Value = gsIdkatios;
                    loParam = cmd.Parameters.Add("@SKP1", System.Data.SqlDbType.VarChar);
                    loParam.Value = variacion["SKP1"].ToString();
                    loParam = cmd.Parameters.Add("@TIPO", System.Data.SqlDbType.VarChar);
                    // In single-group mode TIPO comes from the row itself, not from SKP1.
                    loParam.Value = variacion["TIPO"].ToString();
                    loParam = cmd.Parameters.Add("@RESULT", System.Data.SqlDbType.NVarChar, 999999);
                    loParam.Value = "";
                    loParam.Direction = System.Data.ParameterDirection.Output;
                }

                if (metodo == "ACTCANT")
                {
                    // The SKU arrives as three ';'-separated parts that are joined without a
                    // separator, so "A;B;C" becomes "ABC". Fewer than three parts throws
                    // IndexOutOfRangeException, and any parts after the third are ignored.
                    string[] parts = variacion["SKU"].ToString().Split(';');
                    string SKUPRD1 = parts[0];
                    string SKUPRD2 = parts[1];
                    string SKUPRD3 = parts[2];
                    string SKU = SKUPRD1 + SKUPRD2 + SKUPRD3;
                    cmd.CommandType = System.Data.CommandType.StoredProcedure;
                    cmd.CommandText = sp;
                    loParam = cmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                    loParam.Value = gsIdkatios;
                    loParam = cmd.Parameters.Add("@SKU", System.Data.SqlDbType.VarChar);
                    loParam.Value = SKU;
                    loParam = cmd.Parameters.Add("@METODO", System.Data.SqlDbType.VarChar);
                    // ACTCANT and ACTPRECIO call the same procedure and differ only in this value,
                    // which tells it which body to build.
                    loParam.Value = "CANTIDAD";
                    loParam = cmd.Parameters.Add("@RESULT", System.Data.SqlDbType.NVarChar, 999999);
                    loParam.Value = "";
                    loParam.Direction = System.Data.ParameterDirection.Output;
                }
                if (metodo == "ACTPRECIO")
                {
                    string[] parts = variacion["SKU"].ToString().Split(';');
                    string SKUPRD1 = parts[0];
                    string SKUPRD2 = parts[1];
                    string SKUPRD3 = parts[2];
                    string SKU = SKUPRD1 + SKUPRD2 + SKUPRD3;
                    cmd.CommandType = System.Data.CommandType.StoredProcedure;
                    cmd.CommandText = sp;
                    loParam = cmd.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                    loParam.Value = gsIdkatios;
                    loParam = cmd.Parameters.Add("@SKU", System.Data.SqlDbType.VarChar);
                    loParam.Value = SKU;
                    loParam = cmd.Parameters.Add("@METODO", System.Data.SqlDbType.VarChar);
                    loParam.Value = "PRECIO";
                    loParam = cmd.Parameters.Add("@RESULT", System.Data.SqlDbType.NVarChar, 999999);
                    loParam.Value = "";
                    loParam.Direction = System.Data.ParameterDirection.Output;
                }

                loSql.sql_EjecutaSPQuery(cmd, ref iRegs, ref sErr);
                // The output value is read only after the procedure has run. It is converted to
                // text before parsing.
                sResultado = cmd.Parameters["@RESULT"].Value.ToString();

                loSql.closeConnection();
                JObject jBody;
                // The inner try turns a non-JSON result into null, so a product the procedure
                // cannot build is skipped rather than aborting the caller.
                try
                {
                    jBody = JObject.Parse(sResultado);

                }
                catch
                {
                    jBody = null;
                }
                return jBody;
            }
            catch (Exception e)
            {
                // The line number comes from the exception's first stack frame. It is 0 when no
                // debug symbols are available.
                int iLineNumber = new System.Diagnostics.StackTrace(e, true).GetFrame(0).GetFileLineNumber();
                string sMessage = "Linea: " + iLineNumber + " - Mensaje: " + e.Message;
                we7Trace.GetInstance.escribir(1, "traerJBody", "CATCH - " + sp + ": " + sMessage);
                throw new ApplicationException("ERROR TRAER PLANTILLA CREAR PRD SHOPIFY: " + sMessage);
            }
        }

        /// <summary>
        /// Creates store products and returns {"error":0} when every item succeeded. It returns
        /// {"error":1} with a comma-joined list of "SKP1;SKP2" entries that failed, or
        /// {"error":999} when an exception stops the run. Products already posted before an
        /// exception remain in the store. METODO "SKP1SKP2" expands each PRDS entry through
        /// traerSkp1Skp2, and "SKP1" takes rows straight from jParams["RESPUESTA"]. Any other
        /// METODO processes nothing and reports ok.
        /// </summary>
        public JObject CrearProducto(string sIdConexion, JObject jParams, GSQL loSQL)
        {
            JObject jResp, jBody, jRespPrd;
            String sRes = "";
            String sResNoCrear = "";
            JObject jResultado;
            List<string> lresNoCrear = new List<string>();

            we7Trace.GetInstance.escribir(1, "CrearProducto", "Entro");
            we7Trace.GetInstance.escribir(4, "Entro crarProducto Shopify", jParams.ToString());
            try
            {
                // Element 0 holds url_admin_api and access_token, and element 1 holds the
                // procedure names, of which CP is used here.
                List<JObject> list = traerConfig("CREARPRD");
                JObject jConfig = list[0];
                JObject jConfigOfertas = list[1];
                if (jParams["METODO"].ToString().Equals("SKP1SKP2"))
                {
                    foreach (JToken prd in jParams["PRDS"])
                    {
                        // A null result means no group under this SKP1 qualifies, so nothing is
                        // posted or reported for it.
                        jRespPrd = traerSkp1Skp2(prd);
                        if (jRespPrd != null)
                        {
                            foreach (JToken variacion in jRespPrd["RESPUESTA"])
                            {
                                jResp = traerJBody(variacion, jConfigOfertas["CP"].ToString(), "CREARPRD" + jParams["METODO"]);
                                // If traerJBody returned null, the item is listed as not created.
                                if (jResp != null && jResp["RESPUESTA"] != null)
                                {
                                    // Only the first element of the procedure's RESPUESTA array is
                                    // sent as the product body.
                                    jBody = (JObject)jResp["RESPUESTA"][0];
                                    RestClient clientSend = new RestClient(jConfig["url_admin_api"].ToString());
                                    IRestRequest sendPost = new RestRequest("/2023-10/products.json", Method.POST);
                                    sendPost.AddParameter("application/json", Newtonsoft.Json.JsonConvert.SerializeObject(jBody), ParameterType.RequestBody);
                                    sendPost.AddHeader("Content-Type", "application/json");
                                    sendPost.AddHeader("X-Shopify-Access-Token", jConfig["access_token"].ToString());
                                    // Sets TLS 1.2 process-wide before each request, which affects
                                    // every other connection in the process too.
                                    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;
                                    IRestResponse resCrearPrd = clientSend.Execute(sendPost);
                                    // If the response content is not JSON, Parse throws. The outer
                                    // catch then ends the whole run with error 999.
                                    JObject jResPostPrd = JObject.Parse(resCrearPrd.Content);
                                    we7Trace.GetInstance.escribir(2, "Respuesta SKP1SKP2: " + variacion["SKP1"] + variacion["SKP2"], resCrearPrd.StatusCode.ToString());
                                    // A "product" key in the reply means the product was created.
                                    // Otherwise the reply is an error body, and the group is
                                    // listed as not created.
                                    if (jResPostPrd["product"] != null)
                                    {
                                        insertsCrearPrd(jResPostPrd, variacion, jParams["METODO"].ToString());
                                    }
                                    else
                                    {
                                        // The prefix is set only on the first failure, so
                                        // "descripcion" holds it once, followed by all entries.
                                        if(sResNoCrear=="") sResNoCrear = "No se pudieron crear los siguientes prds: ";
                                        lresNoCrear.Add(variacion["SKP1"].ToString() + ";" + variacion["SKP2"].ToString());
                                    }
                                }
                                else
                                {
                                    if(sResNoCrear=="") sResNoCrear = "No se pudieron crear los siguientes prds: ";
                                    lresNoCrear.Add(variacion["SKP1"].ToString() + ";" + variacion["SKP2"].ToString());
                                }                                
                            }
                        }
                    }
                }
                else if (jParams["METODO"].ToString().Equals("SKP1"))
                {
                    foreach (JToken variacion in jParams["RESPUESTA"])
                    {
                        // Same flow as the SKP1SKP2 branch, but each row is used directly without
                        // a traerSkp1Skp2 lookup.
                        jResp = traerJBody(variacion, jConfigOfertas["CP"].ToString(), "CREARPRD"+jParams["METODO"]);
                        if (jResp != null && jResp["RESPUESTA"] != null)
                        {

                            jBody = (JObject)jResp["RESPUESTA"][0];
                            we7Trace.GetInstance.escribir(2, "CrearProducto", "Body: "+ jBody.ToString());
                            we7Trace.GetInstance.escribir(2, "CrearProducto", "url_admin_api: " + jConfig["url_admin_api"].ToString());
                            we7Trace.GetInstance.escribir(2, "CrearProducto", "request: " + "/2023-10/products.json");
                            RestClient clientSend = new RestClient(jConfig["url_admin_api"].ToString());
                            IRestRequest sendPost = new RestRequest("/2023-10/products.json", Method.POST);
                            sendPost.AddParameter("application/json", Newtonsoft.Json.JsonConvert.SerializeObject(jBody), ParameterType.RequestBody);
                            sendPost.AddHeader("Content-Type", "application/json");
                            sendPost.AddHeader("X-Shopify-Access-Token", jConfig["access_token"].ToString());
                            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;
                            IRestResponse resCrearPrd = clientSend.Execute(sendPost);
                            JObject jResPostPrd = JObject.Parse(resCrearPrd.Content);
                            we7Trace.GetInstance.escribir(2, "Respuesta SKP1: " + variacion["SKP1"], resCrearPrd.StatusCode.ToString());
                            if (jResPostPrd["product"] != null)
                            {
                                insertsCrearPrd(jResPostPrd, variacion, jParams["METODO"].ToString());
                            }
                            else
                            {
                                if (sResNoCrear == "") sResNoCrear = "No se pudieron crear los siguientes prds: ";
                                // Here SKP2 is concatenated as a JToken, so if the row has no SKP2
                                // the entry becomes "SKP1;" with an empty second part.
                                lresNoCrear.Add(variacion["SKP1"].ToString() + ";" + variacion["SKP2"]);
                            }

                        }
                        else {

                            if (sResNoCrear == "") sResNoCrear = "No se pudieron crear los siguientes prds: ";
                            lresNoCrear.Add(variacion["SKP1"].ToString() + ";" + variacion["SKP2"]);
                        }                        
                    }
                }

                if (sResNoCrear == "")
                {
                    sRes = "{\"error\":0,\"descripcion\":\"ok\"}";
                }
                else
                {
                    // Failed entries are joined with commas, so ["A1;01","A2;02"] gives
                    // "A1;01,A2;02" after the prefix.
                    string s = string.Join(",",lresNoCrear.ToArray());
                    sRes = "{\"error\":1,\"descripcion\":\"" + sResNoCrear + s + "\"}";
                }
                

                jResultado = JObject.Parse(sRes);
            }
            catch (Exception e)
            {
                int iLineNumber = new System.Diagnostics.StackTrace(e, true).GetFrame(0).GetFileLineNumber();
                string sMessage = "Linea: " + iLineNumber + " - Mensaje: " + e.Message;
                // This error path also returns normally instead of throwing, so callers always get
                // a JObject.
                sRes = "{\"error\":999,\"descripcion\":\"" + sMessage + "\"}";
                jResultado = JObject.Parse(sRes);
            }

            we7Trace.GetInstance.escribir(1, "Termino crearProductos Shopify: ", sRes);

            return jResultado;
        }

        /// <summary>
        /// Sends one SKU's stock level to the inventory_levels/set endpoint using a body built by
        /// the procedure in ACTCANT mode. It returns the parsed reply with a StatusCode field
        /// added. If the reply is not JSON, it returns a RESPUESTA/DESCRIPCION object holding the
        /// raw text. If the procedure produced no body, it returns "PRD &lt;SKU&gt; NO ESTA EN
        /// SHPF". Exceptions are rethrown with the prefix "ERROR EN actCant".
        /// </summary>
        public JObject actualizarCantidades(JObject jConfig, JToken prd, string storedProd)
        {
            JObject jResp = null;
            // The SKU is split here only to build the joined SKU for messages. traerJBody splits
            // it again for its parameter.
            string[] parts = prd["SKU"].ToString().Split(';');
            string SKUPRD1 = parts[0];
            string SKUPRD2 = parts[1];
            string SKUPRD3 = parts[2];
            string SKU = SKUPRD1 + SKUPRD2 + SKUPRD3;
            try
            {
                JObject jBody = traerJBody(prd, storedProd, "ACTCANT");
                if (jBody != null)
                {
                    RestClient clientSend = new RestClient(jConfig["url_admin_api"].ToString());
                    IRestRequest sendPost = new RestRequest("2023-10/inventory_levels/set.json", Method.POST);
                    sendPost.AddParameter("application/json", Newtonsoft.Json.JsonConvert.SerializeObject(jBody), ParameterType.RequestBody);
                    sendPost.AddHeader("Content-Type", "application/json");
                    sendPost.AddHeader("X-Shopify-Access-Token", jConfig["access_token"].ToString());
                    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;
                    IRestResponse resInvUpdt = clientSend.Execute(sendPost);
                    try
                    {
                        jResp = JObject.Parse(resInvUpdt.Content);
                        // StatusCode holds the enum name of the HTTP status, such as "OK" or
                        // "NotFound", which actualizarOferta compares as text.
                        jResp["StatusCode"] = resInvUpdt.StatusCode.ToString();
                    }
                    catch
                    {
                        // The raw response content is placed as a quoted JSON string value, so
                        // parsing this string again succeeds for any content.
                        string sRes = "{\"RESPUESTA\":\"Error al convertir JSON\", \"DESCRIPCION\":" + Newtonsoft.Json.JsonConvert.ToString(resInvUpdt.Content) + "}";
                        jResp = JObject.Parse(sRes);
                    }
                }
                else
                {
                    // This result and the non-JSON one have no StatusCode, so actualizarOferta
                    // does not count them as failures.
                    string sRes = "{\"RESPUESTA\":\"PRD " + SKU + " NO ESTA EN SHPF\"}";
                    jResp = JObject.Parse(sRes);
                }
            }
            catch (Exception e)
            {

                throw new ApplicationException("ERROR EN actCant: " + e.Message);
            }
            // Every path above either assigns jResp or throws, so it is not null here.
            we7Trace.GetInstance.escribir(2, "Resp actualizarCantidades " + SKU, jResp.ToString());
            return jResp;
        }
        /// <summary>
        /// Same shape as actualizarCantidades, but the body is built in ACTPRECIO mode and sent
        /// with PUT to the variant resource. The variant id is read from the body itself.
        /// </summary>
        public JObject actualizarPrecio(JObject jConfig, JToken prd, string storedProd)
        {
            JObject jResp = null;
            string[] parts = prd["SKU"].ToString().Split(';');
            string SKUPRD1 = parts[0];
            string SKUPRD2 = parts[1];
            string SKUPRD3 = parts[2];
            string SKU = SKUPRD1 + SKUPRD2 + SKUPRD3;
            string sRes = "";
            try
            {
                JObject jBody = traerJBody(prd, storedProd, "ACTPRECIO");
                if (jBody != null)
                {
                    RestClient clientSend = new RestClient(jConfig["url_admin_api"].ToString());
                    // The id comes from jBody.variant.id. If the procedure's body lacks it, this
                    // throws and the error is rethrown as "ERROR EN actPrecio".
                    IRestRequest sendPost = new RestRequest("2023-10/variants/" + jBody["variant"]["id"].ToString() + ".json", Method.PUT);
                    sendPost.AddParameter("application/json", Newtonsoft.Json.JsonConvert.SerializeObject(jBody), ParameterType.RequestBody);
                    sendPost.AddHeader("Content-Type", "application/json");
                    sendPost.AddHeader("X-Shopify-Access-Token", jConfig["access_token"].ToString());
                    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;
                    IRestResponse resInvUpdt = clientSend.Execute(sendPost);
                    try
                    {
                        jResp = JObject.Parse(resInvUpdt.Content);
                        jResp["StatusCode"] = resInvUpdt.StatusCode.ToString();
                    }
                    catch
                    {
                        sRes = "{\"RESPUESTA\":\"Error al convertir JSON\", \"DESCRIPCION\":" + Newtonsoft.Json.JsonConvert.ToString(resInvUpdt.Content) + "}";
                        jResp = JObject.Parse(sRes);
                    }
                }
                else
                {
                    sRes = "{\"RESPUESTA\":\"PRD " + SKU + " NO ESTA EN SHPF\"}";
                    jResp = JObject.Parse(sRes);
                }
            }
            catch (Exception e)
            {

                throw new ApplicationException("ERROR EN actPrecio: " + e.Message);
            }
            we7Trace.GetInstance.escribir(2, "Resp actualizarPrecio " + SKU, jResp.ToString());
            return jResp;
        }
        /// <summary>
        /// Updates stock and then price for each PRDS entry, using the AO procedure from the
        /// ACTOFER configuration for both. It returns {"error":0,"RESPUESTA":"OK"} after all SKUs
        /// are done. The first exception stops the loop and returns error 999 nested under
        /// RESPUESTA, and SKUs already handled keep their updates.
        /// </summary>
        public JObject actualizarOferta(string sIdConexion, JObject jParams, GSQL loSQL)
        {
            List<string> lresNoCrear = new List<string>();
            string sRes;
            JObject jReturnResponse;
            we7Trace.GetInstance.escribir(1, "actualizarOferta", "Entro");
            we7Trace.GetInstance.escribir(1, "Entro actualizarOferta Shopify: ", jParams.ToString());
            try
            {
                List<JObject> list = traerConfig("ACTOFER");
                JObject jConfig = list[0];
                JObject jConfigOfertas = list[1];
                foreach (JToken prd in jParams["PRDS"])
                {
                    // A SKU with fewer than three parts throws here, outside the inner try, so it
                    // reaches the outer catch without the SKU in the message.
                    string[] parts = prd["SKU"].ToString().Split(';');
                    string SKUPRD1 = parts[0];
                    string SKUPRD2 = parts[1];
                    string SKUPRD3 = parts[2];
                    string SKU = SKUPRD1 + SKUPRD2 + SKUPRD3;
                    try
                    {
                        we7Trace.GetInstance.escribir(4, "Entro Actualizar Prd " + SKU, "Entro");
                        JObject jResCant = actualizarCantidades(jConfig, prd, jConfigOfertas["AO"].ToString());
                        JObject jResPrice = actualizarPrecio(jConfig, prd, jConfigOfertas["AO"].ToString());
                        // A failure is any present StatusCode other than OK or NotFound. For
                        // example, quantity "OK" with price "BadRequest" calls CambiarFechaPrd,
                        // while "NotFound" or a missing StatusCode does not.
                        if ((jResCant["StatusCode"] != null && jResCant["StatusCode"].ToString() != "OK" && jResCant["StatusCode"].ToString() != "NotFound") || (jResPrice["StatusCode"] != null && jResPrice["StatusCode"].ToString() != "OK" && jResPrice["StatusCode"].ToString() != "NotFound"))
                        {
                            this.CambiarFechaPrd(SKU);
                        }
                        // Pauses 250 ms after each SKU, so 40 SKUs add at least 10 seconds of
                        // waiting.
                        System.Threading.Thread.Sleep(250);
                    }
                    catch (Exception e)
                    {
                        throw new ApplicationException("Error al actualizar SKU: " + SKU + " " + e.Message);
                    }
                }
                sRes = "{\"error\":0,\"RESPUESTA\":\"OK\"}";
                jReturnResponse = JObject.Parse(sRes);
            }
            catch (Exception e)
            {
                // Unlike CrearProducto, the error code is nested inside a RESPUESTA object here.
                sRes = "{\"RESPUESTA\":{\"error\":999,\"descripcion\":\"" + e.Message + "\"}}";
                jReturnResponse = JObject.Parse(sRes);
            }
            we7Trace.GetInstance.escribir(1, "Termino actualizarOferta ", sRes);
            return jReturnResponse;
        }

        /// <summary>
        /// Sets FECHAACT to the current time plus 20 minutes, as text like "2000-01-01
        /// 10:20:00.000" when run at 10:00, for the given SKU of this company. The row count and
        /// error text are only traced, never thrown, so a failed update does not stop
        /// actualizarOferta.
        /// </summary>
        private void CambiarFechaPrd(string sku)
        {
            string SRet = "";
            long iRet = 0;
            string connStrProd = goConectBD.getEmpresaBDat();
            GSQL loSql = new GSQL(connStrProd);
            SqlCommand command = loSql.crearComando(ref iRet, ref SRet);
            string sSentence = @"UPDATE M3PRDGENERAL SET
	                                FECHAACT = @FECHAACT
                                WHERE
	                                IDKATIOS = @IDKATIOS AND
	                                SKU = @SKU";
            // Parameters are cleared first so that only the three below are bound to the
            // statement.
            command.Parameters.Clear();
            command.CommandText = sSentence;
            command.Parameters.AddWithValue("@FECHAACT", DateTime.Now.AddMinutes(20).ToString("yyyy-MM-dd HH:mm:ss.fff"));
            command.Parameters.AddWithValue("@IDKATIOS", gsIdkatios);
            command.Parameters.AddWithValue("@SKU", sku);
           
            loSql.SQL_EjecutaSentencia(command, ref iRet, ref SRet);
            we7Trace.GetInstance.escribir(4, "Actualizar Fecha PRD " + iRet, SRet);
        }

        /// <summary>
        /// Saves the store ids returned for a newly created product. The product id goes into
        /// M3PRDADICIONALES under SHPF_ID_&lt;SKP2&gt; in SKP1SKP2 mode or SHPF_ID in SKP1 mode.
        /// Each returned variant adds two M3PGenAdicionales rows: SHPF_INV for inventory_item_id
        /// and SHPF_IDV for the variant id. The INSERTs list values by position, so they depend on
        /// the tables' column order. Any failure is traced with SRet and rethrown, after the
        /// product already exists in the store.
        /// </summary>
        private void insertsCrearPrd(JObject jResp, JToken variacion, string metodo)
        {
            string connStrProd = goConectBD.getEmpresaBDat();
            GSQL loSql = new GSQL(connStrProd);
            long iRet = 0;
            string SRet = "";

            SqlParameter loParam = new SqlParameter();

            SqlCommand command = loSql.crearComando(ref iRet, ref SRet);

            we7Trace.GetInstance.escribir(1, "insertsCrearPrd", jResp.ToString());
            try
            {
                if (metodo == "SKP1SKP2")
                {
                    var qrrPM = "INSERT INTO M3PRDADICIONALES VALUES(@IDKATIOS,@SKP1,@ATRIBUTO,@VALOR,'0','0',@TIPO,NULL)";
                    command.Parameters.Clear();
                    command.Parameters.AddWithValue("@IDKATIOS", gsIdkatios);
                    command.Parameters.AddWithValue("@SKP1", variacion["SKP1"].ToString());
                    // The attribute name carries the group's SKP2, so SKP2 "07" is stored as
                    // "SHPF_ID_07".
                    command.Parameters.AddWithValue("@ATRIBUTO", "SHPF_ID_" + variacion["SKP2"].ToString());
                    command.Parameters.AddWithValue("@VALOR", jResp["product"]["id"]?.ToString() ?? "");
                    // TIPO is again the first character of SKP1, matching what traerJBody sent to
                    // the procedure in this mode.
                    command.Parameters.AddWithValue("@TIPO", variacion["SKP1"].ToString().Substring(0, 1));
                    command.CommandText = qrrPM;
                    loSql.SQL_EjecutaSentencia(command, ref iRet, ref SRet);
                }
                if (metodo == "SKP1")
                {
                    var qrrPM = "INSERT INTO M3PRDADICIONALES VALUES(@IDKATIOS,@SKP1,'SHPF_ID',@VALOR,'0','0',@TIPO,NULL)";
                    command.Parameters.Clear();
                    command.Parameters.AddWithValue("@IDKATIOS", gsIdkatios);
                    command.Parameters.AddWithValue("@SKP1", variacion["SKP1"].ToString());
                    command.Parameters.AddWithValue("@VALOR", jResp["product"]["id"].ToString());
                    command.Parameters.AddWithValue("@TIPO", variacion["TIPO"].ToString());
                    command.CommandText = qrrPM;
                    loSql.SQL_EjecutaSentencia(command, ref iRet, ref SRet);
                }
                // Each variant's sku is stored as-is, so it must match the SKU values that
                // traerSkp1Skp2 joins on for the SHPF_IDV check to take effect.
                foreach (JToken variation in jResp["product"]["variants"])
                {
                    command.Parameters.Clear();
                    // The parameters are cleared before each of the two inserts, because the same
                    // command object is reused for every statement.
                    var qry = "INSERT INTO M3PGenAdicionales VALUES(@IDKATIOS,@SKU,'1','SHPF_INV',@VALOR)";
                    command.Parameters.AddWithValue("@IDKATIOS", gsIdkatios);
                    command.Parameters.AddWithValue("@SKU", variation["sku"].ToString());
                    command.Parameters.AddWithValue("@VALOR", variation["inventory_item_id"].ToString());
                    command.CommandText = qry;
                    loSql.SQL_EjecutaSentencia(command, ref iRet, ref SRet);
                    command.Parameters.Clear();
                    var qrr = "INSERT INTO M3PGenAdicionales VALUES(@IDKATIOS,@SKU,'1','SHPF_IDV',@VALOR)";
                    command.Parameters.AddWithValue("@IDKATIOS", gsIdkatios);
                    command.Parameters.AddWithValue("@SKU", variation["sku"].ToString());
                    command.Parameters.AddWithValue("@VALOR", variation["id"].ToString());
                    command.CommandText = qrr;
                    loSql.SQL_EjecutaSentencia(command, ref iRet, ref SRet);
                }
            }
            catch (Exception e)
            {
                int iLineNumber = new System.Diagnostics.StackTrace(e, true).GetFrame(0).GetFileLineNumber();
                string sMessage = "Linea: " + iLineNumber + " - sError: " + SRet + " - Mensaje: " + e.Message;
                we7Trace.GetInstance.escribir(0, "insertsCrearPrd", "CATCH: " + sMessage);
                throw new ApplicationException("ERROR AL HACER INSERTS SHOPIFY: " + sMessage);
            }
        }

        /// <summary>
        /// Reads TramaEntrada and RPTEMPLATEIN for this company's WS integration, filtered by
        /// transaction (CREARPRD or ACTOFER) and by sIdConexion. It returns them parsed, in that
        /// order. Only the first matching row is read. If no row matches, SelectSingleNode returns
        /// null and the resulting exception is rethrown as "ERROR AL TRAER CONFIGURACION".
        /// </summary>
        internal List<JObject> traerConfig(string metodo)
        {
            conectBD _conectBD = new conectBD(gsIdkatios);
            string connStrConf = _conectBD.getEmpresaBDat();
            long iRetConfConn = 0;

            XmlDocument loXMLDatos = new XmlDocument();
            GSQL loSQLConfConn = new GSQL(connStrConf);
            List<JObject> jLresponses = new List<JObject>();
            JObject jConfig;
            JObject jConfigOfertas;
            string sJSON = "";
            string sJSONAO = "";
            string sErrorCliente = "";
            string errorTrxIntegraciones = "";

            try
            {

                if (metodo == "CREARPRD")
                {
                    // A null sIdConexion is treated as an empty string, and single quotes in it
                    // are doubled before it is placed in the query.
                    sErrorCliente = @"SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION WHERE I.IdLorrinix = '" + gsIdkatios + "' AND I.CANAL = 'WS' AND TI.TRX = 'CREARPRD' AND I.IDCONEXION='" + (sIdConexion ?? "").Replace("'", "''") + "' for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";

                }
                if (metodo == "ACTOFER")
                {
                    sErrorCliente = @"SELECT TramaEntrada,RPTEMPLATEIN FROM Integraciones I WITH(NOLOCK) INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION WHERE I.IdLorrinix = '" + gsIdkatios + "' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' AND I.IDCONEXION='" + (sIdConexion ?? "").Replace("'", "''") + "' for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";
                }

                loXMLDatos = loSQLConfConn.sql_SeleccionRegistrosXMLV2(sErrorCliente.ToString(), ref iRetConfConn, ref errorTrxIntegraciones);

                // Both values are read as attributes of the first Integraciones element, following
                // the RAW('Integraciones') and ROOT('RESPUESTA') shape of the query.
                sJSON = loXMLDatos.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;
                sJSONAO = loXMLDatos.SelectSingleNode("RESPUESTA/Integraciones").Attributes["RPTEMPLATEIN"].Value;
                loSQLConfConn.closeConnection();

                // Either template failing to parse as JSON throws, so callers never receive a
                // partial list.
                jConfig = JObject.Parse(sJSON);
                jConfigOfertas = JObject.Parse(sJSONAO);
                jLresponses.Add(jConfig);
                jLresponses.Add(jConfigOfertas);
                return jLresponses;
            }
            catch (Exception e)
            {
                throw new ApplicationException("ERROR AL TRAER CONFIGURACION: " + e.Message);
            }
        }
    }
}
