/*
 * Exposes query endpoints under the M3Consultas route prefix. Each endpoint creates an
 * M3RNConsultas object from the sIdLorrinix value plus two empty strings, then forwards route or
 * request values to it. Most actions receive an XmlDocument rooted at RESPUESTA and treat the mere
 * presence of an ERROR node as failure, reporting DESCRIPCION or a fixed text. getDescripcionSKPs
 * instead learns of errors through ref parameters. No state is kept between calls.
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
using System.Net.Mail;
using System.Net.Mime;
using System.Drawing.Imaging;
using System.Data.SqlClient;
using System.Data.Sql;



namespace M3.Controllers
{
    [RoutePrefix("M3Consultas")]
    public class M3ConsultasController : ApiController
    {
        #region "***** M3 CONSULTAS *****"
        /********* M3Consultas **************/
        [HttpGet]
        [Route("M3_GETINVENTARIOBYPACK/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult M3_GETINVENTARIOBYPACK(string sIdLorrinix)
        {
            M3.Negocio.M3RNConsultas rnThis = new M3.Negocio.M3RNConsultas(sIdLorrinix,"","");
            // Ubicacion and SKP1 are read from HttpRequest.Params, so they may come from the query
            // string, form, cookies or server variables. An absent value is passed on as null
            // without any check.
            var reqest = HttpContext.Current.Request;
            string sUbicacion = reqest.Params["Ubicacion"];
            string sSKP1 = reqest.Params["SKP1"];
            
            XmlDocument xmlResult = rnThis.M3_GETINVENTARIOBYPACK(sUbicacion, sSKP1);
            // The presence of an ERROR node marks failure whatever its value, so a reply with
            // ERROR "0" still returns 400. The message is the DESCRIPCION text, or "Error no
            // especifico" when that node is absent.
            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                string sError = "";
                if (xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    sError = xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText;
                }
                else
                {
                    sError = "Error no especifico";
                }


                return BadRequest(sError);
            }
            else
            {
                // The XmlDocument itself is returned, so its wire shape depends on the configured
                // Web API formatters. M3_GETConceptoFromSIU differs: it converts to JSON first.
                return Ok(xmlResult);
            }
        }

        [HttpGet]
        [Route("M3_GETINVENTARIOBYSKU/{sIdLorrinix}/{sSKU}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult M3_GETINVENTARIOBYSKU([FromUri] string sIdLorrinix, [FromUri] string sSKU)
        {
            M3.Negocio.M3RNConsultas rnThis = new M3.Negocio.M3RNConsultas(sIdLorrinix, "", "");
            // sSKU is taken straight from a route segment. A value containing a slash would split
            // into extra segments and fail to match this route.
            XmlDocument xmlResult = rnThis.M3_GETINVENTARIOBYSKU(sSKU);
           
            // The same rule as M3_GETINVENTARIOBYPACK applies: the presence of ERROR, not its
            // value, decides the 400.
            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                string sError = "";
                if (xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    sError = xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText;
                }
                else
                {
                    sError = "Error no especifico";
                }


                return BadRequest(sError);
            }
            else
            {
                return Ok(xmlResult);
            }


        }

        [HttpGet]
        [Route("M3_GETConceptoFromSIU/{sIdLorrinix}/{sUbicacion}/{sConcepto}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult M3_GETConceptoFromSIU([FromUri] string sIdLorrinix, [FromUri] string sUbicacion, [FromUri] string sConcepto)
        {
            M3.Negocio.M3RNConsultas rnThis = new M3.Negocio.M3RNConsultas(sIdLorrinix, "", "");
            XmlDocument resProcTrx;

            ConvertJson objConvertJson = new ConvertJson();
            resProcTrx = rnThis.M3_GETConceptoFromSIU(sUbicacion,sConcepto);

            if (resProcTrx.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                string sError = "";
                if (resProcTrx.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    sError = resProcTrx.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText;
                }
                else
                {
                    sError = "Error no especifico";
                }


                // On failure, the whole reply converted to JSON becomes the 400 body. The client
                // receives ERROR and DESCRIPCION together rather than the plain message the other
                // actions send.
                return BadRequest(objConvertJson.convertXMLToJson(resProcTrx));
            }
            else
            {
                return Ok(objConvertJson.convertXMLToJson(resProcTrx));
            }
            
        }


        [HttpGet]
        [Route("getDescripcionSKPs/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getDescripcionSKPs(string sIdLorrinix)
        {
            M3.Negocio.M3RNConsultas rnThis = new M3.Negocio.M3RNConsultas(sIdLorrinix, "", "");

            var reqest = HttpContext.Current.Request;
            string sSKP1 = reqest.Params["SKP1"];
            string sSKPToFind = reqest.Params["SKPToFind"];


            string resUserM3;
            // csError starts at 0 and csMsgError starts empty. The business call may overwrite
            // both through ref, and only a nonzero code is treated as failure.
            long csError = 0;
            string csMsgError = "";
            

            resUserM3 = rnThis.getDescripcionSKPs(sSKP1,sSKPToFind, ref csError, ref csMsgError);
            if (csError != 0)
            {
                return BadRequest(csMsgError);
            }
            else
            {
                // The string result is returned as it is, with no XML or JSON conversion in this
                // action.
                return Ok(resUserM3);
            }
        }
        #endregion
    }
}
