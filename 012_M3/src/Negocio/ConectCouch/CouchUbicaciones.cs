/*
 * Publishes the locations master as one CouchDB document in the "maestro" database whose id is the
 * Katios id followed by "?UBIC". PutUbicaciones fetches that document first. A NoError of "0" (not
 * found) creates a new document. Another NoError is returned unchanged. A real document is updated
 * with its _id and _rev. Both write paths load the list from SQL before contacting CouchDB, and
 * return a 9999 message without any request if that list is null. Failures come back as NoError
 * and Descripcion objects rather than exceptions.
 */
using M3.Models.Maestro;
using Newtonsoft.Json.Linq;
using System;
using System.Net;
using System.Net.Http;
using System.Xml;

namespace M3.Negocio.ConectCouch
{
    public class CouchUbicaciones
    {
        private RNM3Couch goRNM3Couch;
        private string gsIdkatios;
        private string sNameCouchDB = "maestro";
        private string gsIDCouch;

        public CouchUbicaciones(string isIdkatios)
        {
            this.gsIdkatios = isIdkatios;
            this.goRNM3Couch = new RNM3Couch(System.Configuration.ConfigurationManager.AppSettings["couchDB"]);
            // The "?" inside the id is sent as %3F in each request URL.
            this.gsIDCouch = this.gsIdkatios + "?UBIC";
        }

        /// <summary>
        /// A 404 maps to NoError "0", which PutUbicaciones treats as "create new"; other statuses
        /// map to 1001 and exceptions to 9999.
        /// </summary>
        private JObject GetUbicacionFromCouch()
        {
            try
            {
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
                // JProperty keeps the exception message as literal text rather than parsing it as
                // JSON.
                return new JObject(new JProperty("NoError", "9999"), new JProperty("Descripcion", (ex.InnerException ?? ex).Message));
            }
        }

        /// <summary>
        /// Returns null when the query reports an ERROR node or returns no M3UBICACION rows, so
        /// callers check for null before writing.
        /// </summary>
        public ListUbicaciones GetListUbicacionFromSQL()
        {
            ListUbicaciones loM3ListUbicacion = new ListUbicaciones();
            RNM3Maestro oRNM3Maestro = new RNM3Maestro(this.gsIdkatios);
            XmlDocument loXmlDoc = oRNM3Maestro.M3_GETUBICACIONCOMPLETE();
            // Both conditions are needed: a response can carry no error yet hold no locations.
            if (loXmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && loXmlDoc.SelectNodes("/RESPUESTA/M3UBICACION").Count > 0)
            {
                loM3ListUbicacion = loM3ListUbicacion.desSerializarM3Ubicacion(loXmlDoc);
                return loM3ListUbicacion;
            }
            return null;
        }

        public JObject PutUbicaciones()
        {
            JObject joGetUbicacionFromCouch = GetUbicacionFromCouch();
          
            // A fetched document has no NoError field, which is how it is told apart from an error
            // marker.
            if (joGetUbicacionFromCouch["NoError"] != null)
            {
             
                if (joGetUbicacionFromCouch["NoError"].ToString() == "0")
                {
                    return AgregarNuevaUbicaciones();
                }
                return joGetUbicacionFromCouch;
            }
            else
            {
          
                // CouchDB requires the document's current _rev to accept the update.
                return ActualizarUbicaciones(joGetUbicacionFromCouch["_id"].ToString(), joGetUbicacionFromCouch["_rev"].ToString());

            }
        }

        /// <summary>
        /// Creates the document without a _rev, wrapping the list under a "ListUbicaciones"
        /// property.
        /// </summary>
        private JObject AgregarNuevaUbicaciones()
        {
            try
            {   
                ListUbicaciones loM3ListUbicacion = GetListUbicacionFromSQL();
                // Stops before any HTTP request when SQL gave nothing, so an empty document is
                // never created.
                if (loM3ListUbicacion == null)
                {
                    return JObject.Parse("{NoError:'9999', Descripcion:'No se pudo obtener informacion de lista de ubicaciones desde SQL'}");
                }
                JObject loDatos = new JObject(new JProperty("ListUbicaciones", JToken.FromObject(loM3ListUbicacion)));
                var req = this.goRNM3Couch.Client.PutAsJsonAsync<JObject>("/" + this.sNameCouchDB + "/" + this.gsIDCouch.Replace("?", "%3F"), loDatos);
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
        /// Same null check as creation, then sends _id, _rev and the fresh list together as one
        /// body.
        /// </summary>
        public JObject ActualizarUbicaciones(string id, string rev)
        {
            try
            {
                ListUbicaciones loM3ListUbicacion = GetListUbicacionFromSQL();
                if (loM3ListUbicacion == null)
                {
                    return JObject.Parse("{NoError:'9999', Descripcion:'No se pudo obtener informacion de lista de ubicaciones desde SQL'}");
                }
                EstructuraUbicacionCouch loDatos = new EstructuraUbicacionCouch { _id = id, _rev = rev, ListUbicaciones = loM3ListUbicacion };

                // Result blocks until the PUT completes; failures surface as an AggregateException
                // whose inner message is reported.
                var req = this.goRNM3Couch.Client.PutAsJsonAsync<EstructuraUbicacionCouch>("/" + this.sNameCouchDB + "/" + this.gsIDCouch.Replace("?", "%3F"), loDatos);
                
                if (req.Result.IsSuccessStatusCode)
                {
                    return JObject.Parse("{NoError:'0', Descripcion:''}");
                }
                else
                {
                    // A stale _rev typically comes back as 409, reported here as "Conflict".
                    return JObject.Parse("{NoError:'1001', Descripcion:'" + req.Result.StatusCode.ToString() + "'}");
                }
            }
            catch (Exception ex)
            {
                return new JObject(new JProperty("NoError", "9999"), new JProperty("Descripcion", (ex.InnerException ?? ex).Message));
            }
        }
    }

    /// <summary>
    /// Update body whose _id and _rev property names match CouchDB's document fields.
    /// </summary>
    public class EstructuraUbicacionCouch
    {
        public string _id { get; set; }
        public string _rev { get; set; }
        public ListUbicaciones ListUbicaciones { get; set; }
    }
    
}
