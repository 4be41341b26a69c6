/*
 * Serves parameter and financial configuration lookups under the Parametros prefix. The two
 * parameter routes build TblParametros from the route's client id, turn the isAplicacion segment
 * into a flag and pass true as the third argument. The first returns the XML result as JSON text
 * with no error mapping. The second returns a JObject and maps an "Error" key or an exception to a
 * 400. getConfigFinanciera asks RNGral for a JObject and checks it the same way, without catching
 * exceptions.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Web.Script.Serialization;
using System.Web.Script.Services;
using PrisaDex;
using WE8Generales;
using ServGenerales.Negocio;
using System.Xml;
using System.Resources;


namespace ServGenerales.Controllers
{
    [RoutePrefix("Parametros")]
    public class ParametrosController : ApiController
    {
        [HttpGet, Route("getParametros/{idLorrinix}/{id}/{isAplicacion}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getParametros(string idLorrinix, string id, string isAplicacion)
        {
            TblParametros oProd;
            XmlDocument resultado;
            ConvertJson convertTojson = new ConvertJson();
            bool aplicacion;
            // Only the exact text "1" sets the flag; "true", "0" or anything else gives false.
            if (isAplicacion == "1")
            {
                aplicacion = true;
            }
            else
            {
                aplicacion = false;
            }
            oProd = new TblParametros(idLorrinix);
            resultado = oProd.getParametros(id, aplicacion, true);
            // The JSON text is the action's string result, produced by convertToJson with no check
            // for an error in the XML.
            return convertTojson.convertToJson(resultado);
        }

        [HttpGet, Route("getParametrosV2/{idLorrinix}/{id}/{isAplicacion}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getParametrosV2(string idLorrinix, string id, string isAplicacion)
        {

            

            TblParametros oProd;
            ConvertJson convertTojson = new ConvertJson();

            try
            {


                JObject resultado;

                bool aplicacion;
                if (isAplicacion == "1")
                {
                    aplicacion = true;
                }
                else
                {
                    aplicacion = false;
                }
                oProd = new TblParametros(idLorrinix);
                resultado = oProd.getParametrosV2(id, aplicacion, true);

                // A JObject carrying an Error key is a business failure, and its text becomes the
                // 400 message. Exceptions from construction or from the call are reported the same
                // way by the catch.
                if (resultado["Error"] != null) return BadRequest(resultado["Error"].ToString());
                return Ok(resultado);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }

        [HttpGet, Route("configFinanciera/{sIdLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getConfigFinanciera(string sIdLorrinix)
        {
            RNGral oRNGral = new RNGral(sIdLorrinix);
            JObject resultado = oRNGral.getConfigFinanciera();

            // Same Error-key check as getParametrosV2, but with no try block, so exceptions from
            // RNGral propagate out of the action.
            if (resultado["Error"] != null) return BadRequest(resultado["Error"].ToString());
            


            return Ok(resultado);
        }







    }
}
