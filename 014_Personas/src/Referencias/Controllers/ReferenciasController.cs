/*
 * Exposes POST Referencia/{idkatios}, passing the JSON body to an RNReferencias built for that id.
 * Its JObject reply becomes HTTP 400 with the Error text when an Error key is present, or HTTP 200
 * with the whole object otherwise.
 */
using System.Net.Http;
using System.Web;
using System.Web.Http;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Web.Script.Serialization;
using System.Web.Script.Services;
using WE7EncCLV;
using Personas.Negocio;
using System.Xml.Serialization;

namespace Referencias.Controllers
{
    [RoutePrefix("Referencia")] // Se define el comienzo de las RUTAs para este controlador en particular
    public class ReferenciasController : ApiController
    {
        // Grabar Referencias
        [HttpPost]
        [Route("{idkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult auReferencias(string idkatios, [FromBodyAttribute]JObject jParams)
        {
            JObject joJson = new JObject();

            RNReferencias RNReferencias = new RNReferencias(idkatios);
            joJson = RNReferencias.auReferencias(jParams, null, null);

            // A present Error key counts even when its value is JSON null, because the indexer
            // then returns a JValue rather than C# null.
            if (joJson["Error"] != null)
                return BadRequest(joJson["Error"].ToString());
            else
                return Ok(joJson);

        }
    }
}
