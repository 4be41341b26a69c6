/*
 * Exposes journal (Diario) operations as Web API endpoints under the Diario route prefix. Each
 * action builds a business object bound to the tenant id from the route, makes one call, and
 * shapes the answer. Most reads get an XmlDocument back and return it as a JSON string through
 * WE8Generales.ConvertJson, while get_trxs, get_tipos_trx and get_registros_diario return the
 * business layer's string unchanged. The write actions and some reads check a /RESPUESTA/ERROR
 * node, or an "Error" or "Codigo" JSON field, to choose between 200 and 400. Every action
 * constructs its own objects, so nothing is shared between requests.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Xml;
using System.Web.Script.Services;
using Newtonsoft.Json.Linq;
using ServGenerales.Negocio;

namespace ServGenerales.Controllers
{   
    [RoutePrefix("Diario")]
    public class DiarioController : ApiController
    {
        /// <summary>
        /// Unlike the other journal reads, the detail comes from RenveRex.FRNLorrinix rather than
        /// RNDiario and is keyed by both the journal id and sRowKey. The XML result is returned as
        /// a JSON string.
        /// </summary>
        [HttpGet]
        [Route("getEncDetalle/{sIdLorrinix}/{sIdDiario}/{sRowKey}/{iRandom}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public String getEncDetalle( string sIdLorrinix, string sIdDiario, string sRowKey, string iRandom)
        {
            RenveRex.FRNLorrinix objetoRN;
            WE8Generales.ConvertJson oConvertJson = new WE8Generales.ConvertJson();
            XmlDocument oXMLDocument = new XmlDocument();

            objetoRN = new RenveRex.FRNLorrinix(sIdLorrinix);
            oXMLDocument = objetoRN.getEncDetalle(sIdDiario, sRowKey);

            return oConvertJson.convertXMLToJson(oXMLDocument);
        }

        /// <summary>
        /// Fetches the journal header through RNDiario.getDiarioEnc with the fixed selector "P".
        /// get_diario_enc_m3 makes the same call with "M3", so the two routes differ only in that
        /// argument.
        /// </summary>
        [HttpGet]
        [Route("getDiarioEnc/{sIdLorrinix}/{sIdDiario}/{iRandom}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public String getDiarioEnc(string sIdLorrinix, string sIdDiario, string iRandom)
        {
            RNDiario objetoRN;
            WE8Generales.ConvertJson oConvertJson = new WE8Generales.ConvertJson();
            XmlDocument oXMLDocument = new XmlDocument();

            objetoRN = new RNDiario(sIdLorrinix);
            oXMLDocument = objetoRN.getDiarioEnc(sIdDiario, "P");

            return oConvertJson.convertXMLToJson(oXMLDocument);
        }
        [HttpGet]
        [Route("get_diario_enc_m3/{sIdLorrinix}/{sIdDiario}/{iRandom}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public String get_diario_enc_m3(string sIdLorrinix, string sIdDiario, string iRandom)
        {
            RNDiario objetoRN;
            WE8Generales.ConvertJson oConvertJson = new WE8Generales.ConvertJson();
            XmlDocument oXMLDocument = new XmlDocument();

            objetoRN = new RNDiario(sIdLorrinix);
            oXMLDocument = objetoRN.getDiarioEnc(sIdDiario, "M3");

            return oConvertJson.convertXMLToJson(oXMLDocument);
        }
        /// <summary>
        /// Registers a journal notification from the JSON body, which is bound to
        /// WE8Generales.DiarioTRX, and answers the plain string "OK" on success.
        /// </summary>
        [HttpPost]
        [Route("addDiarioNotificacion/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string addDiarioNotificacion([FromUri] string idLorrinix, [FromBody] WE8Generales.DiarioTRX oDiario)
        {
            WE8Generales.RNDiario rn;
            XmlDocument xmlRespuesta = new XmlDocument();

            rn = new WE8Generales.RNDiario(idLorrinix);
            // Only TDoc, NDoc, Cuenta, Dato3, Descripcion and Referencia come from the request.
            // The false, empty strings, nulls, "1" and "0" are fixed positional values, so their
            // order must keep matching AddDiarioNotificacion's parameter list.
            xmlRespuesta = rn.AddDiarioNotificacion(oDiario.TDoc,
                                                    oDiario.NDoc,
                                                    oDiario.Cuenta,
                                                    oDiario.Dato3,
                                                    false,
                                                    oDiario.Descripcion,
                                                    "",
                                                    oDiario.Referencia,
                                                    "",
                                                    null,
                                                    null,
                                                    "",
                                                    "",
                                                    "1",
                                                    "",
                                                    "0");

            // A null response, or one without /RESPUESTA/ERROR, counts as success; only an ERROR
            // node whose text is not "0" fails. For example, ERROR "0" yields "OK" and ERROR "3"
            // yields 400.
            XmlNode nodoError = xmlRespuesta == null ? null : xmlRespuesta.SelectSingleNode("/RESPUESTA/ERROR");
            if (nodoError != null && nodoError.InnerText != "0")
            {
                // The action returns a plain string, so the failure status is raised as an
                // exception, and Web API answers 400 with no body.
                throw new HttpResponseException(HttpStatusCode.BadRequest);
            }

            return "OK";
        }

        /// <summary>
        /// Searches journals by the free-text route segment sBusqueda. Whatever the XML holds,
        /// including any error node, is returned with status 200.
        /// </summary>
        [HttpGet]
        [Route("getDiarioESK/{idLorrinix}/{sBusqueda}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public String getDiarioESK(string idLorrinix, string sBusqueda)
        {
            WE8Generales.RNDiario rn;
            XmlDocument xmlRespuesta = new XmlDocument();
            WE8Generales.ConvertJson oConvertJson = new WE8Generales.ConvertJson();

            rn = new WE8Generales.RNDiario(idLorrinix);
            xmlRespuesta = rn.getDiarioESK(sBusqueda);
            return oConvertJson.convertXMLToJson(xmlRespuesta);
        }

        /// <summary>
        /// Works like getDiarioESK, but the search is narrowed by document type and number as well
        /// as the search text.
        /// </summary>
        [HttpGet]
        [Route("getDiarioTCI/{idLorrinix}/{Tdoc}/{Ndoc}/{sBusqueda}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public String getDiarioTCI(string idLorrinix, string Tdoc, string Ndoc, string sBusqueda)
        {
            WE8Generales.RNDiario rn;
            XmlDocument xmlRespuesta = new XmlDocument();
            WE8Generales.ConvertJson oConvertJson = new WE8Generales.ConvertJson();

            rn = new WE8Generales.RNDiario(idLorrinix);
            xmlRespuesta = rn.getDiarioTCI(Tdoc,Ndoc,sBusqueda);
            return oConvertJson.convertXMLToJson(xmlRespuesta);
        }
        /// <summary>
        /// Reverses the journal named by idDiario in the JSON body on behalf of uActivo, so both
        /// keys must be present in the body.
        /// </summary>
        [HttpPost]
        [Route("reversarDiariobyIdDiario/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult reversarDiariobyIdDiario([FromUri] string idLorrinix, [FromBody] JObject jParams)
        {
            RNDiario rn;
            XmlDocument xmlRespuesta = new XmlDocument();
            string idDiario = jParams["idDiario"].ToString();
            string uActivo = jParams["uActivo"].ToString();


            rn = new RNDiario(idLorrinix);
            xmlRespuesta = rn.reversarDiariobyIdDiario(idDiario,uActivo);

            // Success needs an ERROR node whose text is exactly "0". In that case the whole
            // XmlDocument is handed to Ok for Web API's formatter to serialise; otherwise a 400
            // with no body is returned.
            if (xmlRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok(xmlRespuesta);
            }
            else
            {
                return BadRequest();
            }
        }

        /// <summary>
        /// Returns the string from RNDiario.get_trxs as is, with no XML conversion and no error
        /// check.
        /// </summary>
        [HttpGet]
        [Route("get_trxs/{id_lorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public String get_trxs(string id_lorrinix)
        {
            RNDiario objetoRN;
            WE8Generales.ConvertJson oConvertJson = new WE8Generales.ConvertJson();

            objetoRN = new RNDiario(id_lorrinix);
            return objetoRN.get_trxs();
        }

        [HttpGet]
        [Route("get_tipos_trx/{id_lorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public String get_tipos_trx(string id_lorrinix)
        {
            RNDiario objetoRN;
            WE8Generales.ConvertJson oConvertJson = new WE8Generales.ConvertJson();

            objetoRN = new RNDiario(id_lorrinix);
            return objetoRN.get_tipos_trx();
        }

        /// <summary>
        /// The JSON body goes straight to get_registros_diario and its string is returned
        /// unchecked. getRegistrosDiario below wraps the same call with status handling.
        /// </summary>
        [HttpPost]
        [Route("get_registros_diario/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public String get_registros_diario([FromUri] string idLorrinix, [FromBody] JObject j_params)
        {
            RNDiario objetoRN = new RNDiario(idLorrinix);
            return objetoRN.get_registros_diario(j_params);
        }

        /// <summary>
        /// Hands the whole current HttpRequest to the business layer, which reads its own inputs
        /// from it. A top-level "Error" key in the returned object becomes a 400 carrying that
        /// text; otherwise the object is returned with 200.
        /// </summary>
        [HttpGet]
        [Route("TrassaccionesPrestamo/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult TrassaccionesPrestamo([FromUri] string idLorrinix)
        {
            RNDiario rnDiario = new RNDiario(idLorrinix);
            JObject jobj_data = new JObject();
            HttpRequest httpRequest = HttpContext.Current.Request;
            jobj_data = rnDiario.TrassaccionesPrestamo(httpRequest);
            if (jobj_data["Error"] != null) return BadRequest(jobj_data["Error"].ToString());
            else return Ok(jobj_data);
        }

        /// <summary>
        /// This is the GET form of get_registros_diario: the filter JSON comes from the "x-params"
        /// entry of HttpRequest.Params instead of from a body, and that entry must be present and
        /// hold valid JSON.
        /// </summary>
        [HttpGet]
        [Route("getRegistrosDiario/{idLorrinix}")]
        public IHttpActionResult getRegistrosDiario(string idLorrinix)
        {
            HttpRequest httpRequest = HttpContext.Current.Request;
            RNDiario rnDiario = new RNDiario(idLorrinix);
            JObject jobj_respuesta = new JObject();
            JObject jobj_params = new JObject();

            jobj_params = JObject.Parse(httpRequest.Params["x-params"].ToString());

            // The business result is a JSON string, parsed here so that Codigo can be tested. "0"
            // gives 200 with the parsed object; any other code gives 400 with Mensaje as the
            // message.
            jobj_respuesta = JObject.Parse(rnDiario.get_registros_diario(jobj_params));

            if (jobj_respuesta["Codigo"].ToString() != "0") return BadRequest(jobj_respuesta["Mensaje"].ToString());
            else return Ok(jobj_respuesta);
        }


        /// <summary>
        /// Takes IdDiario from the request parameters rather than from the route.
        /// </summary>
        [HttpGet]
        [Route("getDiarioAdicionalesxDiario/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getDiarioAdicionalesxDiario(string sIdLorrinix)
        {
            HttpRequest httpRequest = HttpContext.Current.Request;
            RNDiario rnDiario = new RNDiario(sIdLorrinix);
            XmlDocument oXMLDocument;
            WE8Generales.ConvertJson oConvertJson = new WE8Generales.ConvertJson();

            string idDiario = httpRequest.Params["IdDiario"].ToString();

            oXMLDocument = rnDiario.getDiarioAdicionalesxDiario(idDiario);

            // The presence of /RESPUESTA/ERROR alone selects 400, whatever its text, so a document
            // with ERROR "0" is also answered with 400. Either way, the body is the JSON form of
            // the whole document.
            if (oXMLDocument.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                return BadRequest(oConvertJson.convertXMLToJson(oXMLDocument));
            }
            else
            {
                return Ok(oConvertJson.convertXMLToJson(oXMLDocument));
            }            
        }
    }
}
