/*
 * Exposes GET endpoints under TCI, each of which builds an RNTCI from the caller's route id and
 * asks it for an XML document of catalogs, extras, a report or payments. Each action then returns
 * that XML converted to JSON. Document type and number come either from route segments or from the
 * request parameters TDoc and NDoc. Actions typed as string return the JSON text as the body
 * itself. Actions typed as IHttpActionResult answer 400 when RNTCI returns null, and 200
 * otherwise.
 */
using System.Xml;
using System.Web.Http;
using System.Net.Http;
using WE8Generales;
using System.Web.Script.Serialization;
using ServGenerales.Negocio;
using System.Web.Http.Results;
using System.Net.Http.Formatting;
using System.Web;

namespace ServGenerales.Controllers
{
    [RoutePrefix("TCI")]
    public class TCIController : ApiController
    {
        //-----------Obtener Catalogos--------------
        [HttpGet]
        [Route("getCatalogosByComercialConInfo/{idLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getCatalogosByComercialConInfo(string idLorrinix)
        {
            RNTCI objRNTCI;
            XmlDocument oDatos = new XmlDocument();
            WE8Generales.ConvertJson convertJson = new WE8Generales.ConvertJson();
            // Each call creates its own RNTCI from the route id, and the following method call
            // runs against that instance.
            objRNTCI = new RNTCI(idLorrinix);
            System.Web.HttpRequest httpRequest = System.Web.HttpContext.Current.Request;
            // HttpRequest.Params merges the query string, form fields, cookies and server
            // variables. A request carrying neither TDoc nor NDoc gives null here, and ToString
            // throws before RNTCI is queried.
            string tdoc = httpRequest.Params["TDoc"].ToString();
            string ndoc = httpRequest.Params["NDoc"].ToString();

            oDatos = objRNTCI.getCatalogosByComercialConInfo(tdoc, ndoc);
            // The converted JSON text goes out as the response as is, and this action does not
            // test the document for null.
            return convertJson.convertXMLToJson(oDatos);
        }

        [HttpGet]
        [Route("getAdicionalesByCatalogo/{idLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getAdicionalesByCatalogo(string idLorrinix)
        {
            RNTCI objRNTCI;
            XmlDocument oDatos = new XmlDocument();
            WE8Generales.ConvertJson convertJson = new WE8Generales.ConvertJson();
            objRNTCI = new RNTCI(idLorrinix);

            // No document type or number is passed, so only the route id selects what RNTCI
            // returns.
            oDatos = objRNTCI.getAdicionalesByCatalogo();
            return convertJson.convertXMLToJson(oDatos);
        }

        /// <summary>
        /// Shares the getCatalogosbyComercial path with the one-segment route below. Web API picks
        /// this action when type and number arrive as extra segments, e.g.
        /// getCatalogosbyComercial/{id}/1/900, and picks the other action when they come as
        /// parameters.
        /// </summary>
        [HttpGet]
        [Route("getCatalogosbyComercial/{idLorrinix}/{Tdoc}/{Ndoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getCatalogosbyComercial(string idLorrinix, string Tdoc, string Ndoc)
        {
            RNTCI objRNTCI;
            XmlDocument oDatos = new XmlDocument();
            WE8Generales.ConvertJson convertJson = new WE8Generales.ConvertJson();
            objRNTCI = new RNTCI(idLorrinix);

            oDatos = objRNTCI.getCatalgosbyComercial(Tdoc, Ndoc);
            return convertJson.convertXMLToJson(oDatos);
        }

        [HttpGet]
        [Route("getCatalogosbyComercial/{IdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getCatalogosbyComercial(string IdLorrinix)
        {
            System.Web.HttpRequest httpRequest = System.Web.HttpContext.Current.Request;
            string tdoc = httpRequest.Params["TDoc"].ToString();
            string ndoc = httpRequest.Params["NDoc"].ToString();

            RNTCI objRNTCI;
            XmlDocument oDatos = new XmlDocument();
            string CadenaDevolver;
            WE8Generales.ConvertJson convertJson = new WE8Generales.ConvertJson();
            objRNTCI        = new RNTCI(IdLorrinix);
            oDatos          = objRNTCI.getCatalgosbyComercial(tdoc, ndoc);
            // When RNTCI returns null, the client gets 400 with no body. Otherwise the JSON string
            // is wrapped in a 200 reply, and the formatter writes it as a quoted string value
            // rather than as an object.
            if (oDatos==null)
            {
                return BadRequest();
            }
            else
            {
                CadenaDevolver  = convertJson.convertXMLToJson(oDatos);
                return Ok(CadenaDevolver);
            }
            
        }

        [HttpGet]
        [Route("getInformexComercial/{IdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getInformexComercial(string IdLorrinix)
        {
            System.Web.HttpRequest httpRequest = System.Web.HttpContext.Current.Request;
            string tdoc = httpRequest.Params["TDoc"].ToString();
            string ndoc = httpRequest.Params["NDoc"].ToString();

            RNTCI objRNTCI;
            XmlDocument oDatos = new XmlDocument();
            string CadenaDevolver;
            WE8Generales.ConvertJson convertJson = new WE8Generales.ConvertJson();
            objRNTCI = new RNTCI(IdLorrinix);
            // Uses the same null-to-400 rule as getCatalogosbyComercial, applied to the report for
            // the given document type and number.
            oDatos = objRNTCI.getInformexComercial(tdoc, ndoc);
            if (oDatos == null)
            {
                return BadRequest();
            }
            else
            {
                CadenaDevolver = convertJson.convertXMLToJson(oDatos);
                return Ok(CadenaDevolver);
            }
        }

        [HttpGet]
        [Route("getInformePagosxComercial/{IdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getInformePagosxComercial(string IdLorrinix)
        {
            System.Web.HttpRequest httpRequest = System.Web.HttpContext.Current.Request;
            string tdoc = httpRequest.Params["TDoc"].ToString();
            string ndoc = httpRequest.Params["NDoc"].ToString();

            RNTCI objRNTCI;
            XmlDocument oDatos = new XmlDocument();
            string CadenaDevolver;
            WE8Generales.ConvertJson convertJson = new WE8Generales.ConvertJson();
            objRNTCI = new RNTCI(IdLorrinix);
            // Follows the same pattern again for the payments report: null gives 400, and anything
            // else is returned as a JSON string with 200.
            oDatos = objRNTCI.getInformePagosxComercial(tdoc, ndoc);
            if (oDatos == null)
            {
                return BadRequest();
            }
            else
            {
                CadenaDevolver = convertJson.convertXMLToJson(oDatos);
                return Ok(CadenaDevolver);
            }
        }
    }
}
