/*
 * Exposes one POST endpoint that passes a JSON body to RNAutorizacion, built for each request from
 * the idkatios route segment, and turns its XML reply into an HTTP result: the whole XmlDocument
 * on success, otherwise a 400 with DESCRIPCION or a fixed message.
 */
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Web.Http.Results;
using System.Web.Script.Services;
using Newtonsoft.Json.Linq;
using ServGenerales.Negocio;
using WE8Generales;

namespace ServGenerales.Controllers
{
    [RoutePrefix("Autorizaciones")]
    public class AutorizacionController : ApiController
    {
        [HttpPost]
        [Route("GenerarTRX/{idkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult GenerarTRX([FromUri] string idkatios, [FromBody] JObject jParams)
        {
            RNAutorizacion objRNAutorizacion = new RNAutorizacion(idkatios);
            System.Xml.XmlDocument xDoc = objRNAutorizacion.GenerarTRX(jParams);

            // Success is decided only by the literal ERROR text "0"; any other text, such as "1",
            // takes the BadRequest branch.
            if (xDoc.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok(xDoc);
            }
            else
            {
                if(xDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error al crear transacción");
                }
            }
        }

    }
}
