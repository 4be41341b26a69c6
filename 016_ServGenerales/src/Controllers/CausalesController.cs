/*
 * Serves lookups and saving of causal records under the Causales prefix. The three GET actions
 * take IdLorrinix and their other arguments from request values rather than the route, build
 * RNCausales for that id, and report failure when the reply holds an ERROR marker. Replies are
 * either JSON produced by ConvertJson from XML or a JObject built by RNCausales. The POST action
 * maps the body's Causales array onto Causales models and returns the converted XML reply as a
 * string.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Web.Security;
using ServGenerales.Negocio;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using WE8Generales;
using System.Web.Script.Services;
using PrisaDex;
using System.Xml;
using System.Net.Http.Headers;
using ServGenerales.Models;

namespace ServGenerales.Controllers
{
    [RoutePrefix("Causales")]
    public class CausalesController : ApiController
    {
        [HttpGet]
        [Route("getCausalesCheck")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getCausalesCheck()
        {
            HttpRequest hr = HttpContext.Current.Request;
            // IdLorrinix and Ctivo must both be present in the request values, because ToString is
            // applied to each lookup before any call is made.
            string IdLorrinix = hr.Params["IdLorrinix"].ToString();
            string sCtivo = hr.Params["Ctivo"].ToString();

            RNCausales objRNCausal = new RNCausales(IdLorrinix);
            System.Xml.XmlDocument xDoc;
            ConvertJson cj = new ConvertJson();

            xDoc = objRNCausal.getCausalesCheck(sCtivo);


            // The 400 body is the whole reply converted to JSON, not just a description. Clients
            // therefore read error details from the same JSON shape as a success.
            if (xDoc.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                return BadRequest(cj.convertXMLToJson(xDoc));
            }
            else
            {
                return Ok(cj.convertXMLToJson(xDoc));
            }
        }

        [HttpGet]
        [Route("getCausalesCtivo")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getCausalesCtivo()
        {
            HttpRequest hr = HttpContext.Current.Request;
            string IdLorrinix = hr.Params["IdLorrinix"].ToString();
            string sCtivo = hr.Params["Ctivo"].ToString();
            // The key read here is perCausales, while getCausalesLista reads PerCausales.
            string sPerCausales = hr.Params["perCausales"].ToString();

            RNCausales objRNCausal = new RNCausales(IdLorrinix);

            JObject nuevoJson = objRNCausal.getCausalesCtivo(sCtivo, sPerCausales);
            // Failure is flagged by a top-level "Error" property, and the complete JObject,
            // serialised to text, is returned in the 400.
            if (nuevoJson["Error"] != null)
            {
                return BadRequest(nuevoJson.ToString());
            }
            else
            {
                return Ok(nuevoJson);
            }
        }

        [HttpGet]
        [Route("getCausalesLista")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getCausalesLista()
        {
            HttpRequest hr = HttpContext.Current.Request;
            string IdLorrinix = hr.Params["IdLorrinix"].ToString();
            string sPerCausales = hr.Params["PerCausales"].ToString();

            RNCausales objRNCausal = new RNCausales(IdLorrinix);
            ConvertJson cj = new ConvertJson();

            // The XML is converted to a JSON string and parsed back into a JObject so that ERROR
            // can be checked by path. The check reads RESPUESTA.ERROR, so the converted JSON is
            // expected to have a RESPUESTA root object.
            JObject nuevoJson = JObject.Parse(cj.convertXMLToJson(objRNCausal.getCausalesLista(sPerCausales)));
            if (nuevoJson["RESPUESTA"]["ERROR"] != null)
            {
                return BadRequest(nuevoJson.ToString());
            }
            else
            {
                return Ok(nuevoJson);
            }

        }

        [HttpPost]
        [Route("GuardarCausales/{sIdkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string GuardarCausales([FromUri] string sIdkatios, [FromBody] JObject jParams)
        {
            List<Causales> causales = new List<Causales>();


            HttpRequest hr = HttpContext.Current.Request;
            var jsonRetorno = "";
            System.Xml.XmlDocument xDoc;
            ConvertJson cj = new ConvertJson();


            // jParams must carry a "Causales" array. ToObject maps each element onto a Causales
            // model using Newtonsoft's default property matching.
            causales = jParams["Causales"].ToObject <List<Causales>>();
            RNCausales objRNCausales = new RNCausales(sIdkatios);
            ConvertJson convertjson = new ConvertJson();

            xDoc = objRNCausales.GuardarCausales(causales);


            // Both branches return the same conversion, so the caller receives the JSON text with
            // a success status even when ERROR is present and must inspect the content itself.
            if (xDoc.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                jsonRetorno = cj.convertXMLToJson(xDoc);
                return jsonRetorno;
            }
            else
            {
                jsonRetorno = cj.convertXMLToJson(xDoc);
                return jsonRetorno;
            }

        }
    }
}
