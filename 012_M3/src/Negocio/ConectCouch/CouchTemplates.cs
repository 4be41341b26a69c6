/*
 * Publishes the report templates as one CouchDB document in the "maestro" database, with id made
 * of the Katios id and "?Templates". The content is the template XML from RNProcesoM3 converted to
 * JSON. PutTemplates fetches the document first and decides from the result. A NoError of "0" (not
 * found) leads to a new document, another NoError is returned as is, and a real document leads to
 * ActualizaTemplates with its _id and _rev. Errors come back as NoError and Descripcion objects.
 */
using M3.Negocio.Proceso;
using Newtonsoft.Json.Linq;
using System;
using System.Net;
using System.Net.Http;
using System.Xml;

namespace M3.Negocio.ConectCouch
{
    public class CouchTemplates
    {
        private RNM3Couch goRNM3Couch;
        private string gsIdkatios;
        private string sNameCouchDB = "maestro";
        private string gsIDCouch;

        public CouchTemplates(string isIdkatios)
        {
            this.gsIdkatios = isIdkatios;
            this.goRNM3Couch = new RNM3Couch(System.Configuration.ConfigurationManager.AppSettings["couchDB"]);
            this.gsIDCouch = this.gsIdkatios + "?Templates";
        }


        public JObject PutTemplates()
        {
            // Holds either the stored templates document or a NoError marker from GetTemplates.
            JObject joGetPromocion = GetTemplates();
            if (joGetPromocion["NoError"] != null)
            {
                if (joGetPromocion["NoError"].ToString() == "0")
                {
                    return AgregarNuevoTemplate();
                }
                return joGetPromocion;
            }
            else
            {
                return ActualizaTemplates(joGetPromocion["_id"].ToString(), joGetPromocion["_rev"].ToString());

            }
        }

        private JObject GetTemplates()
        {
            try
            {
                // "?" is sent as %3F so it stays part of the document id.
                var response = this.goRNM3Couch.Client.GetAsync("/" + this.sNameCouchDB + "/" + this.gsIDCouch.Replace("?", "%3F")).Result;
                if (response.IsSuccessStatusCode)
                {
                    string lsgson = response.Content.ReadAsStringAsync().Result;
                    return JObject.Parse(lsgson);
                }
                else
                {
                    if (response.StatusCode == HttpStatusCode.NotFound)
                    {
                        return JObject.Parse("{NoError:'0', Descripcion:''}");
                    }
                    else
                    {
                        return JObject.Parse("{NoError:'1001', Descripcion:'" + response.StatusCode.ToString() + "'}");
                    }
                }
            }
            catch (Exception ex)
            {
                // Built from JProperty objects, so the exception message is stored as plain text
                // and never parsed as JSON.
                return new JObject(new JProperty("NoError", "9999"), new JProperty("Descripcion", (ex.InnerException ?? ex).Message));
            }
        }

        /// <summary>
        /// Sends the converted templates JSON as the body of a new document, with no revision.
        /// </summary>
        private JObject AgregarNuevoTemplate()
        {
            try
            {
                JObject lsdocumentoJson = GetListTemplates();

                
                var req = this.goRNM3Couch.Client.PutAsJsonAsync<JObject>("/" + this.sNameCouchDB + "/" + this.gsIDCouch.Replace("?", "%3F"), lsdocumentoJson);
                if (req.Result.IsSuccessStatusCode)
                {
                    return JObject.Parse("{NoError:'0', Descripcion:''}");
                }
                else
                {
                    return JObject.Parse("{NoError:'1001', Descripcion:'" + req.Result.StatusCode.ToString() + "'}");
                }
            }
            catch (Exception ex)
            {
                return new JObject(new JProperty("NoError", "9999"), new JProperty("Descripcion", (ex.InnerException ?? ex).Message));
            }
        }

        /// <summary>
        /// Returns null when the template query reports an ERROR node or has no RPTemplate rows;
        /// otherwise the whole response is converted to JSON and parsed.
        /// </summary>
        public JObject GetListTemplates()
        {

            RNProcesoM3 oRNProcesoM3 = new RNProcesoM3(this.gsIdkatios, "", "");
            XmlDocument loXmlDoc;
            WE8Generales.ConvertJson lsTemplates = new WE8Generales.ConvertJson();
            loXmlDoc = oRNProcesoM3.get_template_reporte("");
            if (loXmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && loXmlDoc.SelectNodes("/RESPUESTA/RPTemplate").Count > 0)
            {
                string sJson = lsTemplates.convertXMLToJson(loXmlDoc);
                return JObject.Parse(sJson);
            }
            return null;
        }

        /// <summary>
        /// Rebuilds the templates JSON from SQL on every call and PUTs it to the same document URL.
        /// </summary>
        public JObject ActualizaTemplates(string id, string rev)
        {
            try
            {
                JObject lsdocumentoJson = GetListTemplates();
       
                var req = this.goRNM3Couch.Client.PutAsJsonAsync<JObject>("/" + this.sNameCouchDB + "/" + this.gsIDCouch.Replace("?", "%3F"), lsdocumentoJson);
                if (req.Result.IsSuccessStatusCode)
                {
                    return JObject.Parse("{NoError:'0', Descripcion:''}");
                }
                else
                {
                    return JObject.Parse("{NoError:'1001', Descripcion:'" + req.Result.StatusCode.ToString() + "'}");
                }
            }
            catch (Exception ex)
            {
                return new JObject(new JProperty("NoError", "9999"), new JProperty("Descripcion", (ex.InnerException ?? ex).Message));
            }
        }


    }


}
