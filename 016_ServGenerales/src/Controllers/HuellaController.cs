/*
 * Serves the Huella routes. Each action reads its inputs from HttpRequest.Params rather than from
 * the route or body. It hands them to an RNGeneral built from the route's idLorrinix and converts
 * the XmlDocument it returns into a JSON string. A null XML result becomes a bodiless 400, whether
 * it comes from a missing parameter or from the business call.
 */
using RenveRex;
using Newtonsoft.Json.Linq;
using ServGenerales.Negocio;
using System;
using System.Linq;
using System.Security.Cryptography;
using System.Timers;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Web.Script.Serialization;
using PrisaDex;
using System.Xml;
using Newtonsoft.Json;
using WE8Generales;
using System.Web.Script.Services;
using System.Net.Http.Headers;
using WE8Persistencia;

namespace ServGenerales.Controllers
{
    [RoutePrefix("Huella")]
    public class HuellaController : ApiController
    {

        public string getIp()
        {
            string ip = null;

            ip = System.Web.HttpContext.Current.Request.ServerVariables["HTTP_X_FORWARDED_FOR"];

            if (string.IsNullOrEmpty(ip))
            {
                ip = System.Web.HttpContext.Current.Request.ServerVariables["REMOTE_ADDR"];
            }
            else
            {
                ip = ip.Split(',').Last().Trim();
            }
            return (ip);
        }

        /// <summary>
        /// HttpRequest.Params merges query string, form fields, cookies and server variables, so
        /// Ndoc is not a route segment. Without it, the business layer is never called and
        /// resultado_XML stays null.
        /// </summary>
        [HttpGet, Route("ValidarHuella/{idLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult ValidarHuella(string idLorrinix)
        {
            string Ndoc = "";
            string resultado = "";
            XmlDocument resultado_XML = null;
            RNGeneral RNGral = new RNGeneral(idLorrinix);

            ConvertJson convertTojson = new ConvertJson();

            HttpRequest httpRequest = HttpContext.Current.Request;
            if (httpRequest.Params["Ndoc"] != null)
            {
                Ndoc = (httpRequest.Params["Ndoc"]).ToString();
                resultado_XML = RNGral.ValidarHuella(Ndoc);                

            }

            if (resultado_XML == null)
            {
                return BadRequest();
                
            }

            // The conversion produces a string, so Ok serializes it as a JSON string value rather
            // than as a nested object.
            resultado = convertTojson.convertXMLToJson(resultado_XML);


            return Ok(resultado);

        }
            
        /// <summary>
        /// Tdoc, Ndoc and PHuella must all be present in the request parameters. If any one is
        /// missing, only a trace line is written, no enrolment call happens and the response is
        /// 400.
        /// </summary>
        [HttpPost, Route("EnrolarPersona/{idLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult EnrolarPersona(string idLorrinix)
        {
            Trace.we7Trace.GetInstance.escribir(0, "EnrolarPersona", "Entro");
            string Tdoc = "";
            string Ndoc = "";
            string PHuella = "";
            HttpRequest httpRequest = HttpContext.Current.Request;
            RNGeneral RNGral = new RNGeneral(idLorrinix);
            ConvertJson convertTojson = new ConvertJson();
            string resultado = "";
            XmlDocument resultado_XML = null;

            Trace.we7Trace.GetInstance.escribir(0, "EnrolarPersona", Tdoc);
            Trace.we7Trace.GetInstance.escribir(0, "EnrolarPersona", Ndoc);
            Trace.we7Trace.GetInstance.escribir(0, "EnrolarPersona",PHuella);
            if (httpRequest.Params["Tdoc"] != null && httpRequest.Params["Ndoc"] != null && httpRequest.Params["PHuella"] != null)
            {
                Tdoc = (httpRequest.Params["Tdoc"]).ToString();
                Ndoc = (httpRequest.Params["Ndoc"]).ToString();
                PHuella = (httpRequest.Params["PHuella"]).ToString();
                Trace.we7Trace.GetInstance.escribir(0, "EnrolarPersona", Tdoc);
                Trace.we7Trace.GetInstance.escribir(0, "EnrolarPersona", Ndoc);
                // A fixed marker is traced in place of the PHuella content, so the received value
                // itself is not written to the trace.
                Trace.we7Trace.GetInstance.escribir(0, "EnrolarPersona", "PHuella recibida");
                resultado_XML = RNGral.EnrolarPersona(Tdoc, Ndoc, PHuella);

            }
            else
            {
                Trace.we7Trace.GetInstance.escribir(0, "EnrolarPersona", "No existe un parametro");
            }

            // A null here also covers a business call that returned no document, so both failure
            // paths produce the same bodiless 400.
            if (resultado_XML == null)
            {
                return BadRequest();

            }

            resultado = convertTojson.convertXMLToJson(resultado_XML);


            return Ok(resultado);

        }

    }

   


}
