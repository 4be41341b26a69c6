/*
 * Stores the payment-method list, read as XML through RNM3Maestro.get_formas_pago, as one CouchDB
 * document per idkatios value in the maestro database. PutFormasPago reads the document first. A
 * 404 leads to a create through AgregarNuevaFormaPago, and a found document is overwritten using
 * its _id and _rev. Any other read failure is returned as it is. Every method reports through a
 * JObject holding NoError and Descripcion, and every HTTP call blocks on .Result.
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
    public class CouchFormasPago
    {
        /// <summary>
        /// Supplies the HTTP client (Client) built from the couchDB application setting; all
        /// requests go through it.
        /// </summary>
        private RNM3Couch goRNM3Couch;
        private string gsIdkatios;
        private string gsIDCouch;
        private string sNameCouchDB;

        public CouchFormasPago(string isIdkatios)
        {
            this.sNameCouchDB = "maestro";
            this.gsIdkatios = isIdkatios;
            this.goRNM3Couch = new RNM3Couch(System.Configuration.ConfigurationManager.AppSettings["couchDB"]);
            // The ID is the idkatios value plus ?FormasPago. Requests send the ? as %3F, so for
            // idkatios 42 the path is /maestro/42%3FFormasPago and the suffix stays inside the
            // document ID.
            this.gsIDCouch = this.gsIdkatios + "?FormasPago";
        }
        #region FormasPago

        public JObject PutFormasPago()
        {
            JObject respuesta = GetFormasPago();

            // A NoError key appears only in the status objects that GetFormasPago builds. Its
            // absence means the response is the stored document.
            if (respuesta["NoError"] != null)
            {
                if (respuesta["NoError"].ToString() == "0")
                {
                    return AgregarNuevaFormaPago();
                }
                else
                {
                    return respuesta;
                }

            }
            else
            {
                // The fetched _rev is required by CouchDB to accept an overwrite of an existing
                // document, so it is passed along with the _id.
                return ActualizarFormasPago(respuesta["_id"].ToString(), respuesta["_rev"].ToString());
            }


        }

        private JObject GetFormasPago()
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
                    // A 404 becomes code 0, which PutFormasPago reads as "create it". Any other
                    // failed status becomes 1001, with the status name, such as
                    // InternalServerError, as the description.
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
                // Exceptions become code 9999 with the inner exception's message, or their own
                // when they have none, as their description.
                return new JObject(new JProperty("NoError", "9999"), new JProperty("Descripcion", ex.InnerException != null ? ex.InnerException.Message : ex.Message));
            }

        }

        /// <summary>
        /// Builds the list with GetListFormasPago and PUTs it to the document path. It returns 0 on
        /// an HTTP success, 1001 with the status name on an HTTP failure, and 9999 on an exception.
        /// </summary>
        private JObject AgregarNuevaFormasPago()
        {
            try
            {
                JObject lcoListPersonas = GetListFormasPago();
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
                return new JObject(new JProperty("NoError", "9999"), new JProperty("Descripcion", ex.InnerException != null ? ex.InnerException.Message : ex.Message));
            }
        }

        public JObject GetListFormasPago()
        {
            RNM3Maestro loRNPersona = new RNM3Maestro(gsIdkatios);
            XmlDocument lcoRespuesta;
            ConvertJson loConvert = new WE8Generales.ConvertJson();
            lcoRespuesta = loRNPersona.get_formas_pago();
            // Conversion to JSON happens only when the reply has no /RESPUESTA/ERROR node and at
            // least one /RESPUESTA/FormasPago node. Otherwise the method returns null.
            if (lcoRespuesta.SelectSingleNode("/RESPUESTA/ERROR") == null && lcoRespuesta.SelectNodes("/RESPUESTA/FormasPago").Count > 0)
            {
                string responseXML = loConvert.convertXMLToJson(lcoRespuesta);
                return JObject.Parse(responseXML);
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// PutFormasPago calls this after the read reported 404, so the body has no _rev and
        /// CouchDB creates the document. If the document exists by the time the PUT arrives,
        /// CouchDB answers Conflict, which comes back as code 1001.
        /// </summary>
        private JObject AgregarNuevaFormaPago()
        {
            try
            {
                JObject lcoListPersonas = GetListFormasPago();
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
                return new JObject(new JProperty("NoError", "9999"), new JProperty("Descripcion", ex.InnerException != null ? ex.InnerException.Message : ex.Message));
            }
        }

        public JObject ActualizarFormasPago(string id, string rev)
        {
            try
            {
                JObject lcoListFormasPago = GetListFormasPago();
                // A null list gets no _id or _rev, yet the PUT below is sent all the same.
                if (lcoListFormasPago != null)
                {
                    lcoListFormasPago["_id"] = id;
                    lcoListFormasPago["_rev"] = rev;
                }

                // This is the same document path that GetFormasPago read, so the _rev just set
                // must still be current for CouchDB to accept the write.
                var response = goRNM3Couch.Client.PutAsJsonAsync("/" + sNameCouchDB + "/" + gsIDCouch.Replace("?", "%3F"), lcoListFormasPago).Result;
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
                return new JObject(new JProperty("NoError", "9999"), new JProperty("Descripcion", ex.InnerException != null ? ex.InnerException.Message : ex.Message));
            }
        } 



        #endregion



    }
}
