/*
 * Exposes HTTP endpoints under the CRUD route prefix. Each action builds an RNCRUD object from the
 * idLorrinix route value, passes it request data and turns its reply into an HTTP result. Input
 * arrives in three ways: a JSON string in the Params or Filtros request value, a JSON body, or
 * route segments. Replies are plain strings or XmlDocument objects rooted at RESPUESTA, and the
 * action checks them for ERROR, DESCRIPCION or COLUMNS nodes before converting them to JSON
 * through ConvertJson. Every action creates its own business object, so no state is shared between
 * requests.
 */
using System.Net.Http;
using System.Web;
using System.Web.Http;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Converters;
using System.Xml.Serialization;
using WE8Generales;
using System.Xml;


using System.Drawing.Imaging;
using System.Data.SqlClient;
using System.Data.Sql;


namespace M3.Controllers
{
    [RoutePrefix("CRUD")]
    public class CRUDController : ApiController
    {

        [HttpGet]
        [Route("getInfoGridCrud/{idLorrinix}")]
        public IHttpActionResult getInfoGridCrud([FromUri] string idLorrinix)
        {

            // HttpRequest.Params merges query string, form, cookie and server variables, so Params
            // may come from any of them. A missing or malformed value makes JObject.Parse throw
            // before the business call is reached.
            var reqest = HttpContext.Current.Request;
            M3.Negocio.CRUD.RNCRUD rnThis = new M3.Negocio.CRUD.RNCRUD(idLorrinix);

            JObject _Params = JObject.Parse(reqest.Params["Params"]);
            

            string sResult = rnThis.getInfoGridCrud(_Params);

            // Only an exact empty string counts as failure and yields a 400 with no message. Any
            // other text goes back with 200, and so does a null result, because null is not equal
            // to "".
            if (sResult != "")
            {
                return Ok(sResult);
            }
            else
            {
                return BadRequest();
            }

        }


        /// <summary>
        /// Actualizar registro de CRUD (json)
        /// </summary>
        /// <param name="idLorrinix"></param>
        /// <param name="jParams"></param>
        /// <returns></returns>
        [HttpPost]
        [Route("updateRegistroCRUDjConfiguracion/{idLorrinix}")]
        public IHttpActionResult updateRegistroCRUDjConfiguracion([FromUri] string idLorrinix, [FromBody] JObject jParams)
        {
            M3.Negocio.CRUD.RNCRUD rnThis = new M3.Negocio.CRUD.RNCRUD(idLorrinix);
            string sResult = rnThis.updateRegistroCRUDjConfiguracion(jParams);
            // The business call signals success with the exact text "0". Anything else, including
            // an empty or null result, becomes a 400 with no body, so that text never reaches the
            // client.
            if (sResult == "0")
            {
                return Ok(sResult);
            }
            else
            {
                return BadRequest();
            }
        }


        /// <summary>
        /// Api para obtener la estructura de una tabla
        /// </summary>
        /// <param name="idLorrinix"></param>
        /// <returns></returns>
        [HttpGet]
        [Route("GetColumnsByTable/{idLorrinix}/{Table}")]
        public IHttpActionResult GetColumnsByTable([FromUri] string idLorrinix, [FromUri] string Table)
        {
            ConvertJson objConvertJson = new ConvertJson();
            M3.Negocio.CRUD.RNCRUD rnThis = new M3.Negocio.CRUD.RNCRUD(idLorrinix);
            XmlDocument resProcTrx = rnThis.GetColumnsByTable(Table);
            
            // Both checks must hold: there is no ERROR node and a COLUMNS node exists. For
            // example, a reply <RESPUESTA><ERROR>1</ERROR><DESCRIPCION>x</DESCRIPCION></RESPUESTA>
            // returns 400 with "x". A reply with neither COLUMNS nor DESCRIPCION returns the
            // generic message.
            if (resProcTrx.SelectSingleNode("/RESPUESTA/ERROR") == null && resProcTrx.SelectSingleNode("/RESPUESTA/COLUMNS")!=null)
            {
                return Ok(objConvertJson.convertXMLToJson(resProcTrx));
            }
            else
            {
                if(resProcTrx.SelectSingleNode("/RESPUESTA/DESCRIPCION")!=null)
                {
                    return BadRequest(resProcTrx.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error, no controlado.");
                }
            }
            
        }


        /// <summary>
        /// Api para obtener data de una tabla
        /// </summary>
        /// <param name="idLorrinix"></param>
        /// <param name="Table"></param>
        /// <returns></returns>
        [HttpGet]
        [Route("GetDataByTable/{idLorrinix}/{Table}")]
        public IHttpActionResult GetDataByTable([FromUri] string idLorrinix, [FromUri] string Table)
        {
            XmlDocument xmlFiltros;

            ConvertJson objConvertJson = new ConvertJson();
            M3.Negocio.CRUD.RNCRUD rnThis = new M3.Negocio.CRUD.RNCRUD(idLorrinix);
            var reqest = HttpContext.Current.Request;

            // Filtros is optional. A missing value and the literal text "null" both leave
            // xmlFiltros null; any other value is converted from JSON to XML under a "Respuesta"
            // root before the business call.
            string sFiltros = reqest.Params["Filtros"];
            if(sFiltros != null && sFiltros != "null")
            { 
                xmlFiltros = objConvertJson.convertJsonToXML(sFiltros, "Respuesta");
            }
            else
            {
                xmlFiltros = null;
            }

            XmlDocument resProcTrx = rnThis.GetDataByTable(Table,xmlFiltros);

            // Success needs no ERROR node and at least one child under RESPUESTA. An empty result
            // such as <RESPUESTA/> is therefore answered with 400 "Error, no controlado." instead
            // of an empty list.
            if (resProcTrx.SelectSingleNode("/RESPUESTA/ERROR") == null && resProcTrx.SelectSingleNode("/RESPUESTA").HasChildNodes)
            {
                return Ok(objConvertJson.convertXMLToJson(resProcTrx));
            }
            else
            {
                if (resProcTrx.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(resProcTrx.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error, no controlado.");
                }
            }

        }


        /// <summary>
        /// Api para modificar data de una tabla
        /// </summary>
        /// <param name="idLorrinix"></param>
        /// <param name="jParams"></param>
        /// <returns></returns>
        [HttpPost]
        [Route("UpdateTableGeneric/{idLorrinix}")]
        public IHttpActionResult UpdateTableGeneric([FromUri] string idLorrinix, [FromBody] JObject jParams)
        {
            M3.Negocio.CRUD.RNCRUD rnThis = new M3.Negocio.CRUD.RNCRUD(idLorrinix);
            XmlDocument resProcTrx;
            string sTable;
            ConvertJson objConvertJson = new ConvertJson();

            
            // The body must carry Table, Data and COLS. A missing key makes the indexer return
            // null, and ToString then throws before the business call. Data and COLS are written
            // back to JSON text and converted to XML under a "Respuesta" root.
            sTable = jParams["Table"].ToString();
            XmlDocument xmlData = objConvertJson.convertJsonToXML(jParams["Data"].ToString(), "Respuesta");
            XmlDocument xmlCOLS = objConvertJson.convertJsonToXML(jParams["COLS"].ToString(), "Respuesta");

            resProcTrx = rnThis.UpdateTableGeneric(sTable,xmlData,xmlCOLS);
            
            // The rule here is the reverse of the GET actions: an ERROR node must exist and hold
            // exactly "0". ERROR "0" returns 200 with the whole reply as JSON. ERROR "2" with
            // DESCRIPCION "y" returns 400 "y". A reply without ERROR falls through to DESCRIPCION
            // or to the generic message.
            if (resProcTrx.SelectSingleNode("/RESPUESTA/ERROR") != null && resProcTrx.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok(objConvertJson.convertXMLToJson(resProcTrx));
            }
            else
            {
                if(resProcTrx.SelectSingleNode("/RESPUESTA/DESCRIPCION")!=null)
                {
                    return BadRequest(resProcTrx.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error no controlado. Por favor verificar información enviada.");
                }
            }
        }


    }

}
