/*
 * Publishes the people list for an idkatios value as one CouchDB document in the maestro database.
 * The list comes from RNPersona as XML and is converted to JSON. PutPersonas reads the document
 * first. A 404 leads to a create, a found document leads to an overwrite carrying its _id and
 * _rev, and any other failure is returned to the caller. Results are JObjects with NoError and
 * Descripcion, and the HTTP calls block on .Result.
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
    public class CouchPersonas
    {
        /// <summary>
        /// Supplies the HTTP client (Client), built from the couchDB application setting.
        /// </summary>
        private RNM3Couch goRNM3Couch;
        private string gsIdkatios;
        private string gsIDCouch;
        private string sNameCouchDB;

        public CouchPersonas(string isIdkatios)
        {
            this.sNameCouchDB = "maestro";
            this.gsIdkatios = isIdkatios;
            this.goRNM3Couch = new RNM3Couch(System.Configuration.ConfigurationManager.AppSettings["couchDB"]);
            // The ID is the idkatios value plus ?PERSONAS. Requests send the ? as %3F so it is
            // part of the ID, for example /maestro/42%3FPERSONAS for idkatios 42.
            this.gsIDCouch = this.gsIdkatios + "?PERSONAS";
        }
        #region Persona

        public JObject PutPersonas()
        {
            JObject respuesta = GetPersonas();

            // GetPersonas puts NoError only into the status objects it builds. A response without
            // NoError is the existing document.
            if (respuesta["NoError"] != null)
            {
                if (respuesta["NoError"].ToString() == "0")
                {
                    return AgregarNuevaPersona();
                }
                else
                {
                    return respuesta;
                }

            }
            else
            {
                // The stored document's _rev must go with the overwrite, or CouchDB refuses to
                // update it.
                return ActualizarPersona(respuesta["_id"].ToString(), respuesta["_rev"].ToString());
            }


        }

        private JObject GetPersonas()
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
                    // A 404 maps to code 0, which means "create" to PutPersonas. Other failed
                    // statuses map to 1001 with the status name.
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
                return JObject.Parse("{NoError:'9999', Descripcion:'" + (ex.InnerException ?? ex).Message + "'}");
            }

        }

        private JObject AgregarNuevaPersona()
        {
            try
            {
                // PutPersonas calls this after a 404, so the body has no _rev and CouchDB creates
                // the document. A null list is still sent as the body.
                JObject lcoListPersonas = GetListPersonas();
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

        public JObject GetListPersonas()
        {
            Personas.Negocio.RNPersona loRNPersona = new Personas.Negocio.RNPersona(gsIdkatios);
            XmlDocument lcoRespuesta;
            ConvertJson loConvert = new WE8Generales.ConvertJson();
            // The reply is used only when it has no /RESPUESTA/ERROR node and at least one
            // /RESPUESTA/personas node. Otherwise the method returns null.
            lcoRespuesta = loRNPersona.getPersonasCTA(" ",  gsIdkatios, "", false,true);
            if (lcoRespuesta.SelectSingleNode("/RESPUESTA/ERROR") == null && lcoRespuesta.SelectNodes("/RESPUESTA/personas").Count > 0)
            {
                string responseXML = loConvert.convertXMLToJson(lcoRespuesta);
                return JObject.Parse(responseXML);
            }
            else
            {
                return null;
            }
        }

        public JObject ActualizarPersona(string id, string rev)
        {
            try
            {
                JObject lcoListPersonas = GetListPersonas();
                // JObject.Add throws when GetListPersonas returned null, and also when the
                // converted JSON already has an _id or _rev property. Either exception lands in
                // the catch below as code 9999.
                lcoListPersonas.Add("_id", id);
                lcoListPersonas.Add("_rev", rev);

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



        #endregion



    }
}
