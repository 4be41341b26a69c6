/*
 * Exposes an HTTP API under the "Websites" prefix. Most actions take sIdkatios, sIdConexion and
 * sConexion from the route, build a fresh RNWebsites from sIdkatios, pass the other values and any
 * JSON body to the method of the same purpose, and wrap the returned JObject in a 200 response.
 * The controller keeps no state between requests, so calls can come in any order. The exceptions
 * are ValPago, which answers from the file system; funcionaMySQL, which goes through RNMySQL; and
 * testWebHook, which echoes its body back.
 */
using Websites.Negocio;
using Trace;
using System;
using System.Web.Http;
using System.Web.Http.Routing;
using System.Web;
using Newtonsoft.Json.Linq;
using M3;
using System.Security.Cryptography.X509Certificates;
using ServGenerales;
using System.Web.Http.Cors;
using System.Web.Http.Results;
using System.IO;
using System.Xml;

namespace Websites.Controllers
{
    /// <summary>
    /// Allows cross-origin calls from any origin, with any headers and any HTTP method, on every
    /// action in this controller.
    /// </summary>
    [EnableCors("*","*","*")]

    [RoutePrefix("Websites")]
    public class WebsitesController : ApiController
    {
        /// <summary>
        /// Routes resolve as Websites/enviarProductos/{sIdkatios}/{sIdConexion}/{sConexion}; the
        /// JSON body is handed to RNWebsites.CrearProducto unchanged.
        /// </summary>
        [HttpPost]
        [Route("enviarProductos/{sIdkatios}/{sIdConexion}/{sConexion}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult enviarProductos([FromUri] string sIdkatios, [FromUri] string sIdConexion, [FromUri] string sConexion, [FromBody] JObject jParams)
        {
            // Each request gets its own RNWebsites instance built from sIdkatios, so nothing set
            // up for one call carries over to the next.
            RNWebsites oRN = new RNWebsites(sIdkatios);
            JObject oRetorno = new JObject();
            // Trace entries at level 1 bracket the call, recording both connection values on entry
            // and a bare "Salio" on exit.
            we7Trace.GetInstance.escribir(1, "enviarProductos", "Entro " + sIdConexion + " " + sConexion);

            oRetorno = oRN.CrearProducto(sIdConexion, sConexion, jParams);
            Console.Write("prueba wbsites");
            we7Trace.GetInstance.escribir(1, "enviarProductos", "Salio");
            return Ok(oRetorno);
        }

        /// <summary>
        /// Forwards the offer-update body and both connection values to RNWebsites.actualizarOferta
        /// and returns its result as is.
        /// </summary>
        [HttpPost]
        [Route("actualizarOferta/{sIdkatios}/{sIdConexion}/{sConexion}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult actualizarOferta([FromUri] string sIdkatios, [FromUri] string sIdConexion, [FromUri] string sConexion, [FromBody] JObject jParams)
        {
            RNWebsites oRN = new RNWebsites(sIdkatios);
            JObject oRetorno = new JObject();
            oRetorno = oRN.actualizarOferta(sIdConexion, sConexion, jParams);
            return Ok(oRetorno);
        }

        /// <summary>
        /// The body parameter is named idOrden but is bound as a whole JSON object and passed
        /// through without reading any field.
        /// </summary>
        [HttpPost]
        [Route("confirmarPedido/{sIdkatios}/{sIdConexion}/{sConexion}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult confirmarPedido([FromUri] string sIdkatios, [FromUri] string sIdConexion, [FromUri] string sConexion, [FromBody] JObject idOrden)
        {
            RNWebsites oRN = new RNWebsites(sIdkatios);
            JObject oRetorno = new JObject();
            oRetorno = oRN.confirmarPedido(sIdConexion, sConexion, idOrden);
            return Ok(oRetorno);
        }

        /// <summary>
        /// The route segment is "Menu" while the action and the business method are enviarMenu;
        /// callers must use the route name.
        /// </summary>
        [HttpPost]
        [Route("Menu/{sIdkatios}/{sIdConexion}/{sConexion}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult enviarMenu([FromUri] string sIdkatios, [FromUri] string sIdConexion, [FromUri] string sConexion, [FromBody] JObject marca)
        {
            RNWebsites oRN = new RNWebsites(sIdkatios);
            JObject oRetorno = new JObject();
            oRetorno = oRN.enviarMenu(sIdConexion, sConexion, marca);
            return Ok(oRetorno);
        }

        /// <summary>
        /// Same pass-through shape as confirmarPedido, with the order object forwarded to
        /// RNWebsites.entregarPedido.
        /// </summary>
        [HttpPost]
        [Route("entregarPedido/{sIdkatios}/{sIdConexion}/{sConexion}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult entregarPedido([FromUri] string sIdkatios, [FromUri] string sIdConexion, [FromUri] string sConexion, [FromBody] JObject idOrden)
        {
            RNWebsites oRN = new RNWebsites(sIdkatios);
            JObject oRetorno = new JObject();
            oRetorno = oRN.entregarPedido(sIdConexion, sConexion, idOrden);
            return Ok(oRetorno);
        }

        /// <summary>
        /// GET with no body, so only the three route values reach RNWebsites.traerProductos.
        /// </summary>
        [HttpGet]
        [Route("traerProductos/{sIdkatios}/{sIdConexion}/{sConexion}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult traerProductos([FromUri] string sIdkatios, [FromUri] string sIdConexion, [FromUri] string sConexion)
        {
            RNWebsites oRN = new RNWebsites(sIdkatios);
            JObject oRetorno = new JObject();
            oRetorno = oRN.traerProductos(sIdConexion, sConexion);
            return Ok(oRetorno);
        }



        /// <summary>
        /// Forwards the order object to RNWebsites.cancelarOrden and returns its JObject.
        /// </summary>
        [HttpPost]
        [Route("cancelarOrden/{sIdkatios}/{sIdConexion}/{sConexion}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult cancelarOrden([FromUri] string sIdkatios, [FromUri] string sIdConexion, [FromUri] string sConexion, [FromBody] JObject idOrden)
        {
            RNWebsites oRN = new RNWebsites(sIdkatios);
            JObject oRetorno = new JObject();
            oRetorno = oRN.cancelarOrden(sIdConexion, sConexion, idOrden);
            return Ok(oRetorno);
        }

        /// <summary>
        /// GET that returns whatever JObject RNWebsites.token builds from the two connection
        /// values.
        /// </summary>
        [HttpGet]
        [Route("token/{sIdkatios}/{sIdConexion}/{sConexion}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult token([FromUri] string sIdkatios, [FromUri] string sIdConexion, [FromUri] string sConexion)
        {
            RNWebsites oRN = new RNWebsites(sIdkatios);
            JObject oRetorno = new JObject();                
            oRetorno = oRN.token(sIdConexion, sConexion);
            return Ok(oRetorno);
        }

        /// <summary>
        /// RNWebsites.auditPrds takes the body first and then sIdConexion, an argument order that
        /// differs from the other pass-through actions.
        /// </summary>
        [HttpPost]
        [Route("auditPrds/{sIdkatios}/{sIdConexion}/{sConexion}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult auditPrds([FromUri] string sIdkatios, [FromUri] string sIdConexion, [FromUri] string sConexion , [FromBody] JObject jParams)
        {
            RNWebsites oRN = new RNWebsites(sIdkatios);
            JObject oRetorno = new JObject();
            oRetorno = oRN.auditPrds(jParams, sIdConexion);
                  
            return Ok(oRetorno);
        }



        /// <summary>
        /// Adds a fourth route segment, sIdUbi, which is passed to RNWebsites.storeStatus along
        /// with the connection values.
        /// </summary>
        [HttpGet]
        [Route("storeStatus/{sIdkatios}/{sIdConexion}/{sConexion}/{sIdUbi}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult storeStatus([FromUri] string sIdkatios, [FromUri] string sIdConexion, [FromUri] string sConexion, [FromUri] string sIdUbi)
        {
            RNWebsites oRN = new RNWebsites(sIdkatios);
            JObject oRetorno = new JObject();
            oRetorno = oRN.storeStatus(sIdConexion, sConexion, sIdUbi);

            return Ok(oRetorno);
        }

       /// <summary>
       /// Same route shape as storeStatus, including sIdUbi, but answered by
       /// RNWebsites.infoMerchant.
       /// </summary>
       [HttpGet]
        [Route("infoMerchant/{sIdkatios}/{sIdConexion}/{sConexion}/{sIdUbi}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult infoMerchant([FromUri] string sIdkatios, [FromUri] string sIdConexion, [FromUri] string sConexion, [FromUri] string sIdUbi)
        {
            RNWebsites oRN = new RNWebsites(sIdkatios);
            JObject oRetorno = new JObject();
            oRetorno = oRN.infoMerchant(sIdConexion, sConexion, sIdUbi);

            return Ok(oRetorno);
        }

        /// <summary>
        /// Forwards the body to RNWebsites.limpiarProducto and returns its JObject.
        /// </summary>
        [HttpPost]
        [Route("limpiarProducto/{sIdkatios}/{sIdConexion}/{sConexion}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult limpiarProducto([FromUri] string sIdkatios, [FromUri] string sIdConexion, [FromUri] string sConexion, [FromBody] JObject jParams )
        {
            RNWebsites oRN = new RNWebsites(sIdkatios);
            JObject oRetorno = new JObject();
            oRetorno = oRN.limpiarProducto(sIdConexion, sConexion, jParams);

            return Ok(oRetorno);
        }


        /// <summary>
        /// Only sIdkatios is in the route. The response is the request body itself, so a caller can
        /// see exactly what arrived.
        /// </summary>
        [HttpPost]
        [Route("testWebHook/{sIdkatios}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult testWebHook([FromUri] string sIdkatios, [FromBody] JObject jParams)
        {
            RNWebsites oRN = new RNWebsites(sIdkatios);
            JObject oRetorno = new JObject();
            // ------- CARGA DE PARAMETROS - -------
            oRetorno = jParams;
            // Logs the full body text at trace level 1.
            we7Trace.GetInstance.escribir(1, "testWebHook", jParams.ToString());
            return Ok(oRetorno);
        }

        /// <summary>
        /// Fixed route with no route parameters. The body must carry a "query" property, which is
        /// handed to executeSelect on the instance returned by RNMySQL.Instance().
        /// </summary>
        [HttpPost]
        [Route("funcionaMySQL")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult funcionaMySQL( [FromBody] JObject jParams)
        {
            RNMySQL oRN = RNMySQL.Instance();
            JObject oRetorno = new JObject();
            try
            {
              // If "query" is absent, the indexer yields null and ToString throws. That exception,
              // like any thrown by executeSelect, lands in the catch below.
              oRetorno = oRN.executeSelect(jParams["query"].ToString());
            }
            catch(Exception e)
            {
                // Failures still return 200, with a body such as {"error": "<message>"} instead of
                // the query result.
                oRetorno = new JObject(new JProperty("error", e.Message));
            }

            Console.WriteLine("json");
                return Ok(oRetorno);
        }

        /// <summary>
        /// Amount and phone arrive as route strings and are forwarded unparsed.
        /// RNWebsites.getLinkPago returns text, not a JObject.
        /// </summary>
        [HttpGet]
        [Route("getLinkPago/{sIdkatios}/{sIdConexion}/{sIdTRX}/{sMonto}/{sCelular}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getLinkPago([FromUri] string sIdkatios, [FromUri] string sIdConexion, [FromUri] string sIdTRX, [FromUri] string sMonto, [FromUri] string sCelular)
        {
            RNWebsites oRN = new RNWebsites(sIdkatios);
            JToken oRet = new JObject();
            XmlDocument doc = new XmlDocument();

         string  sRespuesta = oRN.getLinkPago(sIdConexion, sIdTRX,sMonto,sCelular);
         
            // The returned text must be a JSON object; JObject.Parse throws on anything else,
            // including an array.
            return Ok(JObject.Parse(sRespuesta));
        }


        /// <summary>
        /// Reports a payment status from the presence of a file on disk, not through RNWebsites.
        /// </summary>
        [HttpGet]
        [Route("ValPago/{sIdkatios}/{sIdConexion}/{sId}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult ValPago([FromUri] string sIdkatios, [FromUri] string sIdConexion, [FromUri] string sId)
        {
            string salida;
            
            try { 
                // The file key is the third dash-separated segment of sId. For example, "A-B-C"
                // gives "C", while "A-B" has no index 2 and falls through to the catch.
                string myxml = sId.Split('-')[2];
                // The PathXmls setting is concatenated directly with "V_", so it must already end
                // with a path separator. With "C" the checked name is PathXmls + "V_C.xml".
                if (File.Exists(System.Configuration.ConfigurationManager.AppSettings["PathXmls"] + "V_" + myxml + ".xml")) {
                    salida = "{ \"RESPUESTA\": \"OK\",\"IDNHUBEX\": \"" + sId + "\",\"ESTADO\": \"Aprobado\"   }";
                }else
                {
                    salida = "{ \"RESPUESTA\": \"OK\",\"IDNHUBEX\": \"" + sId + "\",\"ESTADO\": \"Pendiente\"   }";
                }

            }
            catch (Exception)
            {       

                 // Any failure inside the try, such as too few segments in sId, gives RESPUESTA
                 // ERROR while ESTADO stays Pendiente.
                 salida = "{ \"RESPUESTA\": \"ERROR\",\"IDNHUBEX\": \"" + sId + "\",\"ESTADO\": \"Pendiente\"   }";

            }


            // The reply is built as literal JSON text with sId embedded, then parsed so it goes
            // out as a JObject.
            return Ok(JObject.Parse(salida));
        }


        /// <summary>
        /// Forwards the body to RNWebsites.relacionarProductos and returns its JObject.
        /// </summary>
        [HttpPost]
        [Route("relacionarProductos/{sIdkatios}/{sIdConexion}/{sConexion}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult relacionarProductos([FromUri] string sIdkatios, [FromUri] string sIdConexion, [FromUri] string sConexion, [FromBody] JObject jParams)
        {
            RNWebsites oRN = new RNWebsites(sIdkatios);
            JObject oRetorno = new JObject();
            oRetorno = oRN.relacionarProductos(sIdConexion, sConexion, jParams);
            return Ok(oRetorno);
        }

        /// <summary>
        /// Calls RNWebsites.Multistore (capital M) and returns its JObject directly.
        /// </summary>
        [HttpPost]
        [Route("multistore/{sIdkatios}/{sIdConexion}/{sConexion}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult multistore([FromUri] string sIdkatios, [FromUri] string sIdConexion, [FromUri] string sConexion, [FromBody] JObject jParams)
        {
            RNWebsites oRN = new RNWebsites(sIdkatios);
                
            JObject oRetorno = oRN.Multistore(sIdConexion, sConexion, jParams);
            return Ok(oRetorno);
        }


        /// <summary>
        /// Takes only sIdkatios from the route. The transaction id is read from the request's
        /// combined parameters, not from a bound argument.
        /// </summary>
        [HttpPost]
        [Route("GenerarHelisa/{sIdkatios}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult GenerarHelisa([FromUri] string sIdkatios)
        {
                RNWebsites oRN = new RNWebsites(sIdkatios);
            // HttpContext.Current.Request.Params merges the query string, form fields, cookies and
            // server variables, so "trx" may come from any of them. It must be present, since
            // ToString is called on the looked-up value.
            HttpRequest oReq = HttpContext.Current.Request;
            string trx = oReq.Params["trx"].ToString();

            oRN.GenerarHelisa(sIdkatios, trx );

            // Replies with the fixed string "Ok" whatever GenerarHelisa does, since its result, if
            // any, is not read.
            return Ok("Ok");
        }


    }

}
