/*
 * Publishes the promotions master, read through RNM3Maestro, as one CouchDB document in the
 * "maestro" database whose id is the Katios id followed by "?Promociones". PutPromociones first
 * fetches that document. A NoError of "0" means it was not found, so a new one is created. Any
 * other NoError is returned as is. A real document has no NoError field, and its _id and _rev are
 * sent back with the fresh list to update it. Every method reports through a JObject with NoError
 * and Descripcion rather than throwing.
 */
using M3.Models.Promociones;
using Newtonsoft.Json.Linq;
using System;
using System.Net;
using System.Net.Http;
using System.Xml;
using WE8Generales;

namespace M3.Negocio.ConectCouch
{
    public class CouchPromociones
    {
        private RNM3Couch goRNM3Couch;
        private string gsIdkatios;
        private string sNameCouchDB = "maestro";
        /// <summary>
        /// The "?" is sent as %3F in every URL, so it stays part of the document id instead of
        /// starting a query string.
        /// </summary>
        private string gsIDCouch;

        public CouchPromociones(string isIdkatios)
        {
            this.gsIdkatios = isIdkatios;
            // The CouchDB client is built from the "couchDB" application setting.
            this.goRNM3Couch = new RNM3Couch(System.Configuration.ConfigurationManager.AppSettings["couchDB"]);
            this.gsIDCouch = this.gsIdkatios + "?Promociones";
        }

        public JObject PutPromociones()
        {
            JObject joGetPromocion = GetPromocion();
            // Error markers and real documents are told apart only by whether a NoError field is
            // present.
            if (joGetPromocion["NoError"] != null)
            {
                if (joGetPromocion["NoError"].ToString() == "0")
                {
                    return AgregarNuevaPromocion();
                }
                return joGetPromocion;
            }
            else
            {
                // CouchDB accepts an update of an existing document only with its current _rev,
                // which is why both values are taken from the fetched document.
                return ActualizarPromocion(joGetPromocion["_id"].ToString(), joGetPromocion["_rev"].ToString());

            }
        }

        public JObject ActualizarPromocion(string id, string rev)
        {
            try
            {
                M3ListENCPROMO lM3ListENCPROMO = GetoM3ENCPROMO();

                EstructuraPromocionCouch loDatos = new EstructuraPromocionCouch { _id = id, _rev = rev, M3ListENCPROMO = lM3ListENCPROMO };

                // Blocking on Result wraps failures in an AggregateException, which is why the
                // catch prefers the inner exception's message.
                var req = goRNM3Couch.Client.PutAsJsonAsync<EstructuraPromocionCouch>("/" + this.sNameCouchDB + "/"+this.gsIDCouch.Replace("?","%3F"), loDatos);
                if (req.Result.IsSuccessStatusCode)
                {
                    return JObject.Parse("{NoError:'0', Descripcion:''}");
                }
                else
                {
                    // The status code's enum name becomes the description, e.g. "Conflict" for a
                    // 409 revision mismatch.
                    return JObject.Parse("{NoError:'1001', Descripcion:'" + req.Result.StatusCode.ToString() + "'}");
                }
            }
            catch (Exception ex)
            {
                return JObject.Parse("{NoError:'9999', Descripcion:'" + (ex.InnerException ?? ex).Message + "'}");
            }
        }
        
        /// <summary>
        /// Creates the document with no _rev, wrapping the list under an "M3ListENCPROMO" property.
        /// </summary>
        private JObject AgregarNuevaPromocion()
        {
            try
            {
                M3ListENCPROMO lM3ListENCPROMO = GetoM3ENCPROMO();
                JObject loDatos = new JObject(new JProperty("M3ListENCPROMO", JToken.FromObject(lM3ListENCPROMO)));
                var req = goRNM3Couch.Client.PutAsJsonAsync<JObject>("/" + this.sNameCouchDB + "/" + this.gsIDCouch.Replace("?", "%3F"), loDatos);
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
                return JObject.Parse("{NoError:'9999', Descripcion:'" + (ex.InnerException ?? ex).Message + "'}");
            }
        }

        /// <summary>
        /// A 404 becomes NoError "0", which PutPromociones reads as "create new"; other failures
        /// use 1001 or 9999.
        /// </summary>
        private JObject GetPromocion()
        {
            try
            {
                var response = goRNM3Couch.Client.GetAsync("/" + this.sNameCouchDB + "/"+this.gsIDCouch.Replace("?","%3F")).Result;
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
                return JObject.Parse("{NoError:'9999', Descripcion:'" + (ex.InnerException ?? ex).Message + "'}");
            }
        }


        /// <summary>
        /// Returns null when the master query's response contains an ERROR node.
        /// </summary>
        private M3ListENCPROMO GetoM3ENCPROMO()
        {
            M3ListENCPROMO lM3ListENCPROMO = new M3ListENCPROMO();
            RNM3Maestro oRNM3Maestro = new RNM3Maestro(this.gsIdkatios);
            XmlDocument loXmlDoc = oRNM3Maestro.M3_GetPromocionesMaestro();
            if (loXmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                lM3ListENCPROMO = lM3ListENCPROMO.serializarFromXML(loXmlDoc);
                return lM3ListENCPROMO;
            }
            else
            {
                return null;
            }
        }

    }

    /// <summary>
    /// Body sent on updates; the _id and _rev property names match CouchDB's own document fields.
    /// </summary>
    public class EstructuraPromocionCouch
    {

        public M3ListENCPROMO M3ListENCPROMO { get; set; }

        public string _id { get; set; }

        public string _rev { get; set; }
    }


}
