/*
 * Serves the work-shift endpoints. Each action creates an RNJornadas for the account in the route
 * and turns its result into an HTTP response. The jornada, jornadas and postJornadas actions
 * receive a JObject and answer 400 when it holds an Error key. A null JObject skips that check and
 * is returned with 200. getLastIdJornadas instead receives XML, reads its error nodes, and on
 * success converts the XML to JSON through ConvertJson.
 */
using System.Web;
using System.Net.Http;
using System.Net.Mime;
using System.Xml;

using System.Web.Http;
using System.Web.Http.Results;
using System.Web.Http.Cors;
using System.Web.Http.Description;

using System.Web.Script.Serialization;


using Personas.Negocio;
using WE8Persistencia;
using WE8Generales;
using Trace;
using Newtonsoft.Json;

using Newtonsoft.Json.Linq;
using System.Web.Script.Services;

namespace Personas.Controllers
{
    /// <summary>
    /// Reads and saves work shifts for the account given by idLorrinix.
    /// </summary>
    [RoutePrefix("Jornadas")]
    public class JornadasController : ApiController
    {

        [HttpGet]
        [Route("jornada/{idLorrinix}/{id}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult jornada(string idLorrinix, string id)
        {

            RNJornadas rnJorn = new RNJornadas(idLorrinix);
            XmlDocument xRes = new XmlDocument();
            ConvertJson conj = new ConvertJson();
            // The id route segment is passed on as a raw string, without being parsed.
            JObject json = rnJorn.jornada(id);


            // An Error entry in the result is answered with BadRequest; otherwise the result is
            // returned with 200.
            if (json != null && json["Error"] != null)
                return BadRequest(json["Error"].ToString());

            return Ok(json);
            

        }


        [HttpGet]
        [Route("jornadas/{idLorrinix}/{FI}/{FF}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult jornadas(string idLorrinix, string FI, string FF)
        {

            RNJornadas rnJorn = new RNJornadas(idLorrinix);
            XmlDocument xRes = new XmlDocument();
            ConvertJson conj = new ConvertJson();
            // FI and FF are taken as raw route strings and passed on unparsed, in that order.
            JObject json = rnJorn.jornadas(FI, FF);

            if (json != null && json["Error"] != null)
                return BadRequest(json["Error"].ToString());

            return Ok(json);

            
        }

        [HttpGet]
        [Route("getLastIdJornadas/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getLastIdJornadas(string idLorrinix)
        {
            RNJornadas rnJorn = new RNJornadas(idLorrinix);
            XmlDocument xRes;
            ConvertJson conj = new ConvertJson();
            xRes = rnJorn.getLastIdJornada();

            // An ERROR node under RESPUESTA marks failure. DESCRIPCION supplies the message when
            // present; otherwise a fixed text is used. For example,
            // <RESPUESTA><ERROR/><DESCRIPCION>x</DESCRIPCION></RESPUESTA> gives 400 with "x".
            if (xRes.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                if (xRes.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error sin especficar.");
                }
            }
            // On success, the XML becomes JSON text and is parsed back into a JObject, so the
            // response is a JSON object rather than XML.
            return Ok(JObject.Parse(conj.convertXMLToJson(xRes)));
        }



        [HttpPost]
        [Route("postJornadas/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult postJornadas([FromUri] string idLorrinix, [FromBody] JObject data)
        {

            // The whole request body is handed to udpjornadas without any checks here.
            RNJornadas rnJorn = new RNJornadas(idLorrinix);
            XmlDocument xRes = new XmlDocument();
            ConvertJson conj = new ConvertJson();
            // An Error entry in what udpjornadas returns is answered with BadRequest; otherwise it
            // is sent back with 200.
            JObject json = rnJorn.udpjornadas(data);

            if (json != null && json["Error"] != null)
                return BadRequest(json["Error"].ToString());

            return Ok(json);
        }
    }
}
