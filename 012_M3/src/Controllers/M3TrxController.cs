/*
 * Serves journal queries and open/close state changes for locations and hubs through Web API
 * actions under the M3Trx prefix. Every action builds an RNM3Trx from the sIdLorrinix route value.
 * The state-change actions rebuild it with the logged user's TDOC and NDOC, taken from the body,
 * before making their call. The query actions turn an optional Filtros JSON parameter into an
 * XmlDocument, call the business layer, and return its XML reply on success. The query replies
 * follow one rule: success needs no ERROR node and at least one expected child node; otherwise the
 * DESCRIPCION text or a generic message becomes the 400 body.
 */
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

using M3.Models.Maestro;

using WE8Generales;
using Trace;
using System.Xml.Serialization;

namespace M3.Controllers
{
    [RoutePrefix("M3Trx")]
    public class M3TrxController : ApiController
    {
        //Consulta lista de Diario 
        /// <summary>
        /// Consulta lista de Diario.
        /// </summary>
        /// <param name="sIdLorrinix"></param>
        /// <returns></returns>
        [HttpGet, ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [Route("M3_GetDiario/{sIdLorrinix}")]
        public IHttpActionResult M3_GetDiario(string sIdLorrinix)
        {
            RNM3Trx objRNM3Trx = new RNM3Trx(sIdLorrinix, "", "");
            XmlDocument XMLR;
            XmlDocument XMLFiltros;
            ConvertJson json = new ConvertJson();
            HttpRequest request;
            request = System.Web.HttpContext.Current.Request;
            // Filtros is optional JSON text that may come from any request source. When it is
            // absent, an empty <FILTROS /> document is sent instead, so the business call always
            // receives a document.
            string fil = request.Params["Filtros"];
            string sBusquedaRapida = null;
            // Trace writes mark entry, a successful exit and any error description. The generic
            // "No hay informacion." fallback at the end is not traced.
            we7Trace.GetInstance.escribir(0, "M3_GetDiario", "Entro");

            // BusquedaRapida stays null unless the request supplies it.
            if(request.Params["BusquedaRapida"] != null){
                sBusquedaRapida = request.Params["BusquedaRapida"].ToString();
            }

            if (fil != null)
            {
                XMLFiltros = json.convertJsonToXML(fil, "Respuesta");
            }
            else
            {
                XMLFiltros = new XmlDocument();
                XMLFiltros.LoadXml("<FILTROS />");
            }
            XMLR = objRNM3Trx.M3_GetDiario(XMLFiltros, sBusquedaRapida);

            // Success needs both no ERROR node and at least one /RESPUESTA/data node. For example,
            // a reply with no ERROR, zero data nodes and no DESCRIPCION falls through to the
            // generic 400 below.
            if (XMLR.SelectSingleNode("/RESPUESTA/ERROR") == null && XMLR.SelectNodes("/RESPUESTA/data").Count > 0)
            {
                we7Trace.GetInstance.escribir(0, "M3_GetDiario", "SalioOK");
                return Ok(XMLR);
            }
            else
            {
                if (XMLR.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    we7Trace.GetInstance.escribir(0, "M3_GetDiario", XMLR.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);

                    return BadRequest(XMLR.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
            }
            return BadRequest("No hay informacion.");
        }

        [HttpGet, ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [Route("m3_getDiarioTrx/{sIdLorrinix}")]
        public IHttpActionResult m3_getDiarioTrx(string sIdLorrinix)
        {
            RNM3Trx objRNM3Trx = new RNM3Trx(sIdLorrinix, "", "");
            XmlDocument XMLR;
            XmlDocument XMLFiltros;
            ConvertJson json = new ConvertJson();
            HttpRequest request;
            request = System.Web.HttpContext.Current.Request;
            // Top is passed through as raw text and is null when the request omits it.
            string ssTOP = request.Params["Top"];
            string fil = request.Params["Filtros"];
            if (fil != null)
            {
                XMLFiltros = json.convertJsonToXML(fil, "Respuesta");
            }
            else
            {
                XMLFiltros = new XmlDocument();
                XMLFiltros.LoadXml("<FILTROS />");
            }
            XMLR = objRNM3Trx.m3_getDiarioTrx(ssTOP, XMLFiltros);

            // Uses the same reply rule as M3_GetDiario, but the expected nodes are
            // /RESPUESTA/Diario.
            if (XMLR.SelectSingleNode("/RESPUESTA/ERROR") == null && XMLR.SelectNodes("/RESPUESTA/Diario").Count > 0)
            {
                return Ok(XMLR);
            }
            else
            {
                if (XMLR.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(XMLR.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
            }
            return BadRequest("No hay informacion.");
        }

        [HttpGet, ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [Route("M3_GetInfoTRX/{sIdLorrinix}")]
        public IHttpActionResult M3_GetInfoTRX(string sIdLorrinix)
        {
            RNM3Trx objRNM3Trx = new RNM3Trx(sIdLorrinix, "", "");
            XmlDocument XMLR;
          // Takes no filters; success is judged by the presence of /RESPUESTA/TIPOS nodes.
          XMLR = objRNM3Trx.M3_GetInfoTRX();

            if (XMLR.SelectSingleNode("/RESPUESTA/ERROR") == null && XMLR.SelectNodes("/RESPUESTA/TIPOS").Count > 0)
            {
                return Ok(XMLR);
            }
            else
            {
                if (XMLR.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(XMLR.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
            }
            return BadRequest("No hay informacion.");
        }

        /// <summary>
        /// Cambia el estado de la ubicacion entre abierto y cerrado
        /// </summary>
        /// <param name="sIdLorrinix"></param>
        /// <returns></returns>
        [HttpPost, ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [Route("CambioEstadoUbicacion/{sIdLorrinix}")]
        public IHttpActionResult CambioEstadoUbicacion(string sIdLorrinix, [FromBody]JObject jParams)
        {
            RNM3Trx objRNM3Trx = new RNM3Trx(sIdLorrinix, "", "");
            // The body is read as {"Ubicacion": {...}, "UserLogued": {"UsuarioSistema": {"TDOC":
            // ..., "NDOC": ...}}}. Both top-level keys must be present, or the indexer and
            // ToObject chain throws.
            M3.Models.Maestro.M3Ubicacion oUbicacion = jParams["Ubicacion"].ToObject<M3.Models.Maestro.M3Ubicacion>();
            XmlDocument XMLR;
            JObject jUser = jParams["UserLogued"].ToObject<JObject>();
            // The call below uses this instance, built with the user's document type and number in
            // place of the empty strings above.
            objRNM3Trx = new RNM3Trx(sIdLorrinix, jUser["UsuarioSistema"]["TDOC"].ToString(), jUser["UsuarioSistema"]["NDOC"].ToString());
            XMLR = objRNM3Trx.CambioEstadoUbicacion(oUbicacion);
            // Unlike the query actions, the ERROR node must exist here and equal "0" for success.
            // A non-zero ERROR with no DESCRIPCION gives "Error no especifico.".
            if (XMLR.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else if (XMLR.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
            {
                return BadRequest(XMLR.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else {
                return BadRequest("Error no especifico.");
            }
            
        }

        [HttpPost, ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [Route("CambioEstadoHub/{sIdLorrinix}")]
        public IHttpActionResult CambioEstadoHub(string sIdLorrinix, [FromBody]JObject jParams)
        {
            RNM3Trx objRNM3Trx = new RNM3Trx(sIdLorrinix, "", "");
            // The hub is read from the same "Ubicacion" key and model type as in
            // CambioEstadoUbicacion.
            M3.Models.Maestro.M3Ubicacion oHub = jParams["Ubicacion"].ToObject<M3.Models.Maestro.M3Ubicacion>();
            XmlDocument XMLR;
            JObject jUser = jParams["UserLogued"].ToObject<JObject>();
            objRNM3Trx = new RNM3Trx(sIdLorrinix, jUser["UsuarioSistema"]["TDOC"].ToString(), jUser["UsuarioSistema"]["NDOC"].ToString());
            // CorteOffline is an optional array of notes. When the key is absent, null is passed
            // to CambioEstadoHub in place of an array.
            if (jParams["CorteOffline"] != null)
            {
                JArray jNotasCorteOffline = jParams["CorteOffline"].ToObject<JArray>();
                XMLR = objRNM3Trx.CambioEstadoHub(oHub, jNotasCorteOffline);
            }
            else
                XMLR = objRNM3Trx.CambioEstadoHub(oHub, null);
            if (XMLR.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else if (XMLR.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
            {
                return BadRequest(XMLR.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return BadRequest("Error no especifico.");
            }
        }
    }
}
