using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Xml;
using Newtonsoft.Json.Linq;
using RestSharp;
using Trace;
using WE8Persistencia;

namespace Websites.Negocio
{
    /// <summary>
    /// What the store connectors (RNWoo, RNML, RNVTex) share: the connection settings of the
    /// company, the product bodies built by the stored procedures named there, the store ids kept
    /// as product attributes and the price and stock of a SKU. The attributes are named after the
    /// connection: IDCONEXION_ID on the SKP1 (M3PRDADICIONALES) holds the store's product id and
    /// IDCONEXION_IDV on the SKU (M3PGenAdicionales) the store's variant id, the one RNWebsites
    /// checks to know what is already in the store.
    /// </summary>
    public abstract class RNTienda
    {
        protected readonly string gsIdkatios;
        protected conectBD goConectBD;

        protected RNTienda(string IdLorrinix)
        {
            gsIdkatios = IdLorrinix;
            goConectBD = new conectBD(gsIdkatios);
        }

        /// <summary>
        /// Sends one call to the store with its own address and credentials from jConfig.
        /// </summary>
        protected abstract IRestResponse enviar(JObject jConfig, Method metodo, string sRecurso, JToken jBody);

        /// <summary>
        /// A request for sRecurso; what follows '?' in it goes as query parameters.
        /// </summary>
        protected static RestRequest crearRequest(Method metodo, string sRecurso, JToken jBody)
        {
            string[] aPartes = sRecurso.Split('?');
            RestRequest request = new RestRequest(aPartes[0], metodo);
            if (aPartes.Length > 1)
                foreach (string sPar in aPartes[1].Split('&'))
                    request.AddQueryParameter(sPar.Split('=')[0], sPar.Substring(sPar.IndexOf('=') + 1));
            if (jBody != null)
                request.AddParameter("application/json", jBody.ToString(), ParameterType.RequestBody);
            return request;
        }

        /// <summary>
        /// Sends a call and reads its answer as JSON; a failed call throws with the store's answer.
        /// </summary>
        protected JToken enviarJson(JObject jConfig, Method metodo, string sRecurso, JToken jBody = null)
        {
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;
            IRestResponse response = enviar(jConfig, metodo, sRecurso, jBody);
            we7Trace.GetInstance.escribir(3, GetType().Name + " " + metodo + " " + sRecurso, response.StatusCode + " " + response.Content);
            if (!response.IsSuccessful)
                throw new ApplicationException(metodo + " " + sRecurso + ": " + (int)response.StatusCode + " " + (response.ErrorMessage ?? response.Content));
            return String.IsNullOrEmpty(response.Content) ? new JObject() : JToken.Parse(response.Content);
        }

        /// <summary>
        /// [TramaEntrada, RPTEMPLATEIN] of the connection's row for the transaction, as JSON, read
        /// as RNShopify reads its own.
        /// </summary>
        protected List<JObject> traerConfig(string sIdConexion, string sTrx)
        {
            return new RNShopify(gsIdkatios, sIdConexion).traerConfig(sTrx);
        }

        /// <summary>
        /// A text parameter with its type and size set, as the prepared commands of GSQL need.
        /// </summary>
        private static void agregar(SqlCommand cmd, string sNombre, string sValor)
        {
            cmd.Parameters.Add(sNombre, SqlDbType.VarChar, 4000).Value = sValor;
        }

        /// <summary>
        /// The rows of a FOR XML query; a query of no rows gives no document at all, read here as
        /// an empty one.
        /// </summary>
        private static XmlDocument consultar(GSQL loSql, SqlCommand cmd, ref long lFilas, ref string sError)
        {
            try
            {
                return loSql.sql_SeleccionRegistrosXMLExplicitV2(cmd, ref lFilas, ref sError);
            }
            catch (XmlException)
            {
                return new XmlDocument();
            }
        }

        /// <summary>
        /// The store body of one product: stored procedure sp gets @IDKATIOS, @SKP1, @SKP2, @TIPO and
        /// @SKU (a UPC row's SKU) and answers JSON in @RESULT. Null when it answers nothing that reads as JSON.
        /// </summary>
        protected JObject traerJBody(string sp, string sSkp1, string sSkp2, string sTipo, string sSku)
        {
            GSQL loSql = new GSQL(goConectBD.getEmpresaBDat());
            long lFilas = 0;
            string sError = "";
            try
            {
                SqlCommand cmd = loSql.crearComando(ref lFilas, ref sError);
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = sp;
                cmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar).Value = gsIdkatios;
                cmd.Parameters.Add("@SKP1", SqlDbType.VarChar).Value = sSkp1;
                cmd.Parameters.Add("@SKP2", SqlDbType.VarChar).Value = sSkp2 ?? "";
                cmd.Parameters.Add("@TIPO", SqlDbType.VarChar).Value = sTipo ?? "";
                cmd.Parameters.Add("@SKU", SqlDbType.VarChar).Value = sSku;
                SqlParameter loResult = cmd.Parameters.Add("@RESULT", SqlDbType.NVarChar, 999999);
                loResult.Direction = ParameterDirection.Output;
                loSql.sql_EjecutaSPQuery(cmd, ref lFilas, ref sError);
                return JObject.Parse(loResult.Value.ToString());
            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(1, "traerJBody", sp + " " + sSkp1 + ": " + e.Message + " " + sError);
                return null;
            }
            finally
            {
                loSql.closeConnection();
            }
        }

        /// <summary>
        /// SKP1, TIPO, the store ids (IDP of the SKP1, IDV of the SKU), PRECIO of list 1 and CANTIDAD at
        /// location 1 of one SKU; null when the SKU is not in the product master.
        /// </summary>
        protected XmlNode traerOferta(string sIdConexion, string sSku)
        {
            GSQL loSql = new GSQL(goConectBD.getEmpresaBDat());
            long lFilas = 0;
            string sError = "";
            SqlCommand cmd = loSql.crearComando(ref lFilas, ref sError);
            cmd.CommandText = @"SELECT GEN.SKU, GEN.SKP1, GEN.TIPO, PAPA.VALOR AS IDP, HIJO.VALOR AS IDV, PRECIOS.PRECIO, SIU.VALOR AS CANTIDAD
                FROM M3PRDGENERAL GEN WITH(NOLOCK)
                LEFT JOIN M3PRDADICIONALES PAPA WITH(NOLOCK) ON PAPA.IDKATIOS = GEN.IDKATIOS AND PAPA.SKP1 = GEN.SKP1 AND PAPA.ATRIBUTO = @ATRP
                LEFT JOIN M3PGenAdicionales HIJO WITH(NOLOCK) ON HIJO.IDKATIOS = GEN.IDKATIOS AND HIJO.SKU = GEN.SKU AND HIJO.ATRIBUTO = @ATRV
                LEFT JOIN M3PRDLISTA PRECIOS WITH(NOLOCK) ON PRECIOS.IDKATIOS = GEN.IDKATIOS AND PRECIOS.SKU = GEN.SKU AND PRECIOS.IDLISTA = '1'
                LEFT JOIN M3SaldosItemUb SIU WITH(NOLOCK) ON SIU.IDKATIOS = GEN.IDKATIOS AND SIU.ITEM = GEN.SKU AND SIU.UBICACION = '1' AND SIU.CONCEPTO = 'CANTIDAD'
                WHERE GEN.IDKATIOS = @IDKATIOS AND GEN.SKU = @SKU
                FOR XML RAW('PRD'), ROOT('RESPUESTA'), TYPE";
            agregar(cmd, "@ATRP", sIdConexion + "_ID");
            agregar(cmd, "@ATRV", sIdConexion + "_IDV");
            agregar(cmd, "@IDKATIOS", gsIdkatios);
            agregar(cmd, "@SKU", sSku);
            XmlNode oPrd = consultar(loSql, cmd, ref lFilas, ref sError).SelectSingleNode("RESPUESTA/PRD");
            loSql.closeConnection();
            return oPrd;
        }

        /// <summary>
        /// Keeps a store id: on the SKU (M3PGenAdicionales) when bPorSku, else on the SKP1
        /// (M3PRDADICIONALES). An empty sValor deletes it.
        /// </summary>
        protected void guardarId(bool bPorSku, string sClave, string sAtributo, string sValor, string sTipo = "")
        {
            GSQL loSql = new GSQL(goConectBD.getEmpresaBDat());
            long lFilas = 0;
            string sError = "";
            SqlCommand cmd = loSql.crearComando(ref lFilas, ref sError);
            cmd.CommandText = bPorSku
                ? "DELETE FROM M3PGenAdicionales WHERE IDKATIOS = @IDKATIOS AND SKU = @CLAVE AND ATRIBUTO = @ATRIBUTO"
                : "DELETE FROM M3PRDADICIONALES WHERE IDKATIOS = @IDKATIOS AND SKP1 = @CLAVE AND ATRIBUTO = @ATRIBUTO";
            agregar(cmd, "@IDKATIOS", gsIdkatios);
            agregar(cmd, "@CLAVE", sClave);
            agregar(cmd, "@ATRIBUTO", sAtributo);
            agregar(cmd, "@VALOR", sValor ?? "");
            agregar(cmd, "@TIPO", sTipo ?? "");
            // The id may not be there yet: a delete of no rows is no error.
            loSql.SQL_EjecutaSentencia(cmd, ref lFilas, ref sError);
            sError = "";
            if (!String.IsNullOrEmpty(sValor))
            {
                cmd.CommandText = bPorSku
                    ? "INSERT INTO M3PGenAdicionales VALUES(@IDKATIOS,@CLAVE,'1',@ATRIBUTO,@VALOR)"
                    : "INSERT INTO M3PRDADICIONALES VALUES(@IDKATIOS,@CLAVE,@ATRIBUTO,@VALOR,'0','0',@TIPO,NULL)";
                loSql.SQL_EjecutaSentencia(cmd, ref lFilas, ref sError);
            }
            loSql.closeConnection();
            if (sError != "")
                throw new ApplicationException("ERROR AL GUARDAR " + sAtributo + " DE " + sClave + ": " + sError);
        }

        /// <summary>
        /// The SKUs of one SKP1 in the product master.
        /// </summary>
        protected List<string> traerSkus(string sSkp1)
        {
            GSQL loSql = new GSQL(goConectBD.getEmpresaBDat());
            long lFilas = 0;
            string sError = "";
            SqlCommand cmd = loSql.crearComando(ref lFilas, ref sError);
            cmd.CommandText = "SELECT SKU FROM M3PRDGENERAL WITH(NOLOCK) WHERE IDKATIOS = @IDKATIOS AND SKP1 = @SKP1 FOR XML RAW('PRD'), ROOT('RESPUESTA'), TYPE";
            agregar(cmd, "@IDKATIOS", gsIdkatios);
            agregar(cmd, "@SKP1", sSkp1);
            List<string> lSkus = new List<string>();
            foreach (XmlNode oPrd in consultar(loSql, cmd, ref lFilas, ref sError).SelectNodes("RESPUESTA/PRD"))
                lSkus.Add(oPrd.Attributes["SKU"].Value);
            loSql.closeConnection();
            return lSkus;
        }

        /// <summary>
        /// The products a creation works on: the rows of RESPUESTA when the query of RNWebsites
        /// built them (SKP1 and UPC modes), else PRDS. "SKP1;SKP2" gives both parts; a row of SKU
        /// without SKP1 (UPC mode) names one product, its SKU fourth.
        /// </summary>
        protected static IEnumerable<string[]> leerProductos(JObject jParams)
        {
            foreach (JToken prd in jParams["RESPUESTA"] ?? jParams["PRDS"])
            {
                string[] aSkp = (prd["SKP1"] ?? prd["SKU"]).ToString().Split(';');
                yield return new[] { aSkp[0], aSkp.Length > 1 ? aSkp[1] : "", prd["TIPO"]?.ToString() ?? "", prd["SKP1"] == null ? aSkp[0] : "" };
            }
        }

        /// <summary>
        /// The SKUs of PRDS, joined by unirSku, as the items of porCada.
        /// </summary>
        protected static IEnumerable<string[]> leerSkus(JObject jParams)
        {
            foreach (JToken prd in jParams["PRDS"])
                yield return new[] { unirSku(prd["SKU"].ToString()), "", "" };
        }

        /// <summary>
        /// Runs paso on each item (leerProductos, leerSkus) with the connection's rows of the
        /// transaction; an item that fails is traced and listed in the answer of resultado, rows
        /// that can't be read answer resultadoError.
        /// </summary>
        protected JObject porCada(string sIdConexion, string sTrx, IEnumerable<string[]> lItems, Action<List<JObject>, string[]> paso)
        {
            we7Trace.GetInstance.escribir(1, GetType().Name + " " + sTrx, "Entro");
            List<string> lFallidos = new List<string>();
            try
            {
                List<JObject> lConfig = traerConfig(sIdConexion, sTrx);
                foreach (string[] aItem in lItems)
                {
                    try
                    {
                        paso(lConfig, aItem);
                    }
                    catch (Exception e)
                    {
                        we7Trace.GetInstance.escribir(1, GetType().Name + " " + sTrx + " " + aItem[0], e.Message);
                        lFallidos.Add(aItem[0] + (aItem[1] == "" ? "" : ";" + aItem[1]));
                    }
                }
                return resultado(lFallidos);
            }
            catch (Exception e)
            {
                return resultadoError(e);
            }
        }

        /// <summary>
        /// Hands crear the connection, each product and its store body (the CP procedure of the
        /// connection's CREARPRD row); a product without a body fails.
        /// </summary>
        protected JObject crearProductos(string sIdConexion, JObject jParams, Action<JObject, string[], JObject> crear)
        {
            return porCada(sIdConexion, "CREARPRD", leerProductos(jParams), (lConfig, aPrd) =>
                crear(lConfig[0], aPrd, traerJBody(lConfig[1]["CP"].ToString(), aPrd[0], aPrd[1], aPrd[2], aPrd[3]) ?? throw new ApplicationException("sin plantilla")));
        }

        /// <summary>
        /// Hands enviarOferta the connection, the row of traerOferta of each SKU of PRDS that the
        /// store holds and its store ids (product, variant: the same for a product without
        /// variants); a SKU not in the store is skipped.
        /// </summary>
        protected JObject actualizarOfertas(string sIdConexion, JObject jParams, Action<JObject, XmlNode, string, string> enviarOferta)
        {
            return porCada(sIdConexion, "ACTOFER", leerSkus(jParams), (lConfig, aSku) =>
            {
                XmlNode oPrd = traerOferta(sIdConexion, aSku[0]);
                if (oPrd == null || oPrd.Attributes["IDV"] == null)
                    we7Trace.GetInstance.escribir(2, "actualizarOferta " + GetType().Name, "PRD " + aSku[0] + " NO ESTA EN LA TIENDA");
                else
                    enviarOferta(lConfig[0], oPrd, oPrd.Attributes["IDP"]?.Value ?? oPrd.Attributes["IDV"].Value, oPrd.Attributes["IDV"].Value);
            });
        }

        /// <summary>
        /// A number of the row of traerOferta (PRECIO, CANTIDAD); 0 when it has none.
        /// </summary>
        protected static double numero(XmlNode oPrd, string sAtributo)
        {
            return Double.Parse(oPrd.Attributes[sAtributo]?.Value ?? "0", System.Globalization.CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// "A;B;C" gives the SKU "ABC"; a SKU without ';' is kept.
        /// </summary>
        protected static string unirSku(string sSku)
        {
            return sSku.Replace(";", "");
        }

        /// <summary>
        /// error 0 and RESPUESTA OK when nothing failed, else error 1, RESPUESTA ERROR and the
        /// failed products, so RNWebsites keeps the date and the next run tries them again.
        /// </summary>
        protected static JObject resultado(List<string> lFallidos)
        {
            if (lFallidos.Count == 0)
                return new JObject(new JProperty("error", 0), new JProperty("RESPUESTA", "OK"), new JProperty("descripcion", "ok"));
            return new JObject(new JProperty("error", 1), new JProperty("RESPUESTA", "ERROR"),
                new JProperty("descripcion", "No se pudieron procesar los siguientes prds: " + String.Join(",", lFallidos)));
        }

        protected static JObject resultadoError(Exception e)
        {
            return new JObject(new JProperty("error", 999), new JProperty("RESPUESTA", "ERROR"), new JProperty("descripcion", e.Message));
        }
    }
}
