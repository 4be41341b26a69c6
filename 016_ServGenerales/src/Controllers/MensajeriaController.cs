/*
 * Provides mail and notification endpoints under the Mensajeria prefix. Each forwards the request
 * body or its fields to RNMensajeria, RNGeneral or RNGral. The XML result is then turned into an
 * empty 200 or a 400 carrying DESCRIPCION's text. The success test differs: the simulator mail and
 * both notification routes accept any ERROR other than "1", while the other XML-returning actions
 * accept only "0". createMailFromTemplate works with a JObject instead, and any exception in its
 * parsing or call becomes a 400 message.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ServGenerales.Negocio;
using System;
using System.Web.Http;
using System.Web.Script.Serialization;
using System.Web.Script.Services;
using System.Xml;
using WE8Generales;

namespace ServGenerales.Controllers
{
    [RoutePrefix("Mensajeria")]
    public class MensajeriaController : ApiController
    {
        [HttpPost, Route("enviarMailSimulador"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult enviarMailSimulador([FromBody] JObject jParams)
        {
            // This is the only RNMensajeria here built without a client id or document data.
            RNMensajeria oRNGral = new RNMensajeria();
            XmlDocument resultado = oRNGral.enviarMailSimulador(jParams);
            // Any ERROR text other than "1" counts as success, so "0", "2" or an empty text all
            // return 200. The ERROR node must exist, because InnerText is read directly.
            if (resultado.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "1")
            {
                return Ok();
            }
            else
            {
                return BadRequest(resultado.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }

        /// <summary>
        /// This route sends empty strings for location and hub; the three-segment route below takes
        /// both from the path and passes them through.
        /// </summary>
        [HttpPost, Route("enviarNotificacion/{sIdLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult enviarNotificacion([FromUri] string sIdLorrinix, [FromBody] Notificacion oNotificacion)
        {
            WE8Generales.RNGeneral RNGral = new RNGeneral(sIdLorrinix);
            XmlDocument xDocument = new XmlDocument();
            xDocument = RNGral.enviarNotificacion(oNotificacion, "", "");

            if (xDocument.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "1")
            {
                return Ok();
            }
            else
            {
                return BadRequest(xDocument.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }

        }
        [HttpPost, Route("enviarNotificacion/{sIdLorrinix}/{ubicacion}/{hub}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult enviarNotificacion([FromUri] string sIdLorrinix, [FromUri] string ubicacion, [FromUri] string hub, [FromBody] Notificacion oNotificacion)
        {
            WE8Generales.RNGeneral RNGral = new RNGeneral(sIdLorrinix);
            XmlDocument xDocument = RNGral.enviarNotificacion(oNotificacion, ubicacion, hub);

            if (xDocument.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "1")
            {
                return Ok();
            }
            else
            {
                return BadRequest(xDocument.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }

        }

        /// <summary>
        /// jData must hold ndoc, tdoc, xBody (XML text), obligaAdjunto (a boolean), idPrestamo,
        /// correo, descripcion, xslName and claveValidacion. Only pathFinal may be missing, in
        /// which case it becomes an empty string.
        /// </summary>
        [HttpPost, Route("mailFromTemplate/{sIdLorrinix}")]
        public IHttpActionResult createMailFromTemplate(string sIdLorrinix,[FromBody] JObject jData)
        {
            JObject jRespuesta = new JObject();
            // A missing required key makes the indexer return null and ToString throw, and invalid
            // xBody throws from LoadXml. The catch records either case as an ERROR entry instead
            // of letting it escape.
            try
            {
                string ndoc = jData["ndoc"].ToString();
                string tdoc = jData["tdoc"].ToString();
                RNMensajeria oRNMensajeria = new RNMensajeria(sIdLorrinix, tdoc, ndoc);
                XmlDocument xBody = new XmlDocument();
                xBody.LoadXml(jData["xBody"].ToString());
                bool obligaAdjunto = (bool)jData["obligaAdjunto"];
                string pathFinal = jData["pathFinal"] == null ? "" : jData["pathFinal"].ToString();

                jRespuesta = oRNMensajeria.createMailFromXSLTemplate(jData["idPrestamo"].ToString(), jData["correo"].ToString(), obligaAdjunto, jData["descripcion"].ToString(), xBody, jData["xslName"].ToString(), jData["claveValidacion"].ToString(), pathFinal);
            }
            catch (Exception ex)
            {
                jRespuesta["ERROR"] = "Error inesperado. " + ex.Message;
            }

            // The result must contain an ERROR key. "0" returns the whole JObject; any other text
            // becomes the 400 message, such as "Error inesperado. " followed by the exception
            // text.
            if (jRespuesta["ERROR"].ToString() != "0") return BadRequest(jRespuesta["ERROR"].ToString());
            return Ok(jRespuesta);
        }

        

        



        /// <summary>
        /// Hands the raw JSON body to RNGral and, unlike enviarMailSimulador, accepts only ERROR
        /// "0" as success.
        /// </summary>
        [HttpPost, Route("sendMailFromPath/{idLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult sendMailFromPath([FromUri] string idLorrinix, [FromBody] JObject data)
        {
            RNGral oRNGral = new RNGral(idLorrinix);
            XmlDocument resultado = new XmlDocument();
            resultado = oRNGral.sendMailFromPath(data);
            if (resultado.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else
            {
                return BadRequest(resultado.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }

        [HttpPost, Route("addNotificacion/{idLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult addNotificacion([FromUri] string idLorrinix, [FromBody] JObject body)
        {
            ServGenerales.Negocio.RNMensajeria RNMensajeria = new ServGenerales.Negocio.RNMensajeria(idLorrinix, "", "");
            // The body is passed on as JSON text, with empty strings and nulls for the remaining
            // arguments.
            XmlDocument resultado = RNMensajeria.addNotificacion(body.ToString(), "", "", null, null);
            
            // The relative path RESPUESTA/ERROR, evaluated from the document node, selects the
            // same node as /RESPUESTA/ERROR.
            if (resultado.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else
            {
                return BadRequest(resultado.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }

        }

        [HttpPost, Route("addNotificationArmarMensaje/{idLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult addNotificationArmarMensaje([FromUri]  string idLorrinix , [FromBody] JObject jObject)
        {
            ServGenerales.Negocio.RNMensajeria RNMensajeria = new ServGenerales.Negocio.RNMensajeria(idLorrinix, "", "");
            XmlDocument resultado;

            // title and body are required and throw if absent; ubicacion, hub and url become empty
            // strings when missing.
            string sTitle = jObject["title"].ToString();
            string sBody = jObject["body"].ToString();
            string sUbicacion = jObject["ubicacion"] != null ? jObject["ubicacion"].ToString() : "";
            string sHub = jObject["hub"] != null ? jObject["hub"].ToString() : "";
            string sURLDestino = jObject["url"] != null ? jObject["url"].ToString() : "";
            
            resultado = RNMensajeria.addNotificationArmarMensaje(sTitle, sBody, sUbicacion, sHub,sURLDestino);

            if (resultado.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else
            {
                return BadRequest(resultado.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }

        }

    }
}
