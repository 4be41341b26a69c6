/*
 * Exposes HTTP endpoints under the M3FE route prefix that read values from a JSON body, the route
 * or the request parameters, pass them to business objects (RNFacturaElectronica, RNM3) and turn
 * the results into HTTP responses. Every action builds a new business object per request from
 * identifier values, so the actions share no state. XML results are judged by the text of
 * RESPUESTA/ERROR: "0" gives 200 OK, anything else a 400. Process actions return the new process
 * id, and the HTML action wraps the returned text in HtmlFE.
 */
using M3.Negocio;
using M3.Negocio.FE;
using Newtonsoft.Json.Linq;
using System;
using System.Net.Http;
using System.Runtime.Serialization.Json;
using System.Security.Cryptography;
using System.Web;
using System.Web.Http;
using System.Web.Script.Serialization;
using System.Web.Script.Services;
using System.Web.SessionState;
using System.Xml;

using WE8Generales;
using ServGenerales;
using Personas;
using WE8Persistencia;
using System.Runtime.CompilerServices;

namespace M3.Controllers
{
    [RoutePrefix("M3FE")]

    public class M3FEController : ApiController
    {
        #region Post

        [HttpPost]
        [RouteAttribute("IU_InfoFacturaElectronica")]
        [ScriptMethodAttribute(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult IU_InfoFacturaElectronica([FromBody] JObject jParams)
        {
            XmlDocument xResp;

            // Each indexer lookup yields null when the key is absent from the body, and ToString
            // on it then throws, so idLorrinix, uTActivo, uNActivo and oFactura must all be sent.
            string idLorrinix = jParams["idLorrinix"].ToString();
            string uTActivo = jParams["uTActivo"].ToString();
            string uNActivo = jParams["uNActivo"].ToString();

            string vFactura = jParams["oFactura"].ToString(); 


            ConvertJson Conv = new ConvertJson();
            // The oFactura subtree is turned back into JSON text and converted to an XmlDocument,
            // the form CU_FacturaElectronica takes.
            XmlDocument XFactura = Conv.convertJsonToXML(vFactura, "Respuesta");

            RNFacturaElectronica RNFE = new RNFacturaElectronica(idLorrinix, uTActivo, uNActivo);

            xResp = RNFE.CU_FacturaElectronica(XFactura);

            // The check is an exact string match on "0"; if the response has no RESPUESTA/ERROR
            // node, SelectSingleNode returns null and InnerText throws.
            if (xResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok("OK");
            }
            else
            {
                // On failure only the DESCRIPCION text is sent back as the 400 body.
                return BadRequest(xResp.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
            }
        } //CU_FacturaElectronica

        [HttpPost]
        [RouteAttribute("add_proceso_generarFE/{idkatios}")]
        [ScriptMethodAttribute(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult add_proceso_generarFE([FromUri] string idkatios, [FromBody] JObject jParams)
        {
            string Data1 = jParams["Data1"].ToString();
            string xTipoDocumento = jParams["TDoc"].ToString();
            string xNumeroDocumento = jParams["NDoc"].ToString();
            ProcesosEA neProc;

            // Here the constructor's second and third arguments carry the document type and number
            // from TDoc and NDoc, while the other actions pass uTActivo and uNActivo or empty
            // strings.
            RNFacturaElectronica rn = new RNFacturaElectronica(idkatios, xTipoDocumento, xNumeroDocumento);

            neProc = rn.add_proceso_generarFE(Data1);
            // An empty IdProceso counts as failure and yields a 400 with an empty message;
            // otherwise the id goes back to the caller.
            if (neProc.IdProceso != "")
            {
                return Ok(neProc.IdProceso);
            }
            else
            {
                return BadRequest("");
            }
        } //Add procesos  para generar FE

        [HttpPost]
        [RouteAttribute("add_proceso_generarNC/{idkatios}")]
        [ScriptMethodAttribute(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult add_proceso_generarNC([FromUri] string idkatios, [FromBody] JObject jParams)
        {
            string Data1 = jParams["Data1"].ToString();
            string xTipoDocumento = jParams["TDoc"].ToString();
            string xNumeroDocumento = jParams["NDoc"].ToString();
            ProcesosEA neProc;

            RNFacturaElectronica rn = new RNFacturaElectronica(idkatios, xTipoDocumento, xNumeroDocumento);

            // Same flow as add_proceso_generarFE, but calling the NC variant of the business
            // method.
            neProc = rn.add_proceso_generarNC(Data1);
            if (neProc.IdProceso != "")
            {
                return Ok(neProc.IdProceso);
            }
            else
            {
                return BadRequest("");
            }
        } //Add procesos  para generar NC

        #endregion

        #region Get
        [HttpGet]
        [RouteAttribute("getInfoFacturaElectronica")]
        [ScriptMethodAttribute(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getInfoFacturaElectronica()
        {
            string xJson = "";
            XmlDocument xRespuesta;
            ConvertJson Conv = new ConvertJson();
            string sRespuesta;
            // Params merges query string, form, cookies and server variables, so idLorrinix may
            // arrive by any of them; if it is missing, ToString throws.
            HttpRequest req = HttpContext.Current.Request;

            string idLorrinix = req.Params["idLorrinix"].ToString();


            RNFacturaElectronica RNFE = new RNFacturaElectronica(idLorrinix, "", "");

            xRespuesta = RNFE.getInfoFacturaElectronica();

            // The XML result is returned as a JSON string, so the client receives serialized text
            // rather than a negotiated object.
            sRespuesta = Conv.convertXMLToJson(xRespuesta);

            return sRespuesta;
        }
        #endregion

        #region Delete
        [HttpPost]
        [RouteAttribute("delInsSeriesxUbic/{idLorrinix}")]
        [ScriptMethodAttribute(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult delInsSeriesxUbic([FromUri] string idLorrinix, [FromBody] JObject jParams)
        {
            XmlDocument xResult;
            ConvertJson conVert = new ConvertJson();
            RNFacturaElectronica RNF = new RNFacturaElectronica(idLorrinix,"","");

            string xIdUbicacion = jParams["IdUbicacion"].ToString();
            string xSeriesXUbic = jParams["SeriesXUbic"].ToString();
            // SeriesXUbic is converted to XML the same way as the invoice payload before it goes,
            // with the location id, to delInsSeriesxUbic.
            XmlDocument series = conVert.convertJsonToXML(xSeriesXUbic, "Respuesta");
            xResult = RNF.delInsSeriesxUbic(xIdUbicacion, series);

            if (xResult.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else
            {
                // Unlike IU_InfoFacturaElectronica, the whole result document, converted to JSON,
                // becomes the 400 body.
                return BadRequest(conVert.convertToJson(xResult));
            }
        } //M3 - Elimina e inserta las series por ubicacion.
        #endregion

        #region Documentos FE

        [HttpGet]
        [RouteAttribute("getHtmlFromFE/{idLorrinix}")]
        [ScriptMethodAttribute(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult armarPathArchivoFileHtmlFE(string idLorrinix)
        {
            //se obtienen los parámetros
            string html_file = "";
            HttpRequest req = HttpContext.Current.Request;
            // idLorrinix comes from the route, while idM3 is read from the request parameters.
            string idm3 = req.Params["idM3"].ToString();
            
            var rn = new RNM3(idLorrinix, "", "");
            html_file = rn.getHtmlFromFE(idm3);
            // An empty string means no HTML was produced and gives a 400 with no body.
            if (html_file != "")
            {
                return Ok(new HtmlFE(html_file));
            }
            else
            {
                return BadRequest();
            }
        } //Documento FE 

        #endregion
    }

    /// <summary>
    /// Wraps the HTML so Ok serializes an object with a single html field instead of a bare string.
    /// </summary>
    public class HtmlFE
    {
        public HtmlFE(String html)
        {
            this.html = html;
        }
        public String html;
    }
}
