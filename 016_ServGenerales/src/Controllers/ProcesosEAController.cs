/*
 * Serves HTTP endpoints that look up, list, export and create process records for one tenant,
 * chosen by the idLorrinix value. Each read builds a ProcesosEA for that tenant, gets an
 * XmlDocument from it and turns the XML into JSON text with ConvertJson. The four-segment
 * getProcesosEAbyId also checks that exactly one record came back. AddProcesosEA takes a
 * ProcesosEA from the body and answers with the new process id or an error string.
 */
using System;
using System.Xml;
using System.Web;
using System.Web.Http;
using System.Data.SqlClient;
using System.Web.Script.Services;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using WE8Generales;
using WE8Persistencia;

namespace ServGenerales.Controllers
{
    [RoutePrefix("ProcesosEA")]
    public class ProcesosEAController : ApiController
    {

        /// <summary>
        /// The rando segment is bound but never read; only the first two segments reach the query.
        /// </summary>
        [HttpGet]
        [Route("getProcesosEAbyId/{idLorrinix}/{idProceso}/{rando}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getProcesosEAbyId(string idLorrinix, string idProceso, string rando)
        {
            var prEA       = new ProcesosEA(idLorrinix);
            XmlDocument xd = prEA.getProcesosEAbyId(idProceso);
            var jsonCon    = new ConvertJson();
            var jsonSend   = new JObject();

            jsonSend = JObject.Parse(jsonCon.convertToJson(xd));

            // Succeeds only when a "procesosea" key exists and its value parses as an array of
            // exactly one element, which is then returned alone; zero or two matches give 400 "Sin
            // Registros". JArray.Parse throws if the value is a single object rather than an
            // array.
            if (jsonSend["procesosea"] != null && JArray.Parse(jsonSend["procesosea"].ToString()).Count == 1)
                return Ok(jsonSend["procesosea"][0]);
            else
                return BadRequest("Sin Registros");
        }

        /// <summary>
        /// Same lookup without the trailing segment: the converted JSON text is returned as is,
        /// with no record count check.
        /// </summary>
        [HttpGet]
        [Route("getProcesosEAbyId/{idLorrinix}/{idProceso}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getProcesosEAbyId(string idLorrinix, string idProceso)
        {
            var prEA = new ProcesosEA(idLorrinix);
            XmlDocument xd = prEA.getProcesosEAbyId(idProceso);
            var jsonCon = new ConvertJson();
            return jsonCon.convertToJson(xd);
        }

        [HttpGet]
        [Route("getProcesosEA/{idLorrinix}/{sFechaI}/{sFechaF}/{rand}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getProcesosEA(string idLorrinix, string sFechaI, string sFechaF, string rand)
        {
            var prEA = new ProcesosEA(idLorrinix);
            var ctxt = HttpContext.Current.Request;
            // ndoc is optional; when it is absent, QueryString yields null, which is passed on
            // unchanged.
            string sNoDoc = ctxt.QueryString["ndoc"];
            XmlDocument xd = prEA.tableroControl_ProcesosEA(sFechaI, sFechaF, sNoDoc);
            var jsonCon = new ConvertJson();
            return jsonCon.convertToJson(xd);
        }

        [HttpGet]
        [Route("getProcesosEAFilters/{idLorrinix}/{sFechaI}/{sFechaF}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getProcesosEAFilters(string idLorrinix, string sFechaI, string sFechaF)
        {
            var prEA = new ProcesosEA(idLorrinix);
            var ctxt = HttpContext.Current.Request;
            // All five filters are required: Params returns null for a missing name, and the
            // ToString call then throws.
            string estado = ctxt.Params["estado"].ToString();
            string tipoProceso = ctxt.Params["tipoProceso"].ToString();
            string tipoServicio = ctxt.Params["tipoServicio"].ToString();
            string usuario = ctxt.Params["usuario"].ToString();
            string busqueda = ctxt.Params["busqueda"].ToString();

            XmlDocument xd = prEA.tableroControl_ProcesosEA(sFechaI, sFechaF,estado,tipoProceso,tipoServicio, usuario,busqueda);
            var jsonCon = new ConvertJson();
            return jsonCon.convertToJson(xd);
        }

        [HttpGet]
        [Route("get_ExportarProceso/{idLorrinix}/{sIdProceso}/{sNomPerfil}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string get_ExportarProceso(string idLorrinix, string sIdProceso, string sNomPerfil)
        {
            var prEA     = new ProcesosEA(idLorrinix);
            XmlDocument xd = prEA.get_ExportarProceso(sIdProceso, sNomPerfil);
            var jsonCon  = new ConvertJson();
            return jsonCon.convertToJson(xd);
        }

        /// <summary>
        /// Success and failure both return status 200 with a plain string; callers tell them apart
        /// by the "ERROR 1:" or "ERROR 2:" prefix.
        /// </summary>
        [HttpPost]
        [Route("AddProcesosEA")]
        public string AddProcesosEA([FromBody]ProcesosEA proceso)
        {
            Trace.we7Trace.GetInstance.escribir(0, "AddProcesosEA", "Entra");
            try
            {
                // The tenant comes from the body's IdLorrinix, not from the route.
                var pEA = new ProcesosEA(proceso.IdLorrinix);
                var pEAResp = pEA.addProcesosEa(proceso);
                if (pEAResp.IdProceso != null && !pEAResp.IdProceso.Equals(""))
                {
                    Trace.we7Trace.GetInstance.escribir(0, "AddProcesosEA", "Sale OK");
                    return pEAResp.IdProceso;
                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir(0, "AddProcesosEA", "Sale ERROR. No se creo el idproceso. Revisar stored SP_ADDProceso");
                    return "ERROR 2: No cree el idproceso. Revisar stored SP_ADDProceso";
                }
            }catch(Exception excp)
            {
                // Any exception, including a null body leaving proceso null, ends here with its
                // message after "ERROR 1: ".
                Trace.we7Trace.GetInstance.escribir(0, "AddProcesosEA", "Sale ERROR: " + excp.Message);
                return "ERROR 1: " + excp.Message;
            }
        }
    }
}
