/*
 * Copies the activity dynamics list, read as XML through RNM3Maestro, into one CouchDB document
 * per idkatios value in the maestro database. PutDinamicasByActividad first fetches that document.
 * A 404 leads to creating it, a found document leads to overwriting it with its current _id and
 * _rev, and any other failure is handed back unchanged. Every result is a JObject with NoError and
 * Descripcion, where code 0 means success from a write but means "not found" from the read. Each
 * HTTP call blocks on .Result.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Xml;
using WE8Generales;


namespace M3.Negocio.ConectCouch
{
    public class CouchDinByActividad
    {
        /// <summary>
        /// Supplies the HTTP client (Client) for every request; it is built from the couchDB entry
        /// in the application settings.
        /// </summary>
        private RNM3Couch goRNM3Couch;
        private string gsIdkatios;
        private string gsIDCouch;
        private string sNameCouchDB;

        public CouchDinByActividad(string isIdkatios)
        {
            this.sNameCouchDB = "maestro";
            this.gsIdkatios = isIdkatios;
            this.goRNM3Couch = new RNM3Couch(System.Configuration.ConfigurationManager.AppSettings["couchDB"]);
            // The document ID is the idkatios value plus ?DINBYACT. Every request turns the ? into
            // %3F so that it stays part of the ID and does not start a query string. For idkatios
            // 42 the path is /maestro/42%3FDINBYACT.
            this.gsIDCouch = this.gsIdkatios + "?DINBYACT";

        }

        #region DINAMICAS BY ACTIVIDAD
        public JObject PutDinamicasByActividad()
        {
            JObject respuesta = GetDinByActividad();

            // GetDinByActividad adds NoError only to its own status objects, so a response without
            // that key is the fetched CouchDB document itself.
            if (respuesta["NoError"] != null)
            {
                if (respuesta["NoError"].ToString() == "0")
                {
                    return AgregarNuevaDinByActividad();
                }else
                {
                    return respuesta;
                }

            }else
            {
                // CouchDB rejects an update to an existing document unless it carries the current
                // _rev, so the fetched _id and _rev are passed on to the overwrite.
                return ActualizarDinByActividad(respuesta["_id"].ToString(), respuesta["_rev"].ToString());
            }


        }

        private JObject GetDinByActividad()
        {
            try
            {
                string responseBody;
                JObject lcoListPersonas;
                var response = goRNM3Couch.Client.GetAsync("/" + sNameCouchDB + "/" + gsIDCouch.Replace("?", "%3F")).Result;
                if (response.IsSuccessStatusCode)
                {
                    responseBody = response.Content.ReadAsStringAsync().Result;
                    lcoListPersonas = JObject.Parse(responseBody);
                    return lcoListPersonas;
                }
                else
                {
                    // A 404 maps to code 0 so that the caller creates the document. Any other
                    // non-success status maps to 1001 with the status name as text, for example
                    // Unauthorized.
                    if (response.StatusCode == System.Net.HttpStatusCode.NotFound)
                    {
                        //No se encontro nada y debo agregar un nuevo registro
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
                // Any exception becomes code 9999 with the inner exception's message, or its own
                // when it has none, as its description.
                return JObject.Parse("{NoError:'9999', Descripcion:'" + (ex.InnerException ?? ex).Message + "'}");
            }

        }

        private JObject AgregarNuevaDinByActividad()
        {
            try
            {
                JObject lcoListPersonas = GetListDinByActividad();
                // The PUT is sent even when GetListDinByActividad returned null. The HTTP status
                // alone decides between code 0 and 1001.
                var response = goRNM3Couch.Client.PutAsJsonAsync("/" + sNameCouchDB + "/" + gsIDCouch.Replace("?", "%3F"), lcoListPersonas).Result;
                if (response.IsSuccessStatusCode)
                {
                    return JObject.Parse("{NoError:'0', Descripcion:''}");
                }
                else
                {
                    return JObject.Parse("{NoError:'1001', Descripcion:'" + response.StatusCode.ToString() + "'}");


                }
            }
            catch (Exception ex)
            {
                return JObject.Parse("{NoError:'9999', Descripcion:'" + (ex.InnerException ?? ex).Message + "'}");
            }
        }

         public JObject GetListDinByActividad()
        {
            RNM3Maestro loRNPersona = new RNM3Maestro(gsIdkatios);
            XmlDocument lcoRespuesta;
            ConvertJson loConvert = new WE8Generales.ConvertJson();
             lcoRespuesta = loRNPersona.M3GetAllDinByActividad();
            // The XML is converted only when it has no /RESPUESTA/ERROR node and at least one
            // /RESPUESTA/M3DinByActividad node. An error reply or an empty list returns null.
            if (lcoRespuesta.SelectSingleNode("/RESPUESTA/ERROR") == null && lcoRespuesta.SelectNodes("/RESPUESTA/M3DinByActividad").Count > 0)
            {
                string responseXML = loConvert.convertXMLToJson(lcoRespuesta);
                return JObject.Parse(responseXML);
            }
            else
            {
                return null;
            }
        }

        public JObject ActualizarDinByActividad(string id, string rev)
        {
            try
            {
                JObject lcoListDinByActividad = GetListDinByActividad();
                // When the list is null, _id and _rev are not set, and the PUT below is still
                // sent.
                if (lcoListDinByActividad != null)
                {
                    lcoListDinByActividad["_id"] = id;
                    lcoListDinByActividad["_rev"] = rev;
                }

                var response = goRNM3Couch.Client.PutAsJsonAsync("/" + sNameCouchDB + "/" + gsIDCouch.Replace("?", "%3F"), lcoListDinByActividad).Result;
                if (response.IsSuccessStatusCode)
                {
                    return JObject.Parse("{NoError:'0', Descripcion:''}");
                }
                else
                {
                    return JObject.Parse("{NoError:'1001', Descripcion:'" + response.StatusCode.ToString() + "'}");


                }
            }
            catch (Exception ex)
            {
                return JObject.Parse("{NoError:'9999', Descripcion:'" + (ex.InnerException ?? ex).Message + "'}");
            }
        }


        #endregion



    }
}
