/*
 * Web API controller under the FrmPdfSign prefix for the document form and signing flow: querying,
 * creating, updating and validating documents, producing edit and sign links, sending, validating
 * and rejecting one-time codes, signing the PDF and certificates, and restarting a form. Each
 * routed action builds a new RNFrmPdfSign from the client key in the route and the caller address
 * from getIp, then delegates to one of its methods and reshapes the result. A Respuesta object is
 * serialized into a JObject, an XmlDocument is loaded into a JSonResponse or converted to JSON,
 * and a JSON string is parsed directly. No state is kept between requests.
 */
using Documentos.Negocio;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ServGenerales.Models;
using System;
using System.Linq;
using System.Net.Http;
using System.Web.Http;
using System.Xml;
using Documentos.Models;

namespace Documentos.Controllers
{
    [RoutePrefix("FrmPdfSign")]
    public class FrmPdfSignController : ApiController
    {
        /// <summary>
        /// Return an response Archivo
        /// </summary>
        /// <param name="sIdkatios"></param>
        /// <param name="sIdDoc"></param>
        /// <param name="sNoDoc"></param>
        /// <returns></returns>
        [HttpGet]
        [Route("queryDoc/{sIdkatios}/{sIdDoc}/{sNoDoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult queryDoc(String sIdkatios, String sIdDoc, String sNoDoc)
        {
            RNFrmPdfSign Fd;
            WE8Generales.ConvertJson CJson = new WE8Generales.ConvertJson();
            JObject jresp = new JObject();
            // queryDoc receives null for its last three arguments, so only the document type and
            // number from the route drive the lookup.
            Fd = new RNFrmPdfSign(sIdkatios, getIp());
            Respuesta Resp = new Respuesta();
            Resp = Fd.queryDoc(sIdDoc, sNoDoc, null, null, null);
            // Round-tripping Respuesta through JsonConvert and JObject.Parse makes the body the
            // JSON shape of Respuesta's public members. The Indented formatting is lost once
            // parsed, because Ok serializes the JObject again.
            jresp = JObject.Parse(JsonConvert.SerializeObject(Resp, Newtonsoft.Json.Formatting.Indented));
            return Ok(jresp);
        }

        /// <summary>
        ///  Da de alta un documento en el request
        ///  y regresa su informacion.
        /// </summary>
        /// <param name="sIdkatios">Lorrinix del cliente</param>
        /// <param name="sIdDoc">tipo de documento</param>
        /// <param name="sNoDoc">numero de documento</param>
        /// <returns></returns>
        [HttpGet]
        [Route("addDoc/{sIdkatios}/{sIdDoc}/{sNoDoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult addDoc(String sIdkatios, String sIdDoc, String sNoDoc)
        {
            RNFrmPdfSign Fd;
            WE8Generales.ConvertJson CJson = new WE8Generales.ConvertJson();
            JObject jresp = new JObject();
            Respuesta Resp = new Respuesta();
            Fd = new RNFrmPdfSign(sIdkatios, getIp());
            // addDoc is reached by a GET with the same three route values as queryDoc. Repeating
            // the request calls addDoc again, and the outcome of a duplicate is decided inside
            // RNFrmPdfSign.
            Resp = Fd.addDoc(sIdDoc, sNoDoc, null, null);
            jresp = JObject.Parse(JsonConvert.SerializeObject(Resp, Newtonsoft.Json.Formatting.Indented));
            return Ok(jresp);
        }

        /// <summary>
        /// Regresa el resultado de la actualizacion de un documento.
        /// </summary>
        /// <param name="sIdkatios">Lorrinix obtenido</param>
        /// <param name="sIdDoc">Tipo de Documento</param>
        /// <param name="sNoDoc">Numero de documento</param>
        /// <param name="jParams">objeto json con los datos a editar</param>
        /// <returns></returns>
        [HttpPost]
        [Route("udpDoc/{sIdkatios}/{sIdDoc}/{sNoDoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult udpDoc([FromUri] String sIdkatios, [FromUri] String sIdDoc, [FromUri] String sNoDoc, [FromBody] JObject jParams)
        {
            RNFrmPdfSign Fd;
            String Email = "";
            Respuesta Resp = new Respuesta();
            System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
            WE8Generales.ConvertJson CJson = new WE8Generales.ConvertJson();
            JObject jresp = new JObject();

            Fd = new RNFrmPdfSign(sIdkatios, getIp());
            
            // The whole JSON body is serialized to one string and passed as Email, so the business
            // layer receives the full text rather than a single field.
            Email = jParams.ToString();
            // Resp.Codigo decides the next step: 0 triggers the digital-documents update below,
            // and any other value skips it.
            Resp = Fd.udpDoc(sIdDoc, sNoDoc, Email,null,null,false, "");
            //Actualizar datos digitales
            if (Resp.Codigo == 0)
            {
                // Called with false and the same body text. Its XmlDocument result is not placed
                // in the response, so the client only sees udpDoc's Respuesta.
                xmlDoc = Fd.ActualizarDocumentosDigitales(sNoDoc, false, Email, sIdDoc, null, null, null);
            }

            jresp = JObject.Parse(JsonConvert.SerializeObject(Resp, Newtonsoft.Json.Formatting.Indented));
            return Ok(jresp);
        }

        /// <summary>
        /// Regresa el resultado de la actualizacion de un documento.
        /// </summary>
        /// <param name="sIdkatios">Lorrinix obtenido</param>
        /// <param name="sNoDoc">Numero de documento</param>
        /// <returns></returns>
        [HttpPost]
        [Route("ActualizarDocumentosDigitales/{sIdkatios}/{sNoDoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult ActualizarDocumentosDigitales([FromUri] String sIdkatios, [FromUri] String sNoDoc)
        {
            RNFrmPdfSign Fd;
            String Email = "";
            Respuesta Resp = new Respuesta();
            System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
            WE8Generales.ConvertJson CJson = new WE8Generales.ConvertJson();
            JObject jresp = new JObject();

            Fd = new RNFrmPdfSign(sIdkatios, getIp());
            
            // Here the second argument is true and the email, document type and remaining values
            // are null, unlike udpDoc, which passes false with the body text and document type.
            xmlDoc = Fd.ActualizarDocumentosDigitales(sNoDoc, true, null, null, null, null, null);
            JSonResponse jsRespJson = new JSonResponse();
            // getRespuestafromXML fills the JSonResponse from the returned XmlDocument, and that
            // object is what Ok serializes.
            jsRespJson.getRespuestafromXML(xmlDoc);

            return Ok(jsRespJson);
        }

        /// <summary>
        /// Regresa el resultado de la actualizacion de un documento.
        /// </summary>
        /// <param name="sIdkatios">Lorrinix obtenido</param>
        /// <param name="sIdDoc">Tipo de Documento</param>
        /// <param name="sNoDoc">Numero de documento</param>
        /// <param name="jParams">objeto json con los datos a editar</param>
        /// <returns></returns>
        [HttpPost]
        [Route("validacionDoc/{sIdkatios}/{sIdDoc}/{sNoDoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult validacionDoc([FromUri] String sIdkatios, [FromUri] String sIdDoc, [FromUri] String sNoDoc, [FromBody] JObject jParams)
        {
            RNFrmPdfSign Fd;
            String Email = "";
            Respuesta Resp = new Respuesta();
            System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
            WE8Generales.ConvertJson CJson = new WE8Generales.ConvertJson();
            JObject jresp = new JObject();

            Fd = new RNFrmPdfSign(sIdkatios, getIp());

            Email = jParams.ToString();
            // validacionDoc gets the full body text as its third argument and returns a Respuesta,
            // serialized the same way as in queryDoc.
            Resp = Fd.validacionDoc(sIdDoc, sNoDoc, Email);

            jresp = JObject.Parse(JsonConvert.SerializeObject(Resp, Newtonsoft.Json.Formatting.Indented));
            return Ok(jresp);
        }

        
        /// <summary>
        /// The route segments sTDoc and sNdoc bind to the parameters sTdoc and sNdoc because Web
        /// API matches route values to parameter names without regard to case.
        /// </summary>
        [HttpGet]
        [Route("getDocSign/{sIdkatios}/{sIdDoc}/{sNoDoc}/{sTDoc}/{sNdoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getDocSign(String sIdkatios, String sIdDoc, String sNoDoc, String sTdoc, String sNdoc)
        {
            RNFrmPdfSign Fd;
            WE8Generales.ConvertJson CJson = new WE8Generales.ConvertJson();
            JObject jresp = new JObject();
            Fd = new RNFrmPdfSign(sIdkatios, getIp());
            // getDocSign returns a JSON string that is parsed here. Text that is not valid JSON,
            // or whose root is not an object, makes JObject.Parse throw.
            jresp = JObject.Parse(Fd.getDocSign(sIdDoc, sNoDoc, sTdoc, sNdoc));
            return Ok(jresp);
        }

        [HttpGet]
        [Route("getDoc/{sIdkatios}/{sIdDoc}/{sNoDoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getDoc(String sIdkatios, String sIdDoc, String sNoDoc)
        {
            RNFrmPdfSign Fd;
            WE8Generales.ConvertJson CJson = new WE8Generales.ConvertJson();
            JObject jresp = new JObject();
            Fd = new RNFrmPdfSign(sIdkatios, getIp());
            // Same pattern as getDocSign, but only the first document pair is passed, and the
            // returned string is parsed into the response object.
            jresp = JObject.Parse(Fd.getDoc(sIdDoc, sNoDoc));
            return Ok(jresp);
        }

        /// <summary>
        /// Return Redirect al url a mostar dado un sid
        /// </summary>
        /// <param name="sIdLorrinix"></param>
        /// <param name="sId"></param>
        /// <returns></returns>
        [HttpGet]
        [Route("searchDocSign/{sIdkatios}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult searchDocSign(String sIdkatios, [FromUri] String sId)
        {
            // sIdkatios comes from the path, while sId has no route segment and is read from the
            // query string.
            RNFrmPdfSign Fd;
            string url = "";
            WE8Generales.ConvertJson CJson = new WE8Generales.ConvertJson();
            JObject jresp = new JObject();
            Fd = new RNFrmPdfSign(sIdkatios, getIp());
            // An empty string back from searchDocSign means there is no URL for that sId. Any
            // other value is used directly as the redirect target.
            url = Fd.searchDocSign(sId);
            if (url == "")
            {
                // For the client key "SHI", the caller is redirected to a fixed error page instead
                // of receiving a 400 with the "No Document to Sign" text.
                if (sIdkatios == "SHI")
                {
                    return Redirect("http://www.insurer.example/error-sign/");
                }
                else return BadRequest("No Document to Sign");
            }
            else return Redirect(url);
        }

        [HttpGet]
        [Route("getDocV2/{sIdkatios}/{sIdDoc}/{sNoDoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getDocV2(String sIdkatios, String sIdDoc, String sNoDoc)
        {
            RNFrmPdfSign Fd;
            WE8Generales.ConvertJson CJson = new WE8Generales.ConvertJson();
            JSonResponse jsRespJson = new JSonResponse();
            JObject jresp = new JObject();
            Fd = new RNFrmPdfSign(sIdkatios, getIp());
            // getDocV2's result goes through convertXMLToJson and is parsed into a JObject, so the
            // response mirrors the XML's structure as that converter renders it.
            jresp = JObject.Parse(CJson.convertXMLToJson(Fd.getDocV2(sIdDoc, sNoDoc)));
            return Ok(jresp);
        }

        /// <summary>
        /// Regresa resultado sobre el envio del codigo segun el tipo de encriptacion definido
        /// </summary>
        /// <param name="sIdkatios">Lorrinix obtenido</param>
        /// <param name="sIdDoc">Tipo de Documento</param>
        /// <param name="sNoDoc">Numero de documento</param>
        /// <param name="jParams">Tipo de Acceso para enviar a generar el OTP ('sms' o 'email')</param>
        /// <returns>XmlDcoument con mensaje y codigo de respuesta</returns>
        [HttpPost]
        [Route("sendOTP/{sIdkatios}/{sIdDoc}/{sNoDoc}/{sTDoc}/{sNdoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult sendOTP([FromUri] String sIdkatios, [FromUri] String sIdDoc, [FromUri] String sNoDoc, [FromUri] String sTDoc, [FromUri] String sNDoc, [FromBody] JObject jParams)
        {
            RNFrmPdfSign Fd;
            String sTypeAuth = "";
            String sNoVerificacion = "";
            XmlDocument xmlDoc;
            WE8Generales.ConvertJson CJson = new WE8Generales.ConvertJson();
            JObject jresp = new JObject();
            JSonResponse jsRespJson = new JSonResponse();

            // The full request body is written to the trace at level 2 before any field is read,
            // so a request that later fails still leaves its input in the log.
            Trace.we7Trace.GetInstance.escribir(2, "sendOTP", "sendOTP: " + jParams);

            Fd = new RNFrmPdfSign(sIdkatios, getIp());
            // Both tipoAutenticacion and verficacion must be present. For a missing key the
            // JObject indexer returns null, and calling ToString on it throws before sendOTP runs.
            sTypeAuth = jParams["tipoAutenticacion"].ToString();
            sNoVerificacion = jParams["verficacion"].ToString();

            // Both document pairs from the route go to sendOTP together with the authentication
            // type and verification value taken from the body.
            xmlDoc = Fd.sendOTP(sIdDoc, sNoDoc, sTDoc, sNDoc, sTypeAuth, sNoVerificacion);
            jsRespJson.getRespuestafromXML(xmlDoc);
            
            return Ok(jsRespJson);
        }

        /// <summary>
        /// Regresar OK, BADREQUEST
        /// </summary>
        /// <param name="sIdkatios">Lorrinix obtenido</param>
        /// <param name="sIdDoc">Tipo de Documento</param>
        /// <param name="sNoDoc">Numero de documento</param>
        /// <param name="sTDoc">Tipo de Documento </param>
        /// <param name="sNDoc">Numero de Documento</param>
        /// <param name="jParams">Parametros del metodo:\n
        /// {
        ///tipoAutenticacion: 'sms' o 'email',
        ///codigoVerificacion:'',
        ///signatureContent: '',
        ///signaturecoordinates:''
        /// }
        /// </param>
        /// <returns></returns>
        [HttpPost]
        [Route("wrSignPdf/{sIdkatios}/{sIdDoc}/{sNoDoc}/{sTDoc}/{sNdoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult wrSignPdf([FromUri] String sIdkatios, [FromUri] String sIdDoc, [FromUri] String sNoDoc, [FromUri] String sTDoc, [FromUri] String sNDoc, [FromBody] JObject jParams)
        {
            RNFrmPdfSign Fd;
            String sTypeAuth = "";
            String sNoVerificacion = "";
            XmlDocument xmlDoc;
            WE8Generales.ConvertJson CJson = new WE8Generales.ConvertJson();
            JObject jresp = new JObject();
            JSonResponse jsRespJson = new JSonResponse();

            Fd = new RNFrmPdfSign(sIdkatios, getIp());
            

            // sTypeAuth is still empty at this point, so the signature data reaches wrSignPdf only
            // through the whole jParams object.
            xmlDoc = Fd.wrSignPdf(sIdDoc, sNoDoc, sTDoc, sNDoc, sTypeAuth, jParams);
            jsRespJson.getRespuestafromXML(xmlDoc);

            return Ok(jsRespJson);
        }

        /// <summary>
        /// Regresa resultado sobre la validacion del codigo enviado
        /// </summary>
        /// <param name="sIdkatios">Lorrinix obtenido</param>
        /// <param name="sIdDoc">Tipo de Documento</param>
        /// <param name="sNoDoc">Numero de documento</param>
        /// <param name="jParams">Tipo de Acceso para enviar a generar el OTP ('sms' o 'email') y codigo de verificacion</param>
        /// <returns>XmlDcoument con mensaje y codigo de respuesta</returns>
        [HttpPost]
        [Route("valOTP/{sIdkatios}/{sIdDoc}/{sNoDoc}/{sTDoc}/{sNdoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult valOTP([FromUri] String sIdkatios, [FromUri] String sIdDoc, [FromUri] String sNoDoc, [FromUri] String sTDoc, [FromUri] String sNDoc, [FromBody] JObject jParams)
        {
            RNFrmPdfSign Fd;
            String sTypeAuth = "";
            String sCodigoVerificacion = "";
            XmlDocument xmlDoc;
            WE8Generales.ConvertJson CJson = new WE8Generales.ConvertJson();
            JObject jresp = new JObject();
            JSonResponse jsRespJson = new JSonResponse();

            Fd = new RNFrmPdfSign(sIdkatios, getIp());
            sTypeAuth = jParams["tipoAutenticacion"].ToString();
            // codigoVerificacion is required alongside tipoAutenticacion. Missing either throws
            // before valOTP runs, and the XML result is wrapped the same way as in sendOTP.
            sCodigoVerificacion = jParams["codigoVerificacion"].ToString();

            xmlDoc = Fd.valOTP(sIdDoc, sNoDoc, sTDoc, sNDoc, sTypeAuth, sCodigoVerificacion);
            jsRespJson.getRespuestafromXML(xmlDoc);

            return Ok(jsRespJson);
        }

        [HttpPost]
        [Route("SignCertificate/{sIdkatios}/")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult SignCertificate([FromUri] String sIdkatios, [FromBody] JObject jParams)
        {
            RNFrmPdfSign Fd;
            String sTypeAuth = "";
            String sCodigoVerificacion = "";
            XmlDocument xmlDoc;
            WE8Generales.ConvertJson CJson = new WE8Generales.ConvertJson();
            JObject jresp = new JObject();
            JSonResponse jsRespJson = new JSonResponse();

            Fd = new RNFrmPdfSign(sIdkatios, getIp());
           
            // The body is handed over whole as a JObject. This route carries no document
            // identifiers, only the client key.
            xmlDoc = Fd.SignCertificate(jParams);
            jsRespJson.getRespuestafromXML(xmlDoc);

            return Ok(jsRespJson);
        }



        /// <summary>
        /// Regresa resultado sobre la validacion del codigo enviado
        /// </summary>
        /// <param name="sIdkatios">Lorrinix obtenido</param>
        /// <param name="sIdDoc">Tipo de Documento</param>
        /// <param name="sNoDoc">Numero de documento</param>
        /// <param name="jParams">Tipo de Acceso para enviar a generar el OTP ('sms' o 'email') y codigo de verificacion</param>
        /// <returns>XmlDcoument con mensaje y codigo de respuesta</returns>
        [HttpPost]
        [Route("rchzOTP/{sIdkatios}/{sIdDoc}/{sNoDoc}/{sTDoc}/{sNdoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult rchzOTP([FromUri] String sIdkatios, [FromUri] String sIdDoc, [FromUri] String sNoDoc, [FromUri] String sTDoc, [FromUri] String sNDoc, [FromBody] JObject jParams)
        {
            RNFrmPdfSign Fd;
            String sTypeAuth = "";
            String sCodigoVerificacion = "";
            XmlDocument xmlDoc;
            WE8Generales.ConvertJson CJson = new WE8Generales.ConvertJson();
            JObject jresp = new JObject();
            JSonResponse jsRespJson = new JSonResponse();

            Fd = new RNFrmPdfSign(sIdkatios, getIp());
            // Only the Comentario field is read. It goes to rchzOTP in the last argument position,
            // with an empty authentication type.
            sCodigoVerificacion = jParams["Comentario"].ToString();

            xmlDoc = Fd.rchzOTP(sIdDoc, sNoDoc, sTDoc, sNDoc, sTypeAuth, sCodigoVerificacion);
            jsRespJson.getRespuestafromXML(xmlDoc);

            return Ok(jsRespJson);
        }

        [HttpPost]
        [Route("linkEditDoc/{sIdkatios}/{sIdDoc}/{sNoDoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult linkEditDoc([FromUri] String sIdkatios, [FromUri] String sIdDoc, [FromUri] String sNoDoc,  [FromBody] JObject jParams)
        {
            RNFrmPdfSign Fd;
            String Email = "";
            Int64 iVigencia;

            
            XmlDocument xmlDoc;
            WE8Generales.ConvertJson CJson = new WE8Generales.ConvertJson();
            JObject jresp = new JObject();
            JSonResponse jsRespJson = new JSonResponse();

            Fd = new RNFrmPdfSign(sIdkatios, getIp());

            Email = jParams.ToString();
            // As in udpDoc, the entire body text is passed as Email, and the XmlDocument result is
            // wrapped in a JSonResponse.
            xmlDoc = Fd.linkEditDoc(sIdDoc, sNoDoc, Email);
            jsRespJson.getRespuestafromXML(xmlDoc);

            return Ok(jsRespJson);
        }

        [HttpPost]
        [Route("linkSignDoc/{sIdkatios}/{sIdDoc}/{sNoDoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult linkSignDoc([FromUri] String sIdkatios, [FromUri] String sIdDoc, [FromUri] String sNoDoc, [FromBody] JObject jParams)
        {
            RNFrmPdfSign Fd;
            String Email = "";
            Int64 iVigencia;


            XmlDocument xmlDoc;
            WE8Generales.ConvertJson CJson = new WE8Generales.ConvertJson();
            JObject jresp = new JObject();
            JSonResponse jsRespJson = new JSonResponse();

            Fd = new RNFrmPdfSign(sIdkatios, getIp());

            Email = jParams.ToString();
            // Same shape as linkEditDoc, but it calls linkSignDoc with the body text.
            xmlDoc = Fd.linkSignDoc(sIdDoc, sNoDoc, Email);
            jsRespJson.getRespuestafromXML(xmlDoc);

            return Ok(jsRespJson);
        }
        [HttpPost]
        [Route("getxFirmar/{sIdkatios}/{sIdDoc}/{sNoDoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getxFirmar([FromUri] String sIdkatios, [FromUri] String sIdDoc, [FromUri] String sNoDoc, [FromBody] JObject jParams)
        {
            RNFrmPdfSign Fd;
            String Email = "";
            Int64 iVigencia;


            XmlDocument xmlDoc;
            WE8Generales.ConvertJson CJson = new WE8Generales.ConvertJson();
            JObject jresp = new JObject();

            Fd = new RNFrmPdfSign(sIdkatios, getIp());

            Email = jParams.ToString();
            // getxFirmar's XML result is converted to JSON and returned as a parsed JObject rather
            // than through a JSonResponse.
            jresp = JObject.Parse(CJson.convertXMLToJson(Fd.getxFirmar(sIdDoc, sNoDoc, Email)));
            
            return Ok(jresp);
        }

        /// <summary>
        /// This overload shares the name getxFirmar but is reached through the reiniciarForm route,
        /// and the two differ by parameter list. iNoDoc must convert to an Int32 during binding
        /// before the method runs.
        /// </summary>
        [HttpPost]
        [Route("reiniciarForm/{sIdkatios}/{sIdDoc}/{iNoDoc}/{sTdoc}/{sNdoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getxFirmar([FromUri] String sIdkatios, [FromUri] String sIdDoc, [FromUri] Int32 iNoDoc, [FromUri] String sTdoc, [FromUri] String sNdoc)
        {
            RNFrmPdfSign Rn = new RNFrmPdfSign(sIdkatios, getIp());
            JObject ret = Rn.ReiniciarFrm(sIdDoc, iNoDoc, sTdoc, sNdoc);
            // ReiniciarFrm signals failure through an Error property. With no Error key the object
            // is returned with 200, otherwise its full JSON text becomes the BadRequest message.
            if(ret["Error"] == null) return Ok(ret);
            else return BadRequest(ret.ToString());
        }

        /// <summary>
        /// Resolves the client address passed to every RNFrmPdfSign. It reads HttpContext.Current,
        /// so it needs an active ASP.NET request on the System.Web pipeline.
        /// </summary>
        public string getIp()
        {
            string ip = null;

            // X-Forwarded-For is checked first because behind a proxy REMOTE_ADDR holds the
            // proxy's own address.
            ip = System.Web.HttpContext.Current.Request.ServerVariables["HTTP_X_FORWARDED_FOR"];
            if (string.IsNullOrEmpty(ip))
            {
                ip = System.Web.HttpContext.Current.Request.ServerVariables["REMOTE_ADDR"];
            }
            else
            {
                // With several entries, the last one is kept: "client, proxyA" yields "proxyA",
                // the address added by the nearest forwarder. A single entry is only trimmed.
                ip = ip.Split(',').Last().Trim();
            }

            return ip;
        }

    }
}
