/*
 * Exposes HTTP endpoints under the Identidad prefix that each build a new RNIdentidad from the
 * route id and the caller's address from getIp. Each endpoint passes the JSON body to RNIdentidad
 * and returns its result. ValidaStep1 forwards only when the body names the Evidente provider.
 * ValidaStep2 always forwards to the Evidente step. LinkValidacion returns an XML document, and
 * GetStatusIdentidad returns whatever StatusValidacion gives. GetIdentidadManual turns an Error
 * entry into a 400.
 */
using System;
using System.Linq;
using System.Web;
using System.Xml;
using System.Net.Http;
using System.Net.Mime;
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
    [RoutePrefix("Identidad")]
    public class IndentidadController : ApiController
    {
        private conectBD goConectBD;

        [System.Web.Http.HttpPost]
        [System.Web.Http.Route("ValidaStep1/{sIdkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult ValidaStep1([FromUri]string sIdkatios, [FromBody] JObject jParams)
        {
            RNIdentidad oRNIdentidad;
            string sJson = "";
            string sProveedor;
            ConvertJson converj = new ConvertJson();
            JObject json = new JObject();

            // A new RNIdentidad is built for every request, so no identity state carries over
            // between calls.
            oRNIdentidad = new RNIdentidad(sIdkatios, getIp());
            sJson = jParams.ToString();
            // The body must carry a Proveedor entry, because its text decides which provider step
            // runs.
            sProveedor = jParams["Proveedor"].ToString();
            
            // The match is exact and case-sensitive, so any other provider value leaves json as
            // the empty object and the caller gets 200 with {}.
            if (sProveedor == "Evidente")
            {
                // EvidenteStep1 returns JSON text, which is parsed so Ok sends an object rather
                // than a quoted string.
                json = JObject.Parse(oRNIdentidad.EvidenteStep1(jParams));
            }
            



            return Ok(json);
        }

        [System.Web.Http.HttpPost]
        [System.Web.Http.Route("ValidaStep2/{sIdkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult ValidaStep2([FromUri]string sIdkatios, [FromBody] JObject jParams)
        {
            RNIdentidad oRNIdentidad;
            string sJson = "";            
            JObject json = new JObject();

            oRNIdentidad = new RNIdentidad(sIdkatios, getIp());
            
            // Unlike step 1, there is no provider check, so every call goes to the Evidente second
            // step and its text must parse as JSON.
            json = JObject.Parse(oRNIdentidad.EvidenteStep2(jParams));

            return Ok(json);
        }

        [System.Web.Http.HttpPost]
        [System.Web.Http.Route("LinkValidacion/{sIdkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult LinkValidacion([FromUri]string sIdkatios, [FromBody] JObject jParams)
        {
            RNIdentidad oRNIdentidad;
            string sJson = "";
            XmlDocument xResp;
            JObject json = new JObject();

            oRNIdentidad = new RNIdentidad(sIdkatios, getIp());

            xResp = oRNIdentidad.linkValIdent(jParams);

            // The XmlDocument is handed to Ok as is, so its wire shape depends on the configured
            // response formatter.
            return Ok(xResp);
        }

        [System.Web.Http.HttpPost]
        [System.Web.Http.Route("GetStatusIdentidad/{sIdkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult GetStatusIdentidad([FromUri]string sIdkatios, [FromBody] JObject jParams)
        {
            RNIdentidad oRNIdentidad;
            string sJson = "";

            oRNIdentidad = new RNIdentidad(sIdkatios, getIp());

            var xRes = oRNIdentidad.StatusValidacion(jParams);
            return Ok(xRes);
        }

        [System.Web.Http.HttpGet]
        [System.Web.Http.Route("GetIdentidadManual/{sIdkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult GetIdentidadManual([FromUri] string sIdkatios)
        {
            RNIdentidad oRNIdentidad;
            JObject json = new JObject();

            oRNIdentidad = new RNIdentidad(sIdkatios, getIp());

             json = oRNIdentidad.GetIdentidadManual();

            // Only the presence of an Error key is tested; when it is present, its text becomes
            // the 400 message and the rest of the object is dropped.
            if (json["Error"] == null)
            {
                return Ok(json);
            }
            else
            {
                return BadRequest(json["Error"].ToString());
            }
          
        }

        public string getIp()
        {
            var ip = System.Web.HttpContext.Current.Request.ServerVariables["HTTP_X_FORWARDED_FOR"];

            if (string.IsNullOrEmpty(ip))
            {
                ip = System.Web.HttpContext.Current.Request.ServerVariables["REMOTE_ADDR"];
            }
            else
            {
                ip = ip.Split(',').Last().Trim();
            }


            return ip;
        }

    }
}
