/*
 * Exposes report endpoints that delegate to RNReporteBI, built per request with the tenant id and,
 * where used, the caller's document number and type, otherwise empty strings. The business methods
 * answer with an XmlDocument in a RESPUESTA envelope, and the actions map it to HTTP status in two
 * ways. For queries, the mere presence of RESPUESTA/ERROR means failure. For changes, the ERROR
 * node must exist and its text "0" means success. Request values come from
 * HttpContext.Current.Request.Params or the body, and JSON filter lists are turned into XML before
 * the business call.
 */
using PrisaDex;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ServGenerales.Negocio;
using System.Diagnostics;
using System.Web;
using System.Web.Http;
using System.Web.Script.Services;
using System.Xml;
using WE8Persistencia;
using WE8Generales;

namespace ServGenerales.Controllers
{
    [RoutePrefix("ReporteBI")]
    public class ReporteBIController : ApiController
    {
        /// <summary>
        /// On error, the text of RESPUESTA/DESCRIPCION becomes the 400 message, or "Error no
        /// especificado" when that node is missing.
        /// </summary>
        [HttpGet]
        [Route("GetInfoReporteBI/{idLorrinix}/{idReporteBI}")]
        [ScriptMethod]
        public IHttpActionResult GetInfoReporteBI(string idLorrinix, string idReporteBI)
        {
            var neRBI = new RNReporteBI(idLorrinix,"","");
            XmlDocument xDocument;
            var converter = new ConvertJson();
            xDocument = neRBI.GetInfoReporteBI( idReporteBI);

            // An ERROR element with any value, even "0", counts as failure here; only its absence
            // gives 200 with the XML converted to JSON.
            if (xDocument.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                return Ok(converter.convertXMLToJson(xDocument));
            }
            else
            {
                if (xDocument.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xDocument.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error no especificado");
                }
            }
        }

        /// <summary>
        /// Same mapping as GetInfoReporteBI, with the user route value passed to the classification
        /// query.
        /// </summary>
        [HttpGet]
        [Route("GetClasificacionByPerfil/{idLorrinix}/{user}")]
        [ScriptMethod]
        public IHttpActionResult GetClasificacionByPerfil(string idLorrinix, string user)
        {
            var neRBI = new RNReporteBI(idLorrinix, "", "");
            XmlDocument xDocument;
            var converter = new ConvertJson();
            xDocument = neRBI.GetClasificacionByPerfil(user);

            if (xDocument.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                return Ok(converter.convertXMLToJson(xDocument));
            }
            else
            {
                if (xDocument.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xDocument.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error no especificado");
                }
            }
        }

        [HttpGet]
        [Route("GetReportesByTipo/{idLorrinix}")]
        [ScriptMethod]
        public IHttpActionResult GetReportesByTipo(string idLorrinix)
        {

            var request = HttpContext.Current.Request;
            // Missing parameters come back as null and are passed on unchanged; the active
            // document type and number go to the constructor, the report type and id to the query.
            var tDocActivo = request.Params["tdocActivo"];
            var nDocActivo = request.Params["ndocActivo"];
            var tipoReporte = request.Params["tiporeporte"];
            var idReporte = request.Params["idreporte"];
            var neRBI = new RNReporteBI(idLorrinix,nDocActivo,tDocActivo);
            XmlDocument xDocument;
            var converter = new ConvertJson();
            xDocument = neRBI.GetInfoReportesXKatios(tipoReporte, idReporte);

            if (xDocument.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                return Ok(converter.convertXMLToJson(xDocument));
            }
            else
            {
                if (xDocument.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xDocument.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error no especificado");
                }
            }
        }

        [HttpPost]
        [Route("enviarReporteCorreo/{idLorrinix}/{idRep}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult enviarReporteCorreo([FromUri]string idLorrinix,[FromUri] string idRep, [FromBody]JToken jParams)
        {
            // TDocUsuario and NDocUsuario must be present in the body: a missing key gives null
            // and ToString throws. The whole jParams is also forwarded to the business call.
            string tDocUser = jParams["TDocUsuario"].ToString();
            string nDocUser = jParams["NDocUsuario"].ToString();

            var neRBI = new RNReporteBI(idLorrinix, nDocUser, tDocUser);
            var xResp = neRBI.enviarReporteCorreo( idRep, jParams);
            // Unlike the GET actions, this needs the ERROR node to exist and read "0"; a missing
            // node makes SelectSingleNode return null and the InnerText access throw. On success
            // the XmlDocument itself is returned for the formatter to serialize.
            if (xResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok(xResp);
            }
            else
            {
                return BadRequest(xResp.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
            }
        }

        [HttpGet]
        [Route("get_template_reporte/{id_lorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult get_template_reporte(string id_lorrinix)
        {
            var nRepBI = new RNReporteBI(id_lorrinix, "", "");
            XmlDocument xResp;
            var convert = new ConvertJson();

            var ctxt       = HttpContext.Current.Request;
            // id_rep is read from the request and may be null when absent.
            string id_rep = ctxt.Params["id_rep"];

            xResp = nRepBI.get_template_reporte(id_rep);

            // Any error gives the fixed message "Consulta sin registro.", not the DESCRIPCION
            // text.
            if (xResp.SelectSingleNode("/RESPUESTA/ERROR") == null)
                return Ok(convert.convertXMLToJson(xResp));
            else
                return BadRequest("Consulta sin registro.");
        }


        [HttpGet]
        [Route("getSPReportes/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getSPReportes(string idLorrinix)
        {
            var nRepBI = new RNReporteBI(idLorrinix, "", "");
            XmlDocument xResp;
            var convert = new ConvertJson();

            var ctxt = HttpContext.Current.Request;
            string tipoReporte = ctxt.Params["tipo"];
            xResp = nRepBI.getSPReportes(tipoReporte);

            if(xResp.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                // Json forces JSON output whatever the Accept header asks for.
                return Json(convert.convertXMLToJson(xResp));
            }
            else
            {
                // InnerXml keeps any markup inside DESCRIPCION, and a missing DESCRIPCION node
                // makes this line throw.
                return BadRequest(xResp.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerXml);
            }
            
        }

        [HttpGet]
        [Route("getReportesByFiltro/{idkatios}/{sTipo}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getReportesByFiltro([FromUri]string idkatios, [FromUri]string sTipo)
        {
            var convert = new ConvertJson();
            XmlDocument xConsulta,xResp;
            string sNoDoc = "";
            string sTipoDoc= "";
            string sPerfil = "";
            var neRepBI = new RNReporteBI(idkatios, "", "");
            var ctxt = HttpContext.Current.Request;

            // ndoc, tdoc and perfil are optional and default to empty strings.
            if (ctxt.Params["ndoc"] != null)
            {
                sNoDoc = ctxt.Params["ndoc"].ToString();
            }

            if (ctxt.Params["tdoc"] != null)
            {
                sTipoDoc = ctxt.Params["tdoc"].ToString();
            }

            if (ctxt.Params["perfil"] != null)    
            {
                sPerfil = ctxt.Params["perfil"].ToString();
            }

            // Filtros is required JSON text, converted to XML for the query; a missing Filtros
            // throws.
            xConsulta = convert.convertJsonToXML(ctxt.Params["Filtros"].ToString());
                      
            xResp = neRepBI.getReportesByFiltro(xConsulta,sTipo,sNoDoc,sTipoDoc, sPerfil);
            // The result is returned without an ERROR check, so errors reported by the query still
            // come back with status 200.
            return Json(xResp);
        }

        [HttpPost]
        [Route("crearReporteNotificacionLorrinix/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult crearReporteNotificacionLorrinix([FromUri] string idLorrinix)
        {
            // Traces at level 1 on entry, on success and on failure with the DESCRIPCION text.
            Trace.we7Trace.GetInstance.escribir(1, "crearReporteNotificacionLorrinix", "entro");
            var ctxt = HttpContext.Current.Request;
            var neRBI = new RNReporteBI(idLorrinix,"","");
            var converter = new ConvertJson();
            // The whole request object is handed over, and the business layer reads the fields it
            // needs from it.
            var xResp = neRBI.crearReporteNotificacionKatios(ctxt);
            if(xResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                Trace.we7Trace.GetInstance.escribir(1, "crearReporteNotificacionLorrinix", "salio ok");
                return Ok(xResp);
            }
            else
            {
                Trace.we7Trace.GetInstance.escribir(1, "crearReporteNotificacionLorrinix", "salio error: "+xResp.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
                return BadRequest(xResp.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
            }
            
        }

        [HttpPost]
        [Route("eliminarReporte/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult eliminarReporte([FromUri]string idLorrinix, [FromBody] JObject data)
        {
            //{ "reporte":{ "@IdRep":"R-52-19001-85-1-1502-2020-229190238654" }, "tipoReporte":"INF_ENT_COMP" }
            var ctxt               = HttpContext.Current.Request;
            var neRBI              = new RNReporteBI(idLorrinix, "", "");
            var converter          = new ConvertJson();
            XmlDocument xResp;
            // reporte must be a JSON object: it is written back to text, parsed again, and its
            // "@IdRep" property is read, as in the sample above.
            string strIdrep = JObject.Parse(data["reporte"].ToString())["@IdRep"].ToString();
            string strtipoReporte= "";
            // tipoReporte is optional and defaults to an empty string.
            if(data["tipoReporte"] != null)
            {
                strtipoReporte = data["tipoReporte"].ToString();
            }
            xResp                  = neRBI.eliminarReporte(strtipoReporte, strIdrep);
            if (xResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                // A successful delete answers 200 with no body.
                return Ok();
            }
            else
            {
                return BadRequest(xResp.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
            }
        }

        [HttpPost]
        [Route("editarReporteNotificacionLorrinix/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult editarReporteNotificacionLorrinix([FromUri] string idLorrinix)
        {
            var ctxt = HttpContext.Current.Request;
            
            var neRBI = new RNReporteBI(idLorrinix, "", "");
            var converter = new ConvertJson();
            var xResp = neRBI.editarReporteNotificacionKatios(ctxt);
            if (xResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok(xResp);
            }
            else
            {
                return BadRequest(xResp.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
            }
        }

        [HttpGet]
        [Route("getReporteAdicionalesById/{idkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getReporteAdicionalesById([FromUri]string idkatios)
        {
            var converter = new ConvertJson();

            var ctxt = HttpContext.Current.Request;
            // Both idNotificacion and idReporte are required; a missing one throws on ToString.
            string idNotificacion = ctxt.Params["idNotificacion"].ToString();
            string idReporte = ctxt.Params["idReporte"].ToString();
            var neRBI = new RNReporteBI(idkatios, "", "");
            XmlDocument xRep = neRBI.getReporteAdicionalesById(idNotificacion, idReporte);
            if (xRep.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                return Ok(converter.convertXMLToJson(xRep));
            }
            else
            {
                // Failure is a bare 400 with no message.
                return BadRequest();
            }
        }

        [HttpPost]
        [Route("perfilacionProcesos/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult perfilacionProcesos([FromUri]string idLorrinix, [FromBody] JObject jParams)
        {
            var     rBI       = new RNReporteBI(idLorrinix,"","");
            var     converter = new ConvertJson();
            bool bResult;
            string sPerfil    = jParams["perfil"].ToString();
            // Reportes is JSON text converted to XML; the profile setup call answers with a bool
            // that becomes 200 true or a bare 400.
            string Reportes   = jParams["Reportes"].ToString();

            System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
            xmlDoc = converter.convertJsonToXML(Reportes);

            bResult = rBI.setSECProcesosExpXPerfil(xmlDoc,sPerfil);
            

            if (bResult)
            {
                return Ok(bResult);
            }
            else
            {
                return BadRequest();
            }
        }

        /// <summary>
        /// Renders the report from the JSON body to a PDF and always answers 200 with no body,
        /// whatever RepFromJson returns.
        /// </summary>
        [HttpPost]
        [Route("genReporteFromJson/{idLorrinix}/{idReporte}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult genReporteFromJson([FromUri] string idLorrinix, [FromUri] string idReporte, [FromBody]JObject data)
        {
            var     neRBI = new RNReporteBI(idLorrinix,"","");
            XmlDocument xmlResult = new XmlDocument();
            // The fixed name PRUEBAJSON.pdf is appended to the pathBase setting after a backslash,
            // so every call targets the same file.
            string urldestino    = System.Configuration.ConfigurationManager.AppSettings["pathBase"] + "\\PRUEBAJSON.pdf";
            
            xmlResult = neRBI.RepFromJson(idReporte, data, urldestino,null,null);
            return Ok();
        }

        /// <summary>
        /// Same as genReporteFromJson, with an XML body and the fixed file PRUEBAXML.pdf; here the
        /// RepFromXml result is returned.
        /// </summary>
        [HttpPost]
        [Route("genReporteFromXML/{idLorrinix}/{idReporte}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult genReporteFromXML([FromUri] string idLorrinix, [FromUri] string idReporte, [FromBody]XmlDocument data)
        {
            var neRBI = new RNReporteBI(idLorrinix, "", "");
            XmlDocument xmlResult = new XmlDocument();
            string urldestino = System.Configuration.ConfigurationManager.AppSettings["pathBase"] + "\\PRUEBAXML.pdf";
            
            xmlResult = neRBI.RepFromXml(idReporte, data, urldestino, null, null);
            return Ok(xmlResult);
        }
    }
}
