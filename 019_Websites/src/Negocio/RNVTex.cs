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
            return crearProductos(sIdConexion, jParams, (jConfig, aPrd, jBody) =>
            {
                string sIdPrd = enviarJson(jConfig, Method.POST, "api/catalog/pvt/product", jBody["product"] ?? throw new ApplicationException("sin plantilla"))["Id"].ToString();
                guardarId(false, aPrd[0], sIdConexion + "_ID", sIdPrd, aPrd[2]);
                foreach (JToken jSku in (JToken)jBody["skus"] ?? new JArray())
                {
                    jSku["ProductId"] = sIdPrd;
                    JToken jCreado = enviarJson(jConfig, Method.POST, "api/catalog/pvt/stockkeepingunit", jSku);
                    guardarId(true, jSku["RefId"].ToString(), sIdConexion + "_IDV", jCreado["Id"].ToString());
                }
            });
        }

        /// <summary>
        /// Sends the price (list 1) and the stock (location 1, into the connection's WAREHOUSE) of
        /// each SKU in PRDS.
        /// </summary>
        public JObject actualizarOferta(string sIdConexion, JObject jParams, GSQL loSQL)
        {
            return actualizarOfertas(sIdConexion, jParams, (jConfig, oPrd, sIdPrd, sIdSku) =>
            {
                enviarJson(jConfig, Method.PUT, "api/pricing/prices/" + sIdSku,
                    new JObject(new JProperty("basePrice", numero(oPrd, "PRECIO")), new JProperty("listPrice", numero(oPrd, "PRECIO"))));
                enviarJson(jConfig, Method.PUT, "api/logistics/pvt/inventory/skus/" + sIdSku + "/warehouses/" + jConfig["WAREHOUSE"],
                    new JObject(new JProperty("quantity", (int)numero(oPrd, "CANTIDAD")), new JProperty("unlimitedQuantity", false)));
            });
        }

        /// <summary>
        /// Finds each SKU of PRDS in the store by its RefId and keeps the store's SKU and product
        /// ids, so products loaded in the store by hand get offers.
        /// </summary>
        public JObject relacionarProductos(string sIdConexion, JObject jParams, GSQL loSQL)
        {
            return porCada(sIdConexion, "ACTOFER", leerSkus(jParams), (lConfig, aSku) =>
            {
                XmlNode oPrd = traerOferta(sIdConexion, aSku[0]) ?? throw new ApplicationException("no esta en el maestro");
                JToken jSku = enviarJson(lConfig[0], Method.GET, "api/catalog/pvt/stockkeepingunit?refId=" + Uri.EscapeDataString(aSku[0]));
                guardarId(false, oPrd.Attributes["SKP1"].Value, sIdConexion + "_ID", jSku["ProductId"].ToString(), oPrd.Attributes["TIPO"]?.Value);
                guardarId(true, aSku[0], sIdConexion + "_IDV", jSku["Id"].ToString());
            });
        }

        /// <summary>
        /// Opens each product (SKP1 in PRDS) of the store in the trade policies (stores) listed in
        /// POLITICAS of the request, or else in SALESCHANNELS of the connection.
        /// </summary>
        public JObject Multistore(string sIdConexion, JObject jParams, GSQL loSQL)
        {
            return porCada(sIdConexion, "ACTOFER", leerProductos(jParams), (lConfig, aPrd) =>
            {
                XmlNode oPrd = null;
                foreach (string sSku in traerSkus(aPrd[0]))
                    if ((oPrd = traerOferta(sIdConexion, sSku))?.Attributes["IDP"] != null)
                        break;
                if (oPrd?.Attributes["IDP"] == null)
                    throw new ApplicationException("no esta en VTEX");
                foreach (JToken jPolitica in jParams["POLITICAS"] ?? lConfig[0]["SALESCHANNELS"])
                    enviarJson(lConfig[0], Method.POST, "api/catalog/pvt/product/" + oPrd.Attributes["IDP"].Value + "/salespolicy/" + jPolitica);
            });
        }
    }
}
