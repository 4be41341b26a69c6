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
    /// Marketplace items of one company (connections ML and SPML): the REST API at URL of the
    /// connection's TramaEntrada, with its access_token as bearer.
    /// </summary>
    public class RNML : RNTienda
    {
        public RNML(string IdLorrinix) : base(IdLorrinix)
        {
        }

        protected override IRestResponse enviar(JObject jConfig, Method metodo, string sRecurso, JToken jBody)
        {
            RestClient client = new RestClient(jConfig["URL"].ToString());
            RestRequest request = crearRequest(metodo, sRecurso, jBody);
            request.AddHeader("Authorization", "Bearer " + jConfig["access_token"]);
            return client.Execute(request);
        }

        /// <summary>
        /// Publishes each product as an item with the body of the CP procedure. The item id is kept
        /// on the SKP1 and each variation's id on its SKU (seller_custom_field); an item without
        /// variations keeps the item id on the SKU in its seller_custom_field.
        /// </summary>
        public JObject CrearProducto(string sIdConexion, JObject jParams, GSQL loSQL)
        {
            return crearProductos(sIdConexion, jParams, (jConfig, aPrd, jBody) =>
            {
                JToken jItem = enviarJson(jConfig, Method.POST, "items", jBody);
                string sIdItem = jItem["id"].ToString();
                guardarId(false, aPrd[0], sIdConexion + "_ID", sIdItem, aPrd[2]);
                if (jItem["variations"] is JArray aVar && aVar.Count > 0)
                {
                    foreach (JToken jVar in aVar)
                        guardarId(true, jVar["seller_custom_field"].ToString(), sIdConexion + "_IDV", jVar["id"].ToString());
                }
                else if (jItem["seller_custom_field"] != null && jItem["seller_custom_field"].Type != JTokenType.Null)
                {
                    guardarId(true, jItem["seller_custom_field"].ToString(), sIdConexion + "_IDV", sIdItem);
                }
            });
        }

        /// <summary>
        /// Sends price (list 1) and available quantity (location 1) of each SKU in PRDS to its
        /// variation, or to the item when the SKU is an item without variations.
        /// </summary>
        public JObject actualizarOferta(string sIdConexion, JObject jParams, GSQL loSQL)
        {
            return actualizarOfertas(sIdConexion, jParams, (jConfig, oPrd, sIdItem, sIdVar) =>
                enviarJson(jConfig, Method.PUT, sIdItem == sIdVar ? "items/" + sIdItem : "items/" + sIdItem + "/variations/" + sIdVar,
                    new JObject(new JProperty("price", numero(oPrd, "PRECIO")), new JProperty("available_quantity", (int)numero(oPrd, "CANTIDAD")))));
        }
    }
}
