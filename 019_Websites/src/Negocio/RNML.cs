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
            we7Trace.GetInstance.escribir(1, "CrearProducto ML", "Entro");
            List<string> lFallidos = new List<string>();
            try
            {
                List<JObject> list = traerConfig(sIdConexion, "CREARPRD");
                foreach (string[] aPrd in leerProductos(jParams))
                {
                    try
                    {
                        JObject jBody = traerJBody(list[1]["CP"].ToString(), aPrd[0], aPrd[1], aPrd[2]);
                        if (jBody == null)
                            throw new ApplicationException("sin plantilla");
                        JToken jItem = enviarJson(list[0], Method.POST, "items", jBody);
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
                    }
                    catch (Exception e)
                    {
                        we7Trace.GetInstance.escribir(1, "CrearProducto ML " + aPrd[0], e.Message);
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
        /// Sends price (list 1) and available quantity (location 1) of each SKU in PRDS to its
        /// variation, or to the item when the SKU is an item without variations.
        /// </summary>
        public JObject actualizarOferta(string sIdConexion, JObject jParams, GSQL loSQL)
        {
            we7Trace.GetInstance.escribir(1, "actualizarOferta ML", "Entro");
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
                        we7Trace.GetInstance.escribir(2, "actualizarOferta ML", "PRD " + sSku + " NO ESTA EN ML");
                        continue;
                    }
                    string sIdItem = oPrd.Attributes["IDP"]?.Value ?? oPrd.Attributes["IDV"].Value;
                    string sIdVar = oPrd.Attributes["IDV"].Value;
                    JObject jOferta = new JObject(
                        new JProperty("price", Double.Parse(oPrd.Attributes["PRECIO"]?.Value ?? "0", System.Globalization.CultureInfo.InvariantCulture)),
                        new JProperty("available_quantity", (int)Double.Parse(oPrd.Attributes["CANTIDAD"]?.Value ?? "0", System.Globalization.CultureInfo.InvariantCulture)));
                    try
                    {
                        enviarJson(jConfig, Method.PUT, sIdItem == sIdVar ? "items/" + sIdItem : "items/" + sIdItem + "/variations/" + sIdVar, jOferta);
                    }
                    catch (Exception e)
                    {
                        we7Trace.GetInstance.escribir(1, "actualizarOferta ML " + sSku, e.Message);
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
    }
}
