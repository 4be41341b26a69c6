/*
 * Exposes Web API endpoints under the M3NotifController prefix that read and save notification
 * settings per hub and location. Each action builds an RNM3NotificacionesXHub from the sIdLorrinix
 * route value, collects its other inputs from the current request's parameters or the JSON body,
 * and passes them to the business method of the same name. The read actions answer 200 with the
 * returned object or list, or 400 with "No hay informacion" when the result is null. The save
 * action instead reads an XML reply and maps its ERROR code to 200 or 400.
 */
using System.Collections.Generic;
using System.Web.Http;
using System.Web.Http.Results;
using System.Xml;
using System.Web;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Web.Hosting;
using System.Security.Cryptography.X509Certificates;

using System.Web.Script.Services;

using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;


using M3.Negocio;
using M3.Negocio.Notificaciones;
using M3.Models.Notificaciones;

namespace M3.Controllers
{
    [RoutePrefix("M3NotifController")]
    public class M3NotifController : ApiController
    {
        /// <summary>
        /// Obtiene las notificaciones configuradas para un hub y una ubicacion.
        /// </summary>
        /// <param name="sIdLorrinix"></param>
        /// <returns></returns>
        [HttpGet, ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [Route("M3GetM3NotificacionesXHubObject/{sIdLorrinix}")]
        public IHttpActionResult M3GetM3NotificacionesXHubObject([FromUri]string sIdLorrinix)
        {
            RNM3NotificacionesXHub objRNM3NotificacionesXHub = new RNM3NotificacionesXHub(sIdLorrinix);
            string idrep = "";
            string idubic = "";
            List<M3NotificacionesXHub> notifs = new List<M3NotificacionesXHub>();
            HttpRequest request;
            request = System.Web.HttpContext.Current.Request;
            // HttpRequest.Params merges the query string, form, cookie and server variables, so
            // IDHUB and UBIC can arrive from any of these sources. Both must be present, because
            // ToString on a missing entry throws before the business call is made.
            idrep = request.Params["IDHUB"].ToString();
            idubic = request.Params["UBIC"].ToString();
            notifs = objRNM3NotificacionesXHub.M3GetM3NotificacionesXHubObject(idrep, idubic);
            // An empty list is not null, so it still returns 200 with []; only a null result
            // becomes a 400.
            if (notifs != null)
            {
                return Ok(notifs);
            }
            else
            {
                return BadRequest("No hay informacion");
            }
           
        }


        /// <summary>
        /// Obtiene la notificacion de un reporte para una ubicacion y un hub.
        /// </summary>
        /// <param name="sIdLorrinix"></param>
        /// <returns></returns>
        [HttpGet, ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [Route("m3_get_notificacion_x_hub_object/{sIdLorrinix}")]
        public IHttpActionResult m3_get_notificacion_x_hub_object([FromUri] string sIdLorrinix)
        {
            RNM3NotificacionesXHub objRNM3NotificacionesXHub = new RNM3NotificacionesXHub(sIdLorrinix);
            int idrep = 0;            
            int idubic = 0;
            int idhub = 0;
            M3NotificacionesXHub notifs = new M3NotificacionesXHub();
            HttpRequest request;
            request = System.Web.HttpContext.Current.Request;
            // All three ids must parse as Int32. For example, "12" gives 12, while "abc" or a
            // missing key throws instead of producing the 400 response below.
            idrep = int.Parse(request.Params["id_rep"].ToString());
            idubic = int.Parse(request.Params["id_ubicacion"].ToString());
            idhub = int.Parse(request.Params["id_hub"].ToString());
            notifs = objRNM3NotificacionesXHub.m3_get_notificacion_x_hub_object(idrep, idubic, idhub);
            if (notifs != null)
            {
                return Ok(notifs);
            }
            else
            {
                return BadRequest("No hay informacion");
            }

        }

        [HttpPost, ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [Route("guardarCambiosConfiguracionImpresion/{sIdLorrinix}")]
        public IHttpActionResult guardarCambiosConfiguracionImpresion([FromUri]string sIdLorrinix, [FromBody]JObject jParams)
        {
            Negocio.Notificaciones.RNM3NotificacionesXHub objRNM3NotificacionesXHub = new Negocio.Notificaciones.RNM3NotificacionesXHub(sIdLorrinix);
            // The body is read as {"hub": ..., "ubicacion": ..., "notificacionesXHub": [...]}. The
            // array is turned back into JSON text and then deserialized into the model list.
            string idhub = jParams["hub"].ToString();
            string idubic = jParams["ubicacion"].ToString();
            List<M3NotificacionesXHub> notifsXHub = JsonConvert.DeserializeObject<List<M3NotificacionesXHub>>(jParams["notificacionesXHub"]
                .ToString());
            // The location id is passed first and the hub id second, the reverse of the order in
            // which the body keys are read above.
            XmlDocument XMLR = objRNM3NotificacionesXHub.guardarCambiosConfiguracionImpresion(idubic, idhub, notifsXHub);

            // Only an ERROR text of exactly "0" counts as success. Any other value, such as "1",
            // returns the DESCRIPCION text as the 400 message, and the reply is expected to
            // contain both nodes.
            if (XMLR.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else {
                return BadRequest(XMLR.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
            }
        }
    }
}
