/*
 * Takes an XML process definition from the "xml" property of a JSON body and turns it into a list
 * of MatrizProcesos entries through RNConfProcesos. It replies 200 with the list when the business
 * layer's error document reports code 0, and 400 otherwise. A second GET action answers only a
 * fixed text.
 */
using ServGenerales.Negocio;
using System.Web.Http;
using WE8Generales;
using System.Xml;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using ServGenerales.Negocio.Procesos;
using ServGenerales.Models.BPM;

namespace ServGenerales.Controllers.Procesos
{
    [RoutePrefix("ConfProcesos")]
    public class ConfProcesosController : ApiController
    {

        //Cargar xml y convertir a lista de procesos
        [HttpPost]
        [Route("ConvertXMLToEstruct/{idkatios}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult ConvertXMLToEstruct([FromUri] string idkatios, [FromBody] JObject jParams)
        {
            RNConfProcesos oRNConfProcesos = new RNConfProcesos();
            List<ServGenerales.Models.BPM.MatrizProcesos> oListMatrizProcesos;
            ConvertJson oConvertJson = new ConvertJson();

            string sxml = jParams["xml"].ToString();
            XmlDocument oXmlDocumentXML = new XmlDocument();
            // With no resolver, LoadXml does not fetch external DTDs or entities that the posted
            // XML refers to.
            oXmlDocumentXML.XmlResolver = null;
            XmlDocument oXmlDocumentError = new XmlDocument();

            // An empty xml value is rejected before parsing, since LoadXml cannot load a document
            // without a root element.
            if (sxml != "")
            {
                oXmlDocumentXML.LoadXml(sxml);
                oListMatrizProcesos = oRNConfProcesos.ConvertXMLToEstructGetList(oXmlDocumentXML, ref oXmlDocumentError);
                // Success needs /RESPUESTA/ERROR to exist with text exactly "0". A missing node or
                // a value such as "1" returns the whole error document as JSON with status 400.
                if (oXmlDocumentError.SelectSingleNode("/RESPUESTA/ERROR") != null && oXmlDocumentError.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                {                    
                    return Ok(oListMatrizProcesos);                    
                }
                else
                {
                    return BadRequest(oConvertJson.convertXMLToJson(oXmlDocumentError));
                }
            }
            else
            {
                return BadRequest("No hay informacion para procesar");
            }
        }        
        
        [HttpGet]
        [Route("test/{IdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string test(string IdLorrinix)
        {
            // The route id is ignored, so every call gets the same string back.
            return "Working";
        }
    }
}
