using System;
using System.Collections.Generic;
using System.Xml;
using Newtonsoft.Json.Linq;
using RestSharp;
using RestSharp.Authenticators;
using Trace;
using WE8Persistencia;

namespace Websites.Negocio
{
    /// <summary>
    /// WooCommerce store of one company: its REST API under URL/wp-json/wc/v3/, signed with OAuth 1
    /// from ConsumerKey and ConsumerSecret of the connection's TramaEntrada.
    /// </summary>
    public class RNWoo : RNTienda
    {
        public RNWoo(string IdLorrinix) : base(IdLorrinix)
        {
        }

        protected override IRestResponse enviar(JObject jConfig, Method metodo, string sRecurso, JToken jBody)
        {
            RestClient client = new RestClient(jConfig["URL"] + "/wp-json/wc/v3/");
            client.Timeout = 300000;
            client.Authenticator = OAuth1Authenticator.ForRequestToken(jConfig["ConsumerKey"].ToString(), jConfig["ConsumerSecret"].ToString());
            return client.Execute(crearRequest(metodo, sRecurso, jBody));
        }

        /// <summary>
        /// Creates each product from the body of the CP procedure: {"product": {...}, "variations":
        /// [{"sku": ...}]}. The product id is kept on the SKP1 and each variation's id on its SKU; a
        /// product without variations keeps its own id on its SKU.
        /// </summary>
        public JObject CrearProducto(string sIdConexion, JObject jParams, GSQL loSQL)
        {
            return crearProductos(sIdConexion, jParams, (jConfig, aPrd, jBody) =>
            {
                JToken jPrd = enviarJson(jConfig, Method.POST, "products", jBody["product"] ?? throw new ApplicationException("sin plantilla"));
                string sIdPrd = jPrd["id"].ToString();
                guardarId(false, aPrd[0], sIdConexion + "_ID", sIdPrd, aPrd[2]);
                if (jBody["variations"] is JArray aVar && aVar.Count > 0)
                {
                    JToken jVars = enviarJson(jConfig, Method.POST, "products/" + sIdPrd + "/variations/batch", new JObject(new JProperty("create", aVar)));
                    foreach (JToken jVar in jVars["create"])
                        guardarId(true, jVar["sku"].ToString(), sIdConexion + "_IDV", jVar["id"].ToString());
                }
                else
                {
                    guardarId(true, jPrd["sku"].ToString(), sIdConexion + "_IDV", sIdPrd);
                }
            });
        }

        /// <summary>
        /// Sends price (list 1) and stock (location 1) of each SKU in PRDS to its variation, or to
        /// the product itself when the SKU is a product without variations.
        /// </summary>
        public JObject actualizarOferta(string sIdConexion, JObject jParams, GSQL loSQL)
        {
            return actualizarOfertas(sIdConexion, jParams, (jConfig, oPrd, sIdPrd, sIdVar) =>
                enviarJson(jConfig, Method.PUT, sIdPrd == sIdVar ? "products/" + sIdPrd : "products/" + sIdPrd + "/variations/" + sIdVar,
                    new JObject(new JProperty("regular_price", oPrd.Attributes["PRECIO"]?.Value ?? "0"), new JProperty("manage_stock", true),
                        new JProperty("stock_quantity", (int)numero(oPrd, "CANTIDAD")))));
        }

        /// <summary>
        /// Deletes from the store each SKP1 in PRDS and forgets its ids, so it can be created again.
        /// </summary>
        public JObject limpiarProducto(string sIdConexion, JObject jParams)
        {
            return porCada(sIdConexion, "ACTOFER", leerProductos(jParams), (lConfig, aPrd) =>
            {
                foreach (string sSku in traerSkus(aPrd[0]))
                {
                    XmlNode oPrd = traerOferta(sIdConexion, sSku);
                    if (oPrd != null && oPrd.Attributes["IDP"] != null)
                    {
                        enviarJson(lConfig[0], Method.DELETE, "products/" + oPrd.Attributes["IDP"].Value + "?force=true");
                        guardarId(false, aPrd[0], sIdConexion + "_ID", null);
                        break;
                    }
                }
                foreach (string sSku in traerSkus(aPrd[0]))
                    guardarId(true, sSku, sIdConexion + "_IDV", null);
            });
        }

        /// <summary>
        /// Every product of the store, page by page: id, sku, name, type, price, stock_quantity and,
        /// for variable products, their variations.
        /// </summary>
        public JObject traerProductos(string sIdConexion)
        {
            try
            {
                JObject jConfig = traerConfig(sIdConexion, "ACTOFER")[0];
                JArray aPrds = new JArray();
                foreach (JToken jPrd in traerTodos(jConfig, "products"))
                {
                    JObject jItem = new JObject(
                        new JProperty("id", jPrd["id"]), new JProperty("sku", jPrd["sku"]), new JProperty("name", jPrd["name"]),
                        new JProperty("type", jPrd["type"]), new JProperty("price", jPrd["price"]), new JProperty("stock_quantity", jPrd["stock_quantity"]));
                    if (jPrd["type"]?.ToString() == "variable")
                    {
                        JArray aVars = new JArray();
                        foreach (JToken jVar in traerTodos(jConfig, "products/" + jPrd["id"] + "/variations"))
                            aVars.Add(new JObject(new JProperty("id", jVar["id"]), new JProperty("sku", jVar["sku"]),
                                new JProperty("price", jVar["price"]), new JProperty("stock_quantity", jVar["stock_quantity"])));
                        jItem["variations"] = aVars;
                    }
                    aPrds.Add(jItem);
                }
                return new JObject(new JProperty("error", 0), new JProperty("RESPUESTA", aPrds));
            }
            catch (Exception e)
            {
                return resultadoError(e);
            }
        }

        /// <summary>
        /// Keeps the store ids of the store products whose SKU is in the product master (all of
        /// them, or only the SKUs in PRDS), so products loaded in the store by hand get offers.
        /// </summary>
        public JObject relacionarProductos(string sIdConexion, JObject jParams, GSQL loSQL)
        {
            int iRelacionados = 0;
            try
            {
                HashSet<string> lSkus = null;
                if (jParams?["PRDS"] != null && jParams["PRDS"][0]["SKU"]?.ToString() != "*")
                {
                    lSkus = new HashSet<string>();
                    foreach (JToken prd in jParams["PRDS"])
                        lSkus.Add(unirSku(prd["SKU"].ToString()));
                }
                JObject jProductos = traerProductos(sIdConexion);
                if (jProductos["error"].ToString() != "0")
                    return jProductos;
                foreach (JToken jPrd in jProductos["RESPUESTA"])
                {
                    IEnumerable<JToken> lVars = jPrd["variations"] ?? new JArray(jPrd);
                    foreach (JToken jVar in lVars)
                    {
                        string sSku = jVar["sku"]?.ToString();
                        if (String.IsNullOrEmpty(sSku) || (lSkus != null && !lSkus.Contains(sSku)))
                            continue;
                        XmlNode oPrd = traerOferta(sIdConexion, sSku);
                        if (oPrd == null)
                            continue;
                        guardarId(false, oPrd.Attributes["SKP1"].Value, sIdConexion + "_ID", jPrd["id"].ToString(), oPrd.Attributes["TIPO"]?.Value);
                        guardarId(true, sSku, sIdConexion + "_IDV", jVar["id"].ToString());
                        iRelacionados++;
                    }
                }
                return new JObject(new JProperty("error", 0), new JProperty("RESPUESTA", "OK"), new JProperty("RELACIONADOS", iRelacionados));
            }
            catch (Exception e)
            {
                return resultadoError(e);
            }
        }

        private IEnumerable<JToken> traerTodos(JObject jConfig, string sRecurso)
        {
            for (int iPagina = 1; ; iPagina++)
            {
                JToken aPagina = enviarJson(jConfig, Method.GET, sRecurso + "?per_page=100&page=" + iPagina);
                if (!(aPagina is JArray) || !aPagina.HasValues)
                    yield break;
                foreach (JToken jItem in aPagina)
                    yield return jItem;
            }
        }
    }
}
