/*
 * Exposes HTTP endpoints under two route prefixes for generating reports, downloading files from
 * configured folders, uploading files and images, and exporting documents. Each action builds an
 * Negocio.RNDocumentos, RNExportar or RenveRex object keyed by the id taken from the route or
 * body, hands it the work, and turns the result into a string, JObject or Ok/BadRequest response.
 * Most business calls return an XmlDocument where /RESPUESTA/ERROR equal to "0" means success and
 * /RESPUESTA/DESCRIPCION carries the message. Download actions pass the requested path through
 * RNDocumentos.ComprobarRutaEnCarpeta with an appSettings base, then stream the file or send a
 * small error.txt attachment. Uploads read files and form fields straight from
 * HttpContext.Current.Request instead of bound parameters, so form field order and file field
 * names matter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.IO;
using System.Web;
using System.Text;
using System.Web.Http;
using System.Xml;
using System.Web.Script.Services;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;


namespace Documentos.Controllers
{
    /// <summary>
    /// All actions below are reached as "Documentos/&lt;route&gt;"; each one creates its business
    /// objects per request, so no state is shared between calls.
    /// </summary>
    [RoutePrefix("Documentos")]
    public class DocumentosController : ApiController
    {
        #region Genereacion de Formatos administrativos
        /// <summary>
        /// Llamado RestFull para generar diferentes archivos de impresión
        /// </summary>
        [HttpPost]
        [Route("generarArchivos")]
        public string generarArchivos([FromBody]JObject jParams)
        {
            // The freshly built ImpRep is replaced at once by the deserialized "rep" property; a
            // body without "rep" gives a null token and the ToObject call throws before any report
            // is built.
            PrisaDex.ImpRep impRep = new PrisaDex.ImpRep();
            impRep = jParams["rep"].ToObject<PrisaDex.ImpRep>();
            // The report generator is keyed by the IdKatios read from the request body itself, and
            // its string result is returned to the client unchanged.
            RenveRex.FRNKatios fRNKatios = new RenveRex.FRNKatios(impRep.IdKatios);
            string resp = fRNKatios.generarReporte(impRep);

            return resp;
        }
        #endregion
        #region FileSistem DownLoader
        [HttpGet]
        [Route("getFilexPath/{sPath}")]

        public HttpResponseMessage getFilexPath(string sPath)
        {

            // The route segment carries path separators in encoded form: '}' stands for ':', '{'
            // for '\' and '(' for '.', and double quotes are dropped; for example "C}{docs{a(pdf"
            // becomes "C:\docs\a.pdf".
            sPath = sPath.Replace("}", ":");
            sPath = sPath.Replace("{", "\\");
            sPath = sPath.Replace("(", ".");
            sPath = sPath.Replace("\"", "");
            // Only the value returned by ComprobarRutaEnCarpeta, checked against the "pathBase"
            // setting, is used from here on for the existence check and the read.
            sPath = Negocio.RNDocumentos.ComprobarRutaEnCarpeta(System.Configuration.ConfigurationManager.AppSettings["pathBase"], sPath);
            // The last element after splitting on backslashes becomes the download name, so
            // "C:\docs\a.pdf" is offered as "a.pdf".
            string[] arrPath = sPath.Split('\\');
            HttpResponseMessage result = new HttpResponseMessage(HttpStatusCode.OK);
            // The content type is set on the underlying ASP.NET response as well as on the
            // HttpResponseMessage content built below.
            HttpContext.Current.Response.ContentType = "application/octet-stream";

            // A missing file does not change the status code: the client still gets 200 and must
            // detect the error.txt attachment instead.
            if (File.Exists(sPath))
            {

                string sCD = "attachment; filename=" + arrPath[arrPath.Length - 1];
                HttpContext.Current.Response.AddHeader("Content-Disposition", sCD);
                // StreamContent takes the open file stream and disposes it when the response
                // content is disposed, so the stream is not closed here.
                result.Content = new StreamContent(File.OpenRead(sPath));
                result.Content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
                return result;
            }
            else
            {
                string sCD = "attachment; filename=error.txt";
                HttpContext.Current.Response.AddHeader("Content-Disposition", sCD);
                // The fallback body is the 14 ASCII bytes of "file not found", served with the
                // same octet-stream type as a real file.
                byte[] bytes = Encoding.ASCII.GetBytes("file not found");
                MemoryStream stream = new MemoryStream(bytes);
                result.Content = new StreamContent(stream);
                result.Content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
                return result;
            }
        }



        [HttpGet]
        [Route("getFileSync")]

        public HttpResponseMessage getFileSync()
        {
            HttpRequest httpRequest = HttpContext.Current.Request;
            // The path is built from the "SYNC" setting, "/Imagenes/", the idKatios parameter and
            // the path parameter; if either request parameter is missing, ToString on null throws.
            string path = System.Configuration.ConfigurationManager.AppSettings["SYNC"] + "/Imagenes/" + httpRequest.Params["idKatios"].ToString() + "/" + httpRequest.Params["path"].ToString();
            // The download name is taken before backslashes are normalized, so for path "a\b.jpg"
            // the name is "b.jpg", while a path using only forward slashes yields the whole
            // combined path as the name.
            string[] arrPath = path.Split('\\');
            // Backslashes become forward slashes so the path matches the forward-slash base passed
            // to ComprobarRutaEnCarpeta.
            path = path.Replace("\\", "/");
            path = Negocio.RNDocumentos.ComprobarRutaEnCarpeta(System.Configuration.ConfigurationManager.AppSettings["SYNC"] + "/Imagenes/", path);
            HttpResponseMessage result = new HttpResponseMessage(HttpStatusCode.OK);
            HttpContext.Current.Response.ContentType = "application/octet-stream";

            // As in getFilexPath, a missing file answers 200 with the error.txt attachment rather
            // than an error status.
            if (File.Exists(path))
            {

                string sCD = "attachment; filename=" + arrPath[arrPath.Length - 1];
                HttpContext.Current.Response.AddHeader("Content-Disposition", sCD);
                result.Content = new StreamContent(File.OpenRead(path));
                result.Content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
                return result;
            }
            else
            {
                string sCD = "attachment; filename=error.txt";
                HttpContext.Current.Response.AddHeader("Content-Disposition", sCD);
                byte[] bytes = Encoding.ASCII.GetBytes("file not found");
                MemoryStream stream = new MemoryStream(bytes);
                result.Content = new StreamContent(stream);
                result.Content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
                return result;
            }
        }


        [HttpGet]
        [Route("getReportesProducto/{sidKatios}/{sidPrstms}/{sForma}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public JObject getReportesProducto([FromUri]string sidKatios, [FromUri]string sidPrstms, [FromUri]string sForma)
        {
            // The business layer builds the report list for the given ids and form; the code below
            // only reshapes its "RESPUESTA.DOC" entry.
            JObject jRes = new JObject();
            Negocio.RNDocumentos rnDocumentos = new Negocio.RNDocumentos(sidKatios);
            jRes = rnDocumentos.getListaReportes(sidPrstms, sForma);
            // Each level is checked for null so a response without RESPUESTA or DOC is returned as
            // is.
            if(jRes["RESPUESTA"] != null)
            {
                if (jRes["RESPUESTA"]["DOC"] != null)
                {
                    // A single DOC comes back as an object while several come as an array;
                    // wrapping the lone object gives clients one shape, e.g. {"DOC":{...}} becomes
                    // {"DOC":[{...}]}.
                    if (jRes["RESPUESTA"]["DOC"].Type == JTokenType.Object)
                    {
                        JArray jDocs = new JArray();
                        jDocs.Add(jRes["RESPUESTA"]["DOC"]);
                        jRes["RESPUESTA"]["DOC"] = jDocs;
                    }
                }
            }
             
            return jRes;
        }

        /// <summary>
        /// Same route name as the segment version but taking "path" from the query string or form,
        /// with no character substitution applied before the folder check.
        /// </summary>
        [HttpGet]
        [Route("getFilexPath")]
        public HttpResponseMessage getFilePath()
        {
            HttpRequest httpRequest = HttpContext.Current.Request;
            // A request without a "path" parameter makes ToString throw before any file access.
            string path = Negocio.RNDocumentos.ComprobarRutaEnCarpeta(System.Configuration.ConfigurationManager.AppSettings["pathBase"], httpRequest.Params["path"].ToString());
            // The name shown to the client is the text after the last backslash of the checked
            // path.
            string[] arrPath = path.Split('\\');
            HttpResponseMessage result = new HttpResponseMessage(HttpStatusCode.OK);
            HttpContext.Current.Response.ContentType = "application/octet-stream";

            if (File.Exists(path))
            {

                string sCD = "attachment; filename=" + arrPath[arrPath.Length - 1];
                HttpContext.Current.Response.AddHeader("Content-Disposition", sCD);
                result.Content = new StreamContent(File.OpenRead(path));
                result.Content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
                return result;
            }
            else
            {
                string sCD = "attachment; filename=error.txt";
                HttpContext.Current.Response.AddHeader("Content-Disposition", sCD);
                byte[] bytes = Encoding.ASCII.GetBytes("file not found");
                MemoryStream stream = new MemoryStream(bytes);
                result.Content = new StreamContent(stream);
                result.Content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
                return result;
            }
        }





        [HttpPost]
        [Route("saveFileToSystemURLStorageAnalizandoImagen/{sIDKatios}/{sPathFile}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string saveFileToSystemURLStorageAnalizandoImagen([FromUri]string sIDKatios, [FromUri]string sPathFile)
        {
            // Files and the optional "ndoc" value come from the raw request; the route supplies
            // only the id and the destination path.
            HttpRequest httpRequest = HttpContext.Current.Request;
            Negocio.RNDocumentos rnDocumentos = new Negocio.RNDocumentos(sIDKatios);

            XmlDocument xmlDocumentResult;
            WE8Generales.ConvertJson convertJson = new WE8Generales.ConvertJson();
            string sRes = "";
            // The business call below is always asked to generate the QR for images handled by
            // this endpoint.
            bool bGenerarQR = true;
            string sIdDocTran = "";
            try
            {
                // "ndoc" is optional: when absent, ToString on null throws, the catch only logs
                // it, and sIdDocTran stays empty.
                sIdDocTran = httpRequest.Params["ndoc"].ToString();
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "saveFileToSystemURLStorageAnalizandoImagen", "Try:" + ex.Message);

            }


            // With no files the method returns an empty string.
            if (httpRequest.Files.Count > 0)
            {
                foreach (string file in httpRequest.Files)
                {
                    HttpPostedFile postedFile = httpRequest.Files[file];
                    // Each file is stored separately, but sRes is overwritten per file, so only
                    // the JSON of the last one is returned; a failed conversion leaves the
                    // previous value.
                    xmlDocumentResult = rnDocumentos.saveFileToSystemURLStorageAnalizandoImagen(postedFile, sIDKatios, sPathFile, bGenerarQR, sIdDocTran);
                    try
                    {
                        sRes = convertJson.convertToJson(xmlDocumentResult);
                    }
                    catch (Exception)
                    {

                    }
                }
            }
            return sRes;
        }

        [HttpPost]
        [Route("newImgPrd/{sIDKatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult newImgPrd(string sIDKatios)
        {
            HttpRequest httpRequest = HttpContext.Current.Request;
            Negocio.RNDocumentos rnDocumentos = new Negocio.RNDocumentos(sIDKatios);

            // Form fields are read by position, not by name, so the client must post them in the
            // expected order.
            System.Collections.Specialized.NameValueCollection arrData = httpRequest.Form;

            string path;
            // Positions 0 to 3 fill the first four arguments, 4 and 5 go to the eleventh and
            // thirteenth, and every other argument is null; fewer than six form fields make the
            // positional indexer throw.
            JObject jData = rnDocumentos.addImgToFileSystem(arrData[0], arrData[1], arrData[2], arrData[3], null, null, null, null, null, null, arrData[4], null, arrData[5]);

            // The business layer signals failure by adding an "Error" property; only without it
            // are the uploaded files written to disk.
            if (jData["Error"] == null)
            {
                try
                {
                    foreach (string file in httpRequest.Files)
                    {
                        HttpPostedFile postedFile = httpRequest.Files[file];
                        // The target path is built from the "@IdKatios", "@Path" and "@Nombre"
                        // values returned by addImgToFileSystem, so every posted file in the
                        // request is written to the same computed path.
                        path = rnDocumentos.GetPathSaveFileSYNC("Imagenes/" + jData["@IdKatios"].ToString() + "/" + jData["@Path"].ToString(), jData["@Nombre"].ToString());
                        postedFile.SaveAs(path);
                    }
                    return Ok(jData.ToString());
                }
                catch (Exception ex)
                {
                    // A save failure is recorded in the same "Error" property and falls through to
                    // the BadRequest below, which also serves business-layer errors.
                    jData["Error"] = ex.Message;

                }
            }


            return BadRequest(jData.ToString());
        }

        [HttpPost]
        [Route("UploadFileSolicitud/{sIDKatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string UploadFileSolicitud(string sIDKatios)
        {
            Trace.we7Trace.GetInstance.escribir(0, "UploadFileSolicitud", "Entro");
            HttpRequest httpRequest = HttpContext.Current.Request;
            PrisaDex.CFileSystem cFileSystem = new PrisaDex.CFileSystem();
            Trace.we7Trace.GetInstance.escribir(0, "UploadFileSolicitud", "Katios" + sIDKatios);
            RenveRex.FRNGenerales fRNGenerales;
            Negocio.RNDocumentos rnDocumentos = new Negocio.RNDocumentos(sIDKatios);
            fRNGenerales = new RenveRex.FRNGenerales(sIDKatios);

            XmlDocument xmlDocumentResult = new XmlDocument();
            XmlDocument xmlData = new XmlDocument();

            string sID;
            string sRes = "";
            WE8Generales.ConvertJson convertJson = new WE8Generales.ConvertJson();
            bool bUnificar = false;
            string sTipo = "1";
            // One timestamp down to milliseconds ("FFF" trims trailing zeros) is shared by every
            // file in this request and passed to each save call.
            string sGuid = System.DateTime.Now.ToString("yyyyMMddHHmmssFFF");
            try
            {

                if (httpRequest.Params["data"] != null)
                {
                    Trace.we7Trace.GetInstance.escribir(1, "UploadFileSolicitud", "Data " + httpRequest.Params["data"]);
                    // "unificar" is read only when "data" is present; a missing or unparsable
                    // value leaves bUnificar false.
                    bool.TryParse(httpRequest.Params["unificar"], out bUnificar);
                    // The JSON "data" field is turned into XML with a "Respuesta" root, which
                    // getFileSystemSolicitud uses to describe each file.
                    xmlData = convertJson.convertJsonToXML(httpRequest.Params["data"], "Respuesta");
                }

                Trace.we7Trace.GetInstance.escribir(1, "UploadFileSolicitud", "Files " + httpRequest.Files.Count);
                if (httpRequest.Files.Count > 0)
                {
                    foreach (string file in httpRequest.Files)
                    {
                        // Each file field name must contain an underscore followed by the id, e.g.
                        // "file_12" gives "12"; a name without '_' throws and the outer catch
                        // returns the messages gathered so far.
                        sID = file.Split('_')[1];
                        HttpPostedFile postedFile = httpRequest.Files[file];
                        cFileSystem = rnDocumentos.getFileSystemSolicitud(xmlData, sID);
                        cFileSystem.NombreOriginal = postedFile.FileName;
                        sTipo = cFileSystem.TipoArchivo;
                        // A single uploaded file is never unified, whatever the client sent.
                        if (httpRequest.Files.Count == 1)
                        {
                            bUnificar = false;
                        }
                        Trace.we7Trace.GetInstance.escribir(1, "UploadFileSolicitud", "Save File " + cFileSystem.TipoArchivo + " Unificar:" + bUnificar.ToString() + sGuid);
                        xmlDocumentResult = fRNGenerales.saveFileToSystem(postedFile, cFileSystem, sIDKatios, cFileSystem.TipoArchivo, bUnificar, sGuid);
                        // Success keeps an earlier error text: a first failed file gives "Error en
                        // archivoA  - " and later successes leave that text in place.
                        if (xmlDocumentResult.SelectSingleNode("/RESPUESTA/ERROR") != null && xmlDocumentResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                        {
                            sRes = sRes.Contains("Error en archivo") ? sRes : "Documento guardado";
                        }
                        else
                        {
                            sRes = sRes + "Error en archivo" + cFileSystem.Nombre + "  - ";
                        }

                    }

                    // After the loop only the last file's type, cFileSystem and result are used;
                    // unification runs when that type is "1" or "true" (any case) and unificar is
                    // still set.
                    if ((sTipo.Equals("1") || sTipo.ToUpper().Equals("TRUE")) && bUnificar)
                    {
                        if (xmlDocumentResult.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null && xmlDocumentResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText != "")
                        {
                            // The DESCRIPCION of the last save is handed to
                            // saveFileToSystemUnificado only when that save reported ERROR "0".
                            if (xmlDocumentResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                            {
                                xmlDocumentResult = fRNGenerales.saveFileToSystemUnificado(cFileSystem, sIDKatios, xmlDocumentResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                            }
                        }
                    }

                    // The final message is decided from the last result, which may be the unified
                    // one; with two files both saved it reads "Documento guardado " plus the last
                    // file's name.
                    if (xmlDocumentResult.SelectSingleNode("/RESPUESTA/ERROR") != null && xmlDocumentResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                    {
                        sRes = sRes.Contains("Error en archivo") ? sRes : "Documento guardado " + cFileSystem.Nombre;
                    }
                    else
                    {
                        sRes = sRes + "Error en archivo" + cFileSystem.Nombre + "  - ";
                    }
                }

            }
            catch (Exception ex)
            {
                // Any exception is only logged; the client receives whatever messages were built
                // before it.
                Trace.we7Trace.GetInstance.escribir(0, "UploadFileSolicitud", "Try:" + ex.Message);
            }
            Trace.we7Trace.GetInstance.escribir(0, "UploadFileSolicitud", "salio");
            return sRes;
        }

        [HttpPost]
        [Route("UploadFilePQR/{sIDKatios}/{sID}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string UploadFilePQR(string sIDKatios, string sID)
        {
            HttpRequest httpRequest = HttpContext.Current.Request;
            PrisaDex.CFileSystem cFileSystem;
            RenveRex.FRNGenerales fRNGenerales = new RenveRex.FRNGenerales(sIDKatios);
            Negocio.RNDocumentos rnDocumentos = new Negocio.RNDocumentos(sIDKatios);
            XmlDocument xmlDocumentResult;
            string sRes = "";

            if (httpRequest.Files.Count > 0)
            {
                foreach (string file in httpRequest.Files)
                {
                    HttpPostedFile postedFile = httpRequest.Files[file];

                    // Each file gets its storage description from the process id with type "PQR",
                    // then its name is replaced by the uploaded file name.
                    cFileSystem = rnDocumentos.getFileSystemProceso(sID, "PQR");
                    cFileSystem.Nombre = postedFile.FileName;
                    cFileSystem.NombreOriginal = postedFile.FileName;
                    // PQR files are saved with type "FALSE", no unification and an empty group id.
                    xmlDocumentResult = fRNGenerales.saveFileToSystem(postedFile, cFileSystem, sIDKatios, "FALSE", false, "");
                    if (xmlDocumentResult.SelectSingleNode("/RESPUESTA/ERROR") != null && xmlDocumentResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                    {
                        // The result keeps the first recorded error text; without errors it names
                        // the last saved file, and with no files it is empty.
                        sRes = sRes.Contains("Error en archivo") ? sRes : "Documento guardado " + cFileSystem.Nombre;
                    }
                    else
                    {
                        sRes = sRes + "Error en archivo" + cFileSystem.Nombre + "  - ";
                    }
                }
            }


            return sRes;
        }
        #endregion

        #region Nuevo Core PMAS
        [HttpPost]
        [Route("generate_xlsx/{sIDKatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult generate_xlsx([FromUri] string sIDKatios, [FromBody]JObject jParams)
        {
            // The whole JSON body is passed on as text for the business layer to parse.
            string sData = jParams.ToString();
            XmlDocument xmlResult;
            Negocio.RNDocumentos rNDocumentos = new Negocio.RNDocumentos(sIDKatios);

            xmlResult = rNDocumentos.generate_xlsx(sData);
            // The XPath has no leading slash but is evaluated from the document node, so it still
            // matches the RESPUESTA root.
            if (xmlResult.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                // On success the text of LISTA is returned as the response body.
                return Ok(xmlResult.SelectSingleNode("RESPUESTA/LISTA").InnerText);
            }
            else
            {
                return BadRequest(xmlResult.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
            }
        }
        #endregion
        #region Funcionalidades para Core Control Documental
        #region UploadFiles
        #region Archivos a Core

        [HttpPost]
        [Route("upload_fileTestV2/{sIdkatios}")]
        public string upload_fileTestV2([FromUri] string sIdkatios)
        {
            string respuesta;
            HttpContext httpRequest = HttpContext.Current;

            Negocio.RNDocumentos rNDocumentos = new Negocio.RNDocumentos(sIdkatios);
            // Without any uploaded file the endpoint returns a plain error text instead of calling
            // the business layer.
            if (httpRequest.Request.Files.Count < 1)
            {
                return "Error: No se logró identificar un archivo";
            }
            else
            {
                // The business result is serialized to a JSON string and then returned as a
                // string, so the client receives JSON text inside a JSON string.
                respuesta = JsonConvert.SerializeObject(rNDocumentos.UploadPrstmsCCDoc(httpRequest));
                return respuesta;
            }
        }

        [HttpPost]
        [Route("upload_fileTest/{sIDKatios}")]
        public JObject upload_fileTest([FromUri] string sIDKatios)
        {
            HttpContext httpRequest = HttpContext.Current;
            XmlDocument xmlResult;
            JObject result = new JObject();
            WE8Generales.AdminXml adminXml = new WE8Generales.AdminXml();
            try
            {
                Trace.we7Trace.GetInstance.escribir(1, "UploadDocumentoToFolderSYNC", "Entro " );
                string saveLocation;
                string fileName;
                // This default answer remains when no file with content is posted.
                xmlResult = adminXml.ArmarRtaErrorV2("1002", "No hubo información para cargar");
                foreach (string file in httpRequest.Request.Files)
                {
                    HttpPostedFile img = httpRequest.Request.Files[file];
                    if (img != null && img.ContentLength > 0)
                    {

                        Trace.we7Trace.GetInstance.escribir(1, "UploadDocumentoToFolderSYNC", "Existe img" );
                        // Only .jpg and .png are accepted, compared after lower-casing, so
                        // "PHOTO.JPG" passes.
                        IList<string> AllowedFileExtensions = new List<string> { ".jpg", ".png"};
                        fileName = img.FileName;
                        // A file name without a dot makes LastIndexOf return -1 and Substring
                        // throw, which the catch turns into code "1003".
                        var ext = fileName.Substring(img.FileName.LastIndexOf('.'));
                        var extension = ext.ToLower();
                        if (!AllowedFileExtensions.Contains(extension))
                        {

                            xmlResult = adminXml.ArmarRtaErrorV2("1001", "La extension no es permitida, para el archivo: " + fileName);
                        }
                        else
                        {
                            // The stored name is a timestamp to the second with a 12-hour "hh"
                            // hour and always ends in ".jpg", even for a .png upload.
                            saveLocation = System.Configuration.ConfigurationManager.AppSettings["pathBase"] + "\\Test\\" + System.DateTime.Now.ToString("yyyyMMddhhmmss") + ".jpg";
                            img.SaveAs(saveLocation);
                            Trace.we7Trace.GetInstance.escribir(1, "UploadDocumentoToFolderSYNC", "PATH:" + saveLocation);
                            xmlResult = adminXml.ArmarRtaErrorV2("0", "PATH:" + saveLocation);
                        }
                    }
                }
            }
            catch
            {
                xmlResult = adminXml.ArmarRtaErrorV2("1003", "Error no controlado");
            } 
            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                result["Error"] = xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText;
            }
            else
            {
                result["Message"] = xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText;
            }
            return result;
        }

        [HttpPost]
        [Route("upload_file/{sIDKatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult upload_fileToSync([FromUri]string sIDKatios)
        {

            HttpRequest httpRequest = HttpContext.Current.Request;
            Negocio.RNDocumentos rNDocumentos = new Negocio.RNDocumentos(sIDKatios);
            XmlDocument xmlResult;
            // The first form field carries the upload description; a request with no form fields
            // throws here.
            string sData = httpRequest.Form[0];
            xmlResult = rNDocumentos.UploadDocumentoToFolderSYNC(httpRequest, sData);

            // On success the response is 200 with an empty body; only failures carry DESCRIPCION.
            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else
            {
                return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }

        [HttpPost]
        [Route("uploadFileCRUD/{sIDKatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult uploadfileCrud([FromUri]string sIDKatios)
        {

            HttpRequest httpRequest = HttpContext.Current.Request;
            Negocio.RNDocumentos rNDocumentos = new Negocio.RNDocumentos(sIDKatios);
            JObject jResult = new JObject();
            // As with upload_file, the description is the first form field and the files stay on
            // the request handed to the business layer.
            string sData = httpRequest.Form[0];
            jResult = rNDocumentos.uploadfileCrud(httpRequest, sData);

            // Presence of an "Error" property, not its value, decides between BadRequest and
            // returning the whole JObject.
            if (jResult["Error"] != null)
                return BadRequest(jResult["Error"].ToString());
            else
                return Ok(jResult);
        }

        #endregion
        #region Archivos a Core SC3
        [HttpPost]
        [Route("upload_file_to_path_base/{idkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult upload_file_to_path_base([FromUri] string idkatios)
        {

            HttpRequest httpRequest = HttpContext.Current.Request;
            Negocio.RNDocumentos rNDocumentos = new Negocio.RNDocumentos(idkatios);
            XmlDocument xmlResult;
            // The first form field describes the upload and the files stay on the request passed
            // along.
            string sData = httpRequest.Form[0];
            xmlResult = rNDocumentos.UploadDocumentoToPathBase(httpRequest, sData);

            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                // Unlike upload_file, success returns the DESCRIPCION text to the client.
                return Ok(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }

        [HttpGet]
        [Route("getDocsSign/{idkatios}/{NoDoc}")]
        public string getDocsSign(string idkatios, string NoDoc)
        {
            Negocio.RNDocumentos r = new Negocio.RNDocumentos(idkatios);
            XmlDocument xml = r.getFirmasDocumentos(NoDoc);
            // SerializeXmlNode writes XML attributes as "@name" properties; the Replace then
            // removes every "@" in the whole text, including any inside values, so {"@id":"1"}
            // becomes {"id":"1"}.
            string jResult = JsonConvert.SerializeXmlNode(xml);
            jResult = jResult.Replace("@", "");
            return jResult;
        }

        [HttpGet]
        [Route("getDocsSignv2/{idkatios}/{NoDoc}")]
        public JObject getDocsSignv2(string idkatios, string NoDoc)
        {
            Negocio.RNDocumentos r = new Negocio.RNDocumentos(idkatios);
            JObject jResult = new JObject();
            // The v2 business call already yields a JObject, so no XML conversion or "@" removal
            // is applied.
            jResult = r.getFirmasDocumentosv2(NoDoc);
            return jResult;
        }

        #endregion
        #endregion
        #region getZip
        [HttpGet]
        [Route("get_zip_from_path/{idkatios}")]
        public HttpResponseMessage get_zip_from_path(string idkatios)
        {
            HttpRequest httpRequest = HttpContext.Current.Request;
            // "path_file" comes from the query string or form and is checked against the
            // "pathBase" setting; a missing parameter throws on ToString.
            string path = Negocio.RNDocumentos.ComprobarRutaEnCarpeta(System.Configuration.ConfigurationManager.AppSettings["pathBase"], httpRequest.Params["path_file"].ToString());
            // The whole file is loaded into memory, and a missing file throws instead of producing
            // the error.txt answer used by the other downloads.
            Byte[] bytes = System.IO.File.ReadAllBytes(path);
            MemoryStream memStream = new MemoryStream(bytes);
            HttpResponseMessage result = Request.CreateResponse(HttpStatusCode.OK);
            result.Content = new StreamContent(memStream);
            result.Content.Headers.ContentDisposition = new ContentDispositionHeaderValue("attachment");
            // The download name is always "Descarga.zip", whatever file was read.
            result.Content.Headers.ContentDisposition.FileName = "Descarga.zip";
            result.Content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
            return result;
        }
        #endregion
        #region uploadImagenesProductos

        [HttpPost]
        [Route("uploadImagenesProductos/{idkatios}")]
        public IHttpActionResult uploadImagenesProductos([FromUri]string idkatios)
        {


            HttpRequest httpRequest = HttpContext.Current.Request;
            Negocio.RNDocumentos rNDocumentos = new Negocio.RNDocumentos(idkatios);
            XmlDocument xmlResult;
            // The whole request, with its files and form fields, is handed to the business layer,
            // which produces the standard RESPUESTA result.
            xmlResult = rNDocumentos.uploadImagenesProductos(httpRequest);

            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }

        #endregion

        #region procesarImagenesProductos
        [HttpPost]
        [Route("procesarImagenesPorBorrar/{idkatios}")]
        public IHttpActionResult procesarImagenesPorBorrar([FromUri]string idkatios, [FromBody]JObject data)
        {


            HttpRequest httpRequest = HttpContext.Current.Request;
            Negocio.RNDocumentos rNDocumentos = new Negocio.RNDocumentos(idkatios);
            XmlDocument xmlResult;
            // The JSON body is passed unchanged; success answers 200 with no body and failure
            // returns DESCRIPCION.
            xmlResult = rNDocumentos.procesarImagenesPorBorrar(data);

            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else
            {
                return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }

        [HttpPost]
        [Route("procesarImagenesPorOrdenar/{idkatios}")]
        public IHttpActionResult procesarImagenesPorOrdenar([FromUri]string idkatios, [FromBody]JObject data)
        {
            HttpRequest httpRequest = HttpContext.Current.Request;
            Negocio.RNDocumentos rNDocumentos = new Negocio.RNDocumentos(idkatios);
            XmlDocument xmlResult;
            // Same flow as procesarImagenesPorBorrar, but the body is treated as an ordering
            // request.
            xmlResult = rNDocumentos.procesarImagenesPorOrdenar(data);

            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else
            {
                return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }
        #endregion
        #endregion
    }

    /// <summary>
    /// Export actions live under "ExportarDocumentos" and read the id from the JSON body instead of
    /// the route.
    /// </summary>
    [RoutePrefix("ExportarDocumentos")]
    public class ExportarDocumentosController : ApiController
    {
        [HttpPost]
        [Route("exportarArchivo")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult exportarArchivo([FromBody]JObject jParams)
        {
            string sData = jParams.ToString();

            // A body without "idKatios" makes ToString throw before the exporter is built.
            Negocio.RNExportar ExportarDocumentos = new Negocio.RNExportar(jParams["idKatios"].ToString());
            XmlDocument xmlResult;
            xmlResult = ExportarDocumentos.exportarArchivo(jParams);

            // ERROR "0" returns the XmlDocument itself for the response formatter to serialize;
            // anything else returns the DESCRIPCION text.
            if (xmlResult.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok(xmlResult);
            }
            else
            {
                return BadRequest(xmlResult.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
            }

        }

        [HttpPost]
        [Route("exportarCarpetaxSolicitud")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult exportarCarpetaxSolicitud([FromBody]JObject jParams)
        {
            string sData = jParams.ToString();

            Negocio.RNExportar ExportarDocumentos = new Negocio.RNExportar(jParams["idKatios"].ToString());
            WE8Generales.ConvertJson convertJ = new WE8Generales.ConvertJson();
            XmlDocument xmlResult;
            // The full JSON body goes to the exporter, which answers with the standard RESPUESTA
            // XML.
            xmlResult = ExportarDocumentos.exportarCarpetaxSolicitud(jParams);

            if (xmlResult.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                // The converted JSON is turned into text and parsed back into a JObject so it is
                // sent as an object, while on failure the same JSON is sent as a plain message
                // string.
                return Ok(JObject.Parse(convertJ.convertXMLToJson(xmlResult).ToString()));
            }
            else
            {
                return BadRequest(convertJ.convertXMLToJson(xmlResult).ToString());
            }

        }
    }
}
