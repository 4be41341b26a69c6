using System;
using System.Collections.Generic;
using System.Xml;
using Newtonsoft.Json.Linq;
using RestSharp;
using Trace;
using WE8Persistencia;

namespace Websites.Negocio
{
    /// <summary>
    /// VTEX store of one company: catalog, pricing and logistics APIs at URL of the connection's
    /// TramaEntrada, authenticated with its AppKey and AppToken.
    /// </summary>
    public class RNVTex : RNTienda
    {
        public RNVTex(string IdLorrinix) : base(IdLorrinix)
        {
        }

        protected override IRestResponse enviar(JObject jConfig, Method metodo, string sRecurso, JToken jBody)
        {
            RestClient client = new RestClient(jConfig["URL"].ToString());
            RestRequest request = crearRequest(metodo, sRecurso, jBody);
            request.AddHeader("Accept", "application/json");
            request.AddHeader("X-VTEX-API-AppKey", jConfig["AppKey"].ToString());
            request.AddHeader("X-VTEX-API-AppToken", jConfig["AppToken"].ToString());
            return client.Execute(request);
        }

        /// <summary>
        /// Creates each product and its SKUs from the body of the CP procedure: {"product": {...},
        /// "skus": [{"RefId": SKU, ...}]}. The product id is kept on the SKP1 and each SKU's id on
        /// the SKU named by its RefId.
        /// </summary>
        public JObject CrearProducto(string sIdConexion, JObject jParams, GSQL loSQL)
        {
            we7Trace.GetInstance.escribir(1, "CrearProducto VTEX", "Entro");
            List<string> lFallidos = new List<string>();
            try
            {
                List<JObject> list = traerConfig(sIdConexion, "CREARPRD");
                foreach (string[] aPrd in leerProductos(jParams))
                {
                    try
                    {
                        JObject jBody = traerJBody(list[1]["CP"].ToString(), aPrd[0], aPrd[1], aPrd[2]);
                        if (jBody == null || jBody["product"] == null)
                            throw new ApplicationException("sin plantilla");
                        JToken jPrd = enviarJson(list[0], Method.POST, "api/catalog/pvt/product", jBody["product"]);
                        string sIdPrd = jPrd["Id"].ToString();
                        guardarId(false, aPrd[0], sIdConexion + "_ID", sIdPrd, aPrd[2]);
                        foreach (JToken jSku in (JToken)jBody["skus"] ?? new JArray())
                        {
                            jSku["ProductId"] = sIdPrd;
                            JToken jCreado = enviarJson(list[0], Method.POST, "api/catalog/pvt/stockkeepingunit", jSku);
                            guardarId(true, jSku["RefId"].ToString(), sIdConexion + "_IDV", jCreado["Id"].ToString());
                        }
                    }
                    catch (Exception e)
                    {
                        we7Trace.GetInstance.escribir(1, "CrearProducto VTEX " + aPrd[0], e.Message);
                        lFallidos.Add(aPrd[0] + (aPrd[1] == "" ? "" : ";" + aPrd[1]));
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
        /// Sends the price (list 1) and the stock (location 1, into the connection's WAREHOUSE) of
        /// each SKU in PRDS.
        /// </summary>
        public JObject actualizarOferta(string sIdConexion, JObject jParams, GSQL loSQL)
        {
            we7Trace.GetInstance.escribir(1, "actualizarOferta VTEX", "Entro");
            List<string> lFallidos = new List<string>();
            try
            {
                JObject jConfig = traerConfig(sIdConexion, "ACTOFER")[0];
                foreach (JToken prd in jParams["PRDS"])
                {
                    string sSku = unirSku(prd["SKU"].ToString());
                    XmlNode oPrd = traerOferta(sIdConexion, sSku);
                    if (oPrd == null || oPrd.Attributes["IDV"] == null)
                    {
                        we7Trace.GetInstance.escribir(2, "actualizarOferta VTEX", "PRD " + sSku + " NO ESTA EN VTEX");
                        continue;
                    }
                    string sIdSku = oPrd.Attributes["IDV"].Value;
                    double dPrecio = Double.Parse(oPrd.Attributes["PRECIO"]?.Value ?? "0", System.Globalization.CultureInfo.InvariantCulture);
                    int iCantidad = (int)Double.Parse(oPrd.Attributes["CANTIDAD"]?.Value ?? "0", System.Globalization.CultureInfo.InvariantCulture);
                    try
                    {
                        enviarJson(jConfig, Method.PUT, "api/pricing/prices/" + sIdSku,
                            new JObject(new JProperty("basePrice", dPrecio), new JProperty("listPrice", dPrecio)));
                        enviarJson(jConfig, Method.PUT, "api/logistics/pvt/inventory/skus/" + sIdSku + "/warehouses/" + jConfig["WAREHOUSE"],
                            new JObject(new JProperty("quantity", iCantidad), new JProperty("unlimitedQuantity", false)));
                    }
                    catch (Exception e)
                    {
                        we7Trace.GetInstance.escribir(1, "actualizarOferta VTEX " + sSku, e.Message);
                        lFallidos.Add(sSku);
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
        /// Finds each SKU of PRDS in the store by its RefId and keeps the store's SKU and product
        /// ids, so products loaded in the store by hand get offers.
        /// </summary>
        public JObject relacionarProductos(string sIdConexion, JObject jParams, GSQL loSQL)
        {
            List<string> lFallidos = new List<string>();
            try
            {
                JObject jConfig = traerConfig(sIdConexion, "ACTOFER")[0];
                foreach (JToken prd in jParams["PRDS"])
                {
                    string sSku = unirSku(prd["SKU"].ToString());
                    try
                    {
                        XmlNode oPrd = traerOferta(sIdConexion, sSku);
                        if (oPrd == null)
                            throw new ApplicationException("no esta en el maestro");
                        JToken jSku = enviarJson(jConfig, Method.GET, "api/catalog/pvt/stockkeepingunit?refId=" + Uri.EscapeDataString(sSku));
                        guardarId(false, oPrd.Attributes["SKP1"].Value, sIdConexion + "_ID", jSku["ProductId"].ToString(), oPrd.Attributes["TIPO"]?.Value);
                        guardarId(true, sSku, sIdConexion + "_IDV", jSku["Id"].ToString());
                    }
                    catch (Exception e)
                    {
                        we7Trace.GetInstance.escribir(1, "relacionarProductos VTEX " + sSku, e.Message);
                        lFallidos.Add(sSku);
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
        /// Opens each product (SKP1 in PRDS) of the store in the trade policies (stores) listed in
        /// POLITICAS of the request, or else in SALESCHANNELS of the connection.
        /// </summary>
        public JObject Multistore(string sIdConexion, JObject jParams, GSQL loSQL)
        {
            List<string> lFallidos = new List<string>();
            try
            {
                JObject jConfig = traerConfig(sIdConexion, "ACTOFER")[0];
                JToken aPoliticas = jParams["POLITICAS"] ?? jConfig["SALESCHANNELS"];
                foreach (string[] aPrd in leerProductos(jParams))
                {
                    try
                    {
                        XmlNode oPrd = null;
                        foreach (string sSku in traerSkus(aPrd[0]))
                            if ((oPrd = traerOferta(sIdConexion, sSku))?.Attributes["IDP"] != null)
                                break;
                        if (oPrd?.Attributes["IDP"] == null)
                            throw new ApplicationException("no esta en VTEX");
                        foreach (JToken jPolitica in aPoliticas)
                            enviarJson(jConfig, Method.POST, "api/catalog/pvt/product/" + oPrd.Attributes["IDP"].Value + "/salespolicy/" + jPolitica);
                    }
                    catch (Exception e)
                    {
                        we7Trace.GetInstance.escribir(1, "Multistore VTEX " + aPrd[0], e.Message);
                        lFallidos.Add(aPrd[0]);
                    }
                }
                return resultado(lFallidos);
            }
            catch (Exception e)
            {
                return resultadoError(e);
            }
        }
    }
}
