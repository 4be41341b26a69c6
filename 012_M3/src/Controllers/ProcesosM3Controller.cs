/*
 * An ASP.NET Web API controller that serves process records: one POST creates a process, and the
 * GET actions query processes, activities, substates, dynamic capture data and report templates.
 * Each action builds a fresh business object (RNProcesoM3 or RNM3) from the route id. It gathers
 * any extra values from the JSON body or from HttpContext.Current.Request.Params (query string,
 * form, cookies and server variables), then makes one business call that returns an XmlDocument.
 * That document becomes the HTTP result: no /RESPUESTA/ERROR node (plus, in most actions, at least
 * one expected node) gives 200 with JSON text or a model loaded by cargarDesdeXML. Otherwise the
 * action returns 400, using the /RESPUESTA/DESCRIPCION text where present or a fixed message. No
 * state is shared between actions or requests.
 */
using System;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Web.Http;
using System.Xml;
using System.Web;
using WE8Generales;

namespace M3.Controllers
{
    /// <summary>
    /// Every route below is relative to this prefix, so the insert is reached as POST
    /// ProcesosM3/add_procesoEA/{idkatios}.
    /// </summary>
    [RoutePrefix("ProcesosM3")]
    public class ProcesosM3Controller : ApiController
    {
        /// <summary>
        /// Creates a process from a JSON body and returns only its new id. The route id and the
        /// body's TDoc and NDoc go to the business constructor, and the other three body values go
        /// to the add call.
        /// </summary>
        [HttpPost]
        [Route("add_procesoEA/{idkatios}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult add_procesoEA([FromUri] string idkatios, [FromBody] JObject jParams)
        {
            // All five keys must be present in the body, because the JObject indexer yields null
            // for a missing key and ToString on it throws before any business call is made.
            string data1 = jParams["Data1"].ToString();
            string tDoc = jParams["TDoc"].ToString();
            string nDoc = jParams["NDoc"].ToString();
            string idPlantilla = jParams["idPlantilla"].ToString();
            string tipoProceso = jParams["tipoProceso"].ToString();

            WE8Generales.ProcesosEA r;
            // Unlike the GET actions, the document type and number are given to the constructor
            // here rather than left empty.
            Negocio.Proceso.RNProcesoM3 rn = new Negocio.Proceso.RNProcesoM3(idkatios, tDoc, nDoc);
            // The trailing "M3" is a constant passed on every call; nothing from the request can
            // change it.
            r = rn.add_procesoEA(data1, tipoProceso, idPlantilla , "M3");
            
            // Success is judged only by IdProceso differing from the empty string; the returned
            // object is not checked in any other way.
            if(r.IdProceso != "")
            {
                return Ok(r.IdProceso);
            }
            else
            {
                // The failure response carries an empty message, so callers get no reason from
                // this action.
                return this.BadRequest("");
            }
            
            

        }

        /// <summary>
        /// Para actualizar Proceso-, consulta por cantidad,
        /// </summary>
        /// <returns></returns>
        [HttpGet]
        [Route("M3Get_ProcesosPorCantidad/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult M3Get_ProcesosPorCantidad(string sIdLorrinix)
        {
            // Only the route id is used, so the document type and number given to the constructor
            // are empty strings.
            Negocio.Proceso.RNProcesoM3 oRNProcesoM3 = new Negocio.Proceso.RNProcesoM3(sIdLorrinix, "", "");

            XmlDocument docRes;
            ConvertJson T = new ConvertJson();
            docRes = oRNProcesoM3.M3Get_ProcesosPorCantidad();
            // Both conditions must hold for a 200: no ERROR node, and at least one TP child under
            // RESPUESTA. A clean document with zero TP nodes therefore falls to the 400 branch.
            if (docRes.SelectSingleNode("/RESPUESTA/ERROR") == null && docRes.SelectNodes("/RESPUESTA/TP").Count > 0)
            {
                // The converted JSON is returned as a string, not as a parsed object, so the
                // serializer wraps it as a string value; GetProcesosM3ByFecha parses it first
                // instead.
                string jsonRes = T.convertXMLToJson(docRes);
                return Ok(jsonRes);
            }
            else
            {
                // A DESCRIPCION node supplies the caller-facing error text; without one the
                // generic "Consulta sin registro." is sent.
                if (docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Consulta sin registro.");
                }
            }
        }

        /// <summary>
        /// Método para consultar actividades y procesos
        /// </summary>
        /// <returns></returns>
        [HttpGet]
        [Route("M3Get_ActividadesYProcesos/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult M3Get_ActividadesYProcesos(string sIdLorrinix)
        {

            Negocio.Proceso.RNProcesoM3 oRNProcesoM3 = new Negocio.Proceso.RNProcesoM3(sIdLorrinix, "", "");

            XmlDocument docRes;
            ConvertJson T = new ConvertJson();


            // This local named Request is the System.Web request, which hides the controller's own
            // Request property (an HttpRequestMessage) for the rest of the method.
            HttpRequest Request = HttpContext.Current.Request;
            string Ubicacion, sDataSearch, Perfil;
            // A missing parameter yields null, which is passed to the business call unchanged.
            Ubicacion = Request.Params["Ubicacion"];
            sDataSearch = Request.Params["DataSearch"];
            Perfil = Request.Params["Perfil"];

            docRes = oRNProcesoM3.M3Get_ActividadesYProcesos(Ubicacion, sDataSearch, Perfil);
            // Same two-part success test as above, but it counts ACTIVIDADES nodes instead of TP.
            if (docRes.SelectSingleNode("/RESPUESTA/ERROR") == null && docRes.SelectNodes("/RESPUESTA/ACTIVIDADES").Count > 0)
            {
                string jsonRes = T.convertXMLToJson(docRes);
                return Ok(jsonRes);
            }
            else
            {
                if (docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Consulta sin registro.");
                }
            }
        }

        /// <summary>
        /// Método para consultar todos los subestados que tiene un estado
        /// </summary>
        /// <returns></returns>
        [HttpGet]
        [Route("M3Get_M3ProcesosByIdProceso/{sIdLorrinix}/{sIdproceso}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult M3Get_M3ProcesosByIdProceso(string sIdLorrinix, string sIdproceso)
        {

            Negocio.Proceso.RNProcesoM3 oRNProcesoM3 = new Negocio.Proceso.RNProcesoM3(sIdLorrinix, "", "");

            XmlDocument docRes;
            ConvertJson T = new ConvertJson();


            HttpRequest Request = HttpContext.Current.Request;
            string Ubicacion, sDataSearch, Perfil;
            // The values are read in a different order here, but they are passed to the business
            // call as id, Ubicacion, DataSearch, Perfil.
            sDataSearch = Request.Params["DataSearch"];
            Ubicacion = Request.Params["Ubicacion"];
            Perfil = Request.Params["Perfil"];

            docRes = oRNProcesoM3.M3Get_M3ProcesosByIdProceso(sIdproceso, Ubicacion, sDataSearch, Perfil);
            // A 200 requires at least one SUBESTADOS node under RESPUESTA.
            if (docRes.SelectSingleNode("/RESPUESTA/ERROR") == null && docRes.SelectNodes("/RESPUESTA/SUBESTADOS").Count > 0)
            {
                string jsonRes = T.convertXMLToJson(docRes);
                return Ok(jsonRes);
            }
            else
            {
                if (docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Consulta sin registro.");
                }
            }
        }

        [HttpGet]
        [Route("GetProcesoM3ByIdM3/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult GetProcesoM3ByIdM3(string sIdLorrinix)
        {
            // This action and the next three use RNM3 rather than RNProcesoM3, again with empty
            // document type and number.
            Negocio.RNM3 oRNM3 = new Negocio.RNM3(sIdLorrinix, "", "");

            XmlDocument docRes;
            ConvertJson T = new ConvertJson();
            // The instance created here is only used to call cargarDesdeXML, whose return value
            // replaces it.
            M3.Models.Registro.M3Procesos M3P = new Models.Registro.M3Procesos();

            bool bAPLPagosPD = false;

            HttpRequest Request = HttpContext.Current.Request;
            string IdM3, sIdproceso;
            IdM3 = Request.Params["IdM3"];
            sIdproceso = Request.Params["IdProceso"];
            // The flag becomes true whenever the key exists with any value: ?bAPLPagosPD=false
            // still sets it to true, and only omitting the key leaves it false.
            if (Request.Params["bAPLPagosPD"] != null)
            {
                bAPLPagosPD = true;
            }

            docRes = oRNM3.GetProcesoM3ByIdM3(IdM3, sIdproceso, bAPLPagosPD);
            // On success the expected root is /M3P, not /RESPUESTA, so the ERROR test only matters
            // when the business layer answers with a RESPUESTA document.
            if (docRes.SelectSingleNode("/RESPUESTA/ERROR") == null && docRes.SelectNodes("/M3P").Count > 0)
            {
                // The response body is the model returned by cargarDesdeXML, serialized by Web API
                // rather than converted through ConvertJson.
                M3P = M3P.cargarDesdeXML(docRes);

                return Ok(M3P);
            }
            else
            {
                if (docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Consulta sin registro.");
                }
            }
        }



        /// <summary>
        /// Método para obtener procesos entre las fechas proporcionadas por la App
        /// </summary>
        /// <returns>JSON con los procesos en la fecha </returns>
        [HttpGet]
        [Route("GetProcesosM3ByFecha/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult GetProcesosM3ByFecha(string sIdLorrinix)
        {
            Negocio.RNM3 oRNM3 = new Negocio.RNM3(sIdLorrinix, "", "");

            XmlDocument docRes;
            ConvertJson T = new ConvertJson();
            M3.Models.Registro.M3Procesos M3P = new Models.Registro.M3Procesos();
            JObject jProgRes = new JObject();

            HttpRequest Request = HttpContext.Current.Request;
            string sFI, sFF, sIdproceso;
            // The dates arrive under the keys FechaI and FechaS and are passed as raw strings;
            // M3GetProcesosOffLine uses FechaF and parses them instead.
            sFI = Request.Params["FechaI"];
            sFF = Request.Params["FechaS"];
            sIdproceso = Request.Params["IdProceso"];

            docRes = oRNM3.GetProcesosM3ByFechas(sFI, sFF, sIdproceso);
            // Only the ERROR node is tested, so a result with no processes still returns 200 with
            // whatever the conversion yields.
            if (docRes.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                string jsonRes = T.convertXMLToJson(docRes);
                // Parsing turns the text into a JSON object in the response instead of a quoted
                // string; JObject.Parse throws if the converted text is not a JSON object.
                JObject jProg = JObject.Parse(jsonRes);
                return Ok(jProg);
            }
            else
            {
                if (docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Consulta sin registro.");
                }
            }
        }


        [HttpGet]
        [Route("m3_getProcesoM3ByIdDiario/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult m3_getProcesoM3ByIdDiario(string sIdLorrinix)
        {
            Negocio.RNM3 oRNM3 = new Negocio.RNM3(sIdLorrinix, "", "");
            XmlDocument docRes;
            ConvertJson T = new ConvertJson();
            M3.Models.Registro.M3Procesos M3P = new Models.Registro.M3Procesos();
            HttpRequest Request = HttpContext.Current.Request;
            string sIdDiario;
            // The id comes from the idDiario key; the success test and model loading match
            // GetProcesoM3ByIdM3.
            sIdDiario = Request.Params["idDiario"];

            docRes = oRNM3.m3_getProcesoM3ByIdDiario(sIdDiario);
            if (docRes.SelectSingleNode("/RESPUESTA/ERROR") == null && docRes.SelectNodes("/M3P").Count > 0)
            {
                M3P = M3P.cargarDesdeXML(docRes);

                return Ok(M3P);
            }
            else
            {
                if (docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Consulta sin registro.");
                }
            }
        }

        [HttpGet]
        [Route("getM3ProcesosByIdM3Retomado/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getM3ProcesosByIdM3Retomado(string sIdLorrinix)
        {
            Negocio.RNM3 oRNM3 = new Negocio.RNM3(sIdLorrinix, "", "");
            XmlDocument docRes;
            ConvertJson T = new ConvertJson();
            M3.Models.Registro.M3Procesos M3P = new Models.Registro.M3Procesos();
            HttpRequest Request = HttpContext.Current.Request;
            string sIdDiario;
            // The value is read from the idM3Retomado key, though it is stored in a variable named
            // sIdDiario.
            sIdDiario = Request.Params["idM3Retomado"];

            docRes = oRNM3.getM3ProcesosByIdM3Retomado(sIdDiario);
            // Success again expects a document whose root is M3P.
            if (docRes.SelectSingleNode("/RESPUESTA/ERROR") == null && docRes.SelectNodes("/M3P").Count > 0)
            {
                M3P = M3P.cargarDesdeXML(docRes);

                return Ok(M3P);
            }
            else
            {
                if (docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Consulta sin registro.");
                }

            }
        }


        [HttpGet]
        [Route("GetM3ProcesosByIdDiario/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult GetM3ProcesosByIdDiario(string sIdLorrinix)
        {
            Negocio.RNM3 oRNM3 = new Negocio.RNM3(sIdLorrinix, "", "");

            XmlDocument docRes;
            ConvertJson T = new ConvertJson();


            HttpRequest Request = HttpContext.Current.Request;
            string sIdDiario;
            sIdDiario = Request.Params["IdDiario"];

            docRes = oRNM3.GetM3ProcesosByIdDiario(sIdDiario);
            // This is the only action that guards against a null document. A null result skips
            // both branches' node lookups and ends in the generic "Consulta sin registro."
            // message.
            if (docRes != null && docRes.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                // There is no count check, so any document without an ERROR node is converted and
                // returned.
                string jsonRes = T.convertXMLToJson(docRes);
                return Ok(jsonRes);
            }
            else
            {
                if (docRes != null && docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Consulta sin registro.");
                }
            }
        }

        #region Datos de captura dinamico

        /// <summary>
        /// Método para obtener datos de captura dinamico, de acuerdo al proceso y sub proceso
        /// </summary>
        /// <returns>Lista con los datos de captura dinamico</returns>
        [HttpGet]
        [Route("m3_get_data_capt_dinam/{id_lorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult m3_get_data_capt_dinam(string id_lorrinix)
        {
            // Returns the dynamic capture fields for a process and subprocess pair, taken from the
            // id_proceso and id_sub_proceso request parameters.
            Negocio.Proceso.RNProcesoM3 oRNProcesoM3 = new Negocio.Proceso.RNProcesoM3(id_lorrinix, "", "");

            XmlDocument docRes;
            ConvertJson T = new ConvertJson();

            Models.Procesamiento.M3_DinXProcesos m3_din_xprocesos;
            List<Models.Procesamiento.M3_DinXProcesos> lista;


            HttpRequest Request = HttpContext.Current.Request;
            string id_proceso, id_sub_proceso;
            id_proceso = Request.Params["id_proceso"];
            id_sub_proceso = Request.Params["id_sub_proceso"];


            docRes = oRNProcesoM3.m3_get_data_capt_dinam(id_proceso, id_sub_proceso);
            if (docRes.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                m3_din_xprocesos = new Models.Procesamiento.M3_DinXProcesos();
                // The list comes from cargarListaDesdeXML on a fresh instance; the instance itself
                // is not returned.
                lista = m3_din_xprocesos.cargarListaDesdeXML(docRes);
                return Ok(lista);
            }
            else
            {
                // Here the error text is a hand-built JSON string, and any DESCRIPCION in the
                // document is ignored.
                return BadRequest("{\"Message\": \"Consulta sin registro.\"}");
            }
        }

        #endregion

        /// <summary>
        /// Método para obtener informes por ID de reporte
        /// </summary>
        /// <returns>Informe requerido. Retorna error cuando no hay respuesta.</returns>
        [HttpGet]
        [Route("get_template_reporte/{id_lorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult get_template_reporte(string id_lorrinix)
        {
            Negocio.Proceso.RNProcesoM3 oRNProcesoM3 = new Negocio.Proceso.RNProcesoM3(id_lorrinix, "", "");

            XmlDocument docRes;
            ConvertJson T = new ConvertJson();

            HttpRequest Request = HttpContext.Current.Request;
            string id_rep;
            id_rep = Request.Params["id_rep"];

            // The report id comes from the id_rep parameter and is the only input besides the
            // route id.
            docRes = oRNProcesoM3.get_template_reporte(id_rep);
            // Only the ERROR node is tested, and on failure the fixed message is always used, even
            // if a DESCRIPCION node exists.
            if (docRes.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                return Ok(T.convertXMLToJson(docRes));
            }
            else
            {
                return BadRequest("Consulta sin registro.");
            }
        }


        [HttpGet]
        [Route("M3GetProcesoByPersona/{id_lorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult M3GetProcesoByPersona(string id_lorrinix)
        {
            // The person's document type and number are read from the tdoc and ndoc parameters and
            // passed to the query call, not to the constructor.
            Negocio.Proceso.RNProcesoM3 oRNProcesoM3 = new Negocio.Proceso.RNProcesoM3(id_lorrinix, "", "");

            XmlDocument docRes;
            ConvertJson T = new ConvertJson();
            M3.Models.Registro.M3ListProcesos M3P = new Models.Registro.M3ListProcesos();

            HttpRequest Request = HttpContext.Current.Request;
            string sTDoc, sNDoc;
            sTDoc = Request.Params["tdoc"];
            sNDoc = Request.Params["ndoc"];
            docRes = oRNProcesoM3.M3GetProcesoByPersona(sTDoc, sNDoc);
            // This family expects M3P nodes under RESPUESTA, unlike the RNM3 actions, which expect
            // M3P as the root.
            if (docRes.SelectSingleNode("/RESPUESTA/ERROR") == null && docRes.SelectNodes("/RESPUESTA/M3P").Count > 0)
            {
                M3P = M3P.cargarDesdeXML(docRes);

                // Only the M3P member of the loaded wrapper is sent, not the wrapper object.
                return Ok(M3P.M3P);
            }
            else
            {
                if (docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Consulta sin registro.");
                }
            }
        }

        [HttpGet]
        [Route("M3GetProcesoByIdDiarioCierre/{id_lorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult M3GetProcesoByIdDiarioCierre(string id_lorrinix)
        {
            Negocio.Proceso.RNProcesoM3 oRNProcesoM3 = new Negocio.Proceso.RNProcesoM3(id_lorrinix, "", "");

            XmlDocument docRes;
            ConvertJson T = new ConvertJson();
            M3.Models.Registro.M3ListProcesos M3P = new Models.Registro.M3ListProcesos();

            HttpRequest Request = HttpContext.Current.Request;
            string sIdDiario;
            sIdDiario = Request.Params["idDiario"];
            // The idDiario value goes straight to the business call; loading and the response
            // follow M3GetProcesoByPersona.
            docRes = oRNProcesoM3.M3GetProcesoByIdDiarioCierre(sIdDiario);
            if (docRes.SelectSingleNode("/RESPUESTA/ERROR") == null && docRes.SelectNodes("/RESPUESTA/M3P").Count > 0)
            {
                M3P = M3P.cargarDesdeXML(docRes);

                return Ok(M3P.M3P);
            }
            else
            {
                if (docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Consulta sin registro.");
                }
            }
        }

        [HttpGet]
        [Route("M3GetProcesosOffLine/{id_lorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult M3GetProcesosOffLine(string id_lorrinix)
        {
            Negocio.Proceso.RNProcesoM3 oRNProcesoM3 = new Negocio.Proceso.RNProcesoM3(id_lorrinix, "", "");

            XmlDocument docRes;
            ConvertJson T = new ConvertJson();
            M3.Models.Registro.M3ListProcesos M3P = new Models.Registro.M3ListProcesos();

            HttpRequest Request = HttpContext.Current.Request;
            DateTime FechaI, FechaF;
            // DateTime.Parse uses the current culture and throws on a missing or unreadable value.
            // The request then fails with an unhandled exception instead of a BadRequest, and the
            // business call is never reached.
            FechaI = DateTime.Parse(Request.Params["FechaI"]);
            FechaF = DateTime.Parse(Request.Params["FechaF"]);
            docRes = oRNProcesoM3.M3GetProcesosOffLine(FechaI, FechaF);
            // A 200 requires at least one M3P node under RESPUESTA; an empty date range gives the
            // 400 branch.
            if (docRes.SelectSingleNode("/RESPUESTA/ERROR") == null && docRes.SelectNodes("/RESPUESTA/M3P").Count > 0)
            {
                M3P = M3P.cargarDesdeXML(docRes);

                // As in the other list actions, only the M3P member of the wrapper is returned.
                return Ok(M3P.M3P);
            }
            else
            {
                if (docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(docRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Consulta sin registro.");
                }
            }
        }

    }
}
