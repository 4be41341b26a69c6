/*
 * Exposes endpoints under the BPM prefix. Each builds an RNBPM for the idLorrinix route segment,
 * reads its other arguments from the current HttpRequest values or from the body, calls one RNBPM
 * method and maps the reply to Ok or BadRequest. Most replies are XmlDocuments with a RESPUESTA
 * root, but the actions read them differently: some compare ERROR text with "0", some treat any
 * ERROR node as failure, and one returns a typed list parsed from the XML. The class has no
 * fields, so nothing carries over between requests.
 */
using System;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Web.Http.Results;
using System.Web.Script.Services;
using System.Xml;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ServGenerales.Models;
using ServGenerales.Models.BPM;
using ServGenerales.Negocio;
using WE8Generales;

namespace ServGenerales.Controllers
{
    [RoutePrefix("BPM")]
    public class BPMController : ApiController
    {
        [HttpGet]
        [Route("get_estado_destino_m3proceso/{idLorrinix}")]
        public IHttpActionResult get_estado_destino_m3proceso([FromUri] String idLorrinix)
        {
            System.Xml.XmlDocument XMLretorno;
            string jsonRetorno;
            HttpRequest httpRequest = HttpContext.Current.Request;
            ConvertJson convertjson;

            RNBPM objRNBPM = new RNBPM(idLorrinix);

            // HttpRequest.Params merges query string, form, cookies and server variables. Both
            // id_m3 and id_proceso must be present, because ToString is called on the lookup
            // result before RNBPM is reached.
            string sIdm3 = httpRequest.Params["id_m3"].ToString();
            string sIdProceso = httpRequest.Params["id_proceso"].ToString();

            XMLretorno = objRNBPM.get_estado_destino_m3proceso(sIdm3, sIdProceso);

            // A null reply from RNBPM becomes a 400 with no message. Otherwise the XML goes
            // through convertToJson rather than the convertXMLToJson used by the other actions.
            if (XMLretorno != null)
            {
                convertjson = new ConvertJson();
                jsonRetorno = convertjson.convertToJson(XMLretorno);

                return Ok(jsonRetorno);
            }
            else
            {
                return BadRequest();
            }

        }

        [HttpGet]
        [Route("getEstadoDestinoByIdM3/{idLorrinix}")]
        public IHttpActionResult getEstadoDestinoByIdM3(string idLorrinix)
        {
            RNBPM objRNBPM = new RNBPM(idLorrinix);
            HttpRequest httpRequest = HttpContext.Current.Request;
            // These values are read without ToString, so a missing key is passed on to RNBPM as
            // null instead of failing here.
            string idProceso = httpRequest.Params["idProceso"];
            string idM3 = httpRequest.Params["idM3"];
            string perfil = httpRequest.Params["perfil"];
            ConvertJson jsonConvert = new ConvertJson();

            try
            {
                XmlDocument xDoc = objRNBPM.getEstadoDestinoByIdM3(idProceso, idM3, perfil);
                
                // Failure needs both an ERROR node and text other than "0". A reply with no ERROR
                // node, or with ERROR "0", is converted and returned as success.
                if (xDoc.SelectSingleNode("/RESPUESTA/ERROR") != null)
                {
                    if (xDoc.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                    {
                        return BadRequest(xDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                    }
                }
                return Ok(jsonConvert.convertXMLToJson(xDoc));
                
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }


        [HttpGet]
        [Route("get_TActividadesProcesos/{idLorrinix}")]
        public IHttpActionResult get_TActividadesProcesos([FromUri] String idLorrinix)
        {
            System.Xml.XmlDocument XMLretorno;
            HttpRequest httpRequest = HttpContext.Current.Request;
            RNBPM objRNBPM = new RNBPM(idLorrinix);


            XMLretorno = objRNBPM.get_TActividadesProcesos();
            // Here an ERROR node means failure whatever its text. The paths have no leading slash,
            // so they are resolved from the document node and still match a RESPUESTA root.
            if (XMLretorno.SelectSingleNode("RESPUESTA/ERROR") != null)
            {
                if (XMLretorno.SelectSingleNode("RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(XMLretorno.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error no especifico. Validar trace");
                }
            }
            else if (XMLretorno.SelectSingleNode("RESPUESTA/TActividadesProcesos") != null)
            {
                ListTActividadesProcesos resultado = new ListTActividadesProcesos();
                // cargarDesdeXML returns the list that is sent; the instance created above is only
                // used to make the call.
                resultado = resultado.cargarDesdeXML(XMLretorno);
                return Ok(resultado);
            }
            else
            {
                return BadRequest("No hay informacion.");
            }

        }


        [HttpPost]
        [Route("crearActividadProceso/{idLorrinix}")]
        public IHttpActionResult crearActividadProceso([FromUri] String idLorrinix, [FromBody] M3TActividadesProcesos m3TActividadProceso)
        {
            try
            {
                RNBPM objRNBPM = new RNBPM(idLorrinix);
                XmlDocument xDoc;
                ConvertJson jsonConvert = new ConvertJson();

                xDoc = objRNBPM.crearActividadProceso(m3TActividadProceso);

                // This compares the ERROR text with "0" without first checking that the node
                // exists, so the reply is expected to contain ERROR.
                if (xDoc.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                {
                    return BadRequest(xDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }

                return Ok(jsonConvert.convertXMLToJson(xDoc));
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }

        [HttpPost]
        [Route("auCtivoXFondo/{idLorrinix}")]
        public IHttpActionResult auCtivoXFondo([FromUri] String idLorrinix, [FromBody] CtivosXFondo oCtivosXFondo)
        {
            try
            {
                RNBPM objRNBPM = new RNBPM(idLorrinix);
                XmlDocument xDoc;
                ConvertJson jsonConvert = new ConvertJson();

                xDoc = objRNBPM.auCtivoXFondo(oCtivosXFondo);

                // In auCtivoXFondo and auTrx the mere presence of an ERROR node, even one holding
                // "0", counts as failure. A successful reply therefore carries no ERROR node.
                if (xDoc.SelectSingleNode("/RESPUESTA/ERROR") != null)
                {
                    return BadRequest(xDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }

                return Ok(jsonConvert.convertXMLToJson(xDoc));
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }

        [HttpPost]
        [Route("auTrx/{idLorrinix}")]
        public IHttpActionResult auTrx([FromUri] String idLorrinix, [FromBody] Trx oTrx)
        {
            try
            {
                RNBPM objRNBPM = new RNBPM(idLorrinix);
                XmlDocument xDoc;
                ConvertJson jsonConvert = new ConvertJson();

                xDoc = objRNBPM.auTrx(oTrx);

                if (xDoc.SelectSingleNode("/RESPUESTA/ERROR") != null)
                {
                    return BadRequest(xDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }

                return Ok(jsonConvert.convertXMLToJson(xDoc));
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }

        [HttpGet]
        [Route("get_M3TActividadesProcesosByIdProceso/{idLorrinix}")]
        public IHttpActionResult get_M3TActividadesProcesosByIdProceso([FromUri] String idLorrinix)
        {
            
            HttpRequest httpRequest = HttpContext.Current.Request;
            RNBPM objRNBPM = new RNBPM(idLorrinix);
            M3TActividadesProcesos listaRetornar;
            // idProceso is a required request value for this lookup.
            string sIdProceso = httpRequest.Params["idProceso"].ToString();

            listaRetornar = objRNBPM.get_M3TActividadesProcesosByIdProceso(sIdProceso);

            // Only a null from RNBPM signals that no data exists; any returned object is
            // serialised by Web API as it stands.
            if (listaRetornar != null)
            {
                return Ok(listaRetornar);
            }
            else
            {
                return BadRequest("No hay informacion.");
            }

        }

        /// <summary>
        /// The route segment is spelled getTrackingProces, so clients must call that path and not
        /// the method name.
        /// </summary>
        [HttpGet]
        [Route("getTrackingProces/{idLorrinix}")]
        public IHttpActionResult getTrackingProceso(string idLorrinix)
        {
            HttpRequest httpRequest = HttpContext.Current.Request;
            RNBPM objRNBPM = new RNBPM(idLorrinix);
            // Both idProceso and ctivo must be present in the request values.
            string idProceso = httpRequest.Params["idProceso"].ToString();
            string ctivo = httpRequest.Params["ctivo"].ToString();

            JObject retorno = new JObject();
            retorno = objRNBPM.getTrackingProceso(idProceso,ctivo);

            // RNBPM reports failure as an "Error" property, and its value becomes the 400 message.
            // Otherwise the whole JObject is returned.
            if (retorno["Error"] != null)
                return BadRequest(retorno["Error"].ToString());
            else
                return Ok(retorno);
        }
    }
}
