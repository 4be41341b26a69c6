/*
 * Passes the GenerarTRX JSON body to an RNInOutPersonal created from the route's idkatios. It maps
 * the XmlDocument that comes back onto an HTTP result according to its /RESPUESTA/ERROR text.
 */
using Newtonsoft.Json.Linq;
using ServGenerales.Negocio;
using System.ComponentModel.DataAnnotations;
using System.Web;
using System.Web.Http;
using System.Web.Http.Description;
using System.Web.Http.Results;
using System.Web.Script.Services;
using System.Xml;

namespace ServGenerales.Controllers
{
    [RoutePrefix("InOutPersonal")]
    public class InOutPersonalController : ApiController
    {
        // POST: api/InOutPersonal
        [HttpPost, Route("GenerarTRX/{idkatios}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult GenerarTRX([FromUri] string idkatios, [FromBody] JObject jParams)
        {
            RNInOutPersonal oRNInOutPersonal = new RNInOutPersonal(idkatios);
            XmlDocument resultado = oRNInOutPersonal.GenerarTRX(jParams);

            // Only an ERROR text of exactly "0" counts as success, and it returns the whole XML
            // document. The ERROR node must exist, because its InnerText is read directly. Any
            // other value gives 400 with DESCRIPCION's text, or a fixed message when DESCRIPCION
            // is absent.
            if (resultado.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok(resultado);
            }
            else
            {
                if (resultado.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(resultado.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error al crear transacción");
                }
            }
        }


    }
}
