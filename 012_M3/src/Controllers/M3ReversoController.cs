/*
 * Reverses a journal entry through a single POST endpoint in two ordered steps. Both steps run on
 * one ReversoM3 built from the route's id and the user's document type and number. First it asks
 * whether the entry is a child of a process and refuses the reversal if so. Only otherwise does it
 * run the reversal and map the XML reply to 200 or 400.
 */
using System;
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

namespace M3.Controllers
{
    [RoutePrefix("M3Reverso")]
    public class M3ReversoController : ApiController
    {
        /// <summary>
        /// Reversa una transaccion del diario, salvo que sea hija de un proceso.
        /// </summary>
        /// <param name="sIdLorrinix"></param>
        /// <returns></returns>
        [HttpPost, ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [Route("Reversar/{sIdLorrinix}/{sNdocUsuario}/{sTdocUsuario}")]
        public IHttpActionResult Reversar([FromUri]string sIdLorrinix, [FromUri]string sNdocUsuario, [FromUri]String sTdocUsuario, [FromBody]JObject jInfoREV)
        {
            ReversoM3 objReversoM3 = new ReversoM3(sIdLorrinix, sTdocUsuario, sNdocUsuario);
            string sIdDiario = jInfoREV["IdDiario"].ToString();
            XmlDocument XMLR = objReversoM3.ValidarSiHijoEsProceso(sIdDiario);
            // An ERROR of "0" from this validation means the entry belongs to a process, so the
            // request is refused and the parent transaction has to be reversed instead. Any other
            // value lets the reversal go ahead.
            if (XMLR.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return BadRequest("Por favor reverse la transacción papá");
            }
            else {
                XMLR = objReversoM3.ProcesarReverso(sIdDiario);
                if(XMLR.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                {
                    return Ok();
                }
                else {
                    // If the failed reply has no DESCRIPCION node, a fixed message is returned
                    // instead of reading a missing node.
                    if (XMLR.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null) {
                        return BadRequest(XMLR.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                    } else
                    {
                        return BadRequest("Error no controlado");
                    }
                    
                }
            }
        }
    }
}
