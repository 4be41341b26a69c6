/*
 * Exposes two POST endpoints under the FSDocumentos prefix that register documents for a client
 * key and the document type and number given in the JSON body. Both convert the whole body to XML
 * with a "Respuesta" root and work through an RNFiles instance built from the client key,
 * sTDocActivo and sNDocActivo. UpdateFileSystem walks each jsonDocs node itself and calls
 * FS_ProcesarDocumento once per document, collecting failed barcodes. update_file_system hands the
 * whole XML to RNFiles in one call. Both read the outcome from /RESPUESTA/ERROR, where "0" means
 * success.
 */
using Documentos.Models;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
using System.Net.Http;
using System.Web.Http;
using System.Web.UI;
using Documentos.Negocio;
using WE8Generales;
using Newtonsoft.Json;
using System.Xml;
using System.Net.Http.Headers;
using Trace;

namespace Documentos.Controllers
{
    [RoutePrefix("FSDocumentos")]
    public class FileSController : ApiController
    {
        /// <summary>
        /// Regresa Ok
        /// </summary>
        /// <param name="sIdLorrinix"></param>
        /// <returns></returns>
        [HttpPost]
        [Route("UpdateFileSystem/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult UpdateFileSystem([FromUri] string sIdLorrinix, [FromBody] JObject jsonParams)
        {
            // These two objects are created once and overwritten field by field on each loop pass,
            // so every FS_ProcesarDocumento call receives the same instances holding the current
            // document's values.
            FileSystem sFSStructure = new FileSystem();
            FileSDetalle sDocStructure = new FileSDetalle();
            XmlDocument xmldReq, xmldResp;
            XmlNodeList xnlDocuments;
            ConvertJson ConvertJson = new ConvertJson();
            string sTipoDoc, sNumDoc, sDocFecha, sDocUbiDesc, sDocCodebar;
            bool bEstatus = true;
            string sStringDocuments = "";

            try
            {
                //retrieving parameters from json
                sTipoDoc = jsonParams["sTDocActivo"].ToString();
                sNumDoc = jsonParams["sNDocActivo"].ToString();

                RNFiles RNFiles = new RNFiles(sIdLorrinix, sTipoDoc, sNumDoc);

                xmldReq = ConvertJson.convertJsonToXML(jsonParams.ToString(), "Respuesta"); // Nodo principal
                xnlDocuments = xmldReq.DocumentElement.SelectNodes("jsonDocs"); // Documentos

                // If no jsonDocs node is found, the loop is skipped and bEstatus stays true, so
                // the call returns Ok.
                if (!xnlDocuments.Count.Equals(0))
                {
                    foreach (XmlNode xnDoc in xnlDocuments)
                    {
                        sDocFecha = xnDoc.SelectSingleNode("docFecha").InnerText.Trim();
                        sDocUbiDesc = xnDoc.SelectSingleNode("docUbiDesc").InnerText.Trim();
                        sDocCodebar = xnDoc.SelectSingleNode("docCodebar").InnerText.Trim();

                        sFSStructure.Nombre = sDocCodebar;
                        // Characters 2 through 7 of the barcode become the product id, e.g.
                        // "AB123456XY" gives "123456". A barcode shorter than 8 characters throws,
                        // and the catch turns that into a BadRequest.
                        sFSStructure.IdProducto = sDocCodebar.Substring(2, 6);
                        sFSStructure.UbicFisica = sDocUbiDesc;
                        sFSStructure.Tipo = "ADMFILE";

                        // IdDetalle is set to 1 on every pass, so each document is sent with the
                        // same detail id.
                        sDocStructure.IdDetalle = 1;

                        // RNFiles was built once with the client key and document type and number,
                        // so all documents in the request share that context.
                        xmldResp = RNFiles.FS_ProcesarDocumento(sDocFecha, sFSStructure, sDocStructure, null);

                        // Any ERROR value other than "0" marks the document as failed, but the
                        // loop goes on with the rest. Failed barcodes are joined with trailing
                        // commas, e.g. "A1,B2,".
                        if (!xmldResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText.Equals("0"))
                        {
                            sStringDocuments += sDocCodebar + ",";
                            bEstatus = false;
                        }

                    }

                }
                
                if (bEstatus)
                    return Ok();
                else
                    return BadRequest("Error en peticion para registrar documentos: " + sStringDocuments);
            }
            catch (Exception e)
            {
                // Missing body keys, a missing docFecha, docUbiDesc or docCodebar node, or a
                // missing ERROR node all end here. Documents processed before the exception are
                // not undone by this method.
                return BadRequest("RTE en FileSController.UpdateFileSystem, " + e.Message);
            }
        }

        /// <summary>
        /// Regresa XML
        /// </summary>
        /// <param name="sIdLorrinix"></param>
        /// <returns></returns>
        [HttpPost]
        [Route("update_file_system/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult update_file_system([FromUri] string sIdLorrinix, [FromBody] JObject jsonParams)
        {
            XmlDocument xmldResponse, xmldRequest;

            ConvertJson ConvertJson = new ConvertJson();

            string sTipoDoc = jsonParams["sTDocActivo"].ToString();
            string sNumDoc = jsonParams["sNDocActivo"].ToString();
            // fecha_doc is read once from the top of the body, unlike UpdateFileSystem, which
            // reads docFecha per document. No try block surrounds this method, so a missing key
            // throws out of the action.
            string sDocFecha = jsonParams["fecha_doc"].ToString();

            RNFiles RNFiles = new RNFiles(sIdLorrinix, sTipoDoc, sNumDoc);

            xmldRequest = ConvertJson.convertJsonToXML(jsonParams.ToString(), "Respuesta");

            xmldResponse = RNFiles.update_file_system(xmldRequest, sDocFecha);
            
            // On failure, the DESCRIPCION text from the same response becomes the BadRequest
            // message.
            if (xmldResponse.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                return Ok();
            else
                return BadRequest(xmldResponse.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
        }
    }
}
