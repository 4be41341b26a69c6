/*
 * Serves endpoints under the PQR prefix that read and save requests through an RNPQR created per
 * call from the route's client id and an empty second argument. Results are JObjects returned
 * unchanged with 200, and the controller does not inspect their content. An exception from the
 * business call, or from reading the body, is traced at level 11 and turned into a 400. That 400
 * has an empty body for the two reads and carries the exception message for the two writes.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ServGenerales.Negocio;
using System;
using System.Web.Http;
using System.Web.Script.Serialization;
using System.Web.Script.Services;
using WE8Generales;
using PrisaDex;



namespace ServGenerales.Controllers
{
    [RoutePrefix("PQR")]
    public class PQRController : ApiController
    {


        // Get Configuracion de las PQRS y FAQs
        [HttpGet, Route("getConfigPQRS/{sIdLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getConfigPQRS(string sIdLorrinix)
        {
            // Entry is traced with the client id; after that, only failures are traced.
            Trace.we7Trace.GetInstance.escribir(11, "getConfigPQRS", "Inicio: " + sIdLorrinix);
            

            JObject resultado;
            RNPQR oRNPQR = new RNPQR(sIdLorrinix, "");

            try
            {
                resultado = oRNPQR.getConfigPQRS();
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(11, "getConfigPQRS", "Error: " + ex.Message);
                // The exception text goes only to the trace, so the client receives a 400 with no
                // detail.
                return BadRequest();
            }

            return Ok(resultado);
        }


        [HttpGet, Route("PQR_getPqrByID/{sIdLorrinix}/{sID}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult PQR_getPqrByID(string sIdLorrinix, string sID)
        {
            Trace.we7Trace.GetInstance.escribir(11, "PQR_getPqrByID", "Inicio: " + sIdLorrinix);
            
            JObject resultado;
            RNPQR oRNPQR = new RNPQR(sIdLorrinix, "");

            try
            {
                // sID arrives as a route string and is passed on unchanged.
                resultado = oRNPQR.PQR_getPqrByID(sID);
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(11, "PQR_getPqrByID", "Error: " + ex.Message);
                return BadRequest();
            }

            return Ok(resultado);
        }


        // Add Solicitud PQRs
        [HttpPost, Route("addPQRS/{sIdLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult addPQRS([FromUri] string sIdLorrinix, [FromBody] JObject jParams)
        {
            JObject resultado;
            RNPQR oRNPQR = new RNPQR(sIdLorrinix, "");

            try
            {
                string sUsuarioActivo;
                string sUsuarioProceso;
                PQRS oPqr = new PQRS();
                // The body must hold oPqr, deserialized into PQRS by Json.NET's ToObject, plus
                // sUsuarioActivo and sUsuarioProceso. A missing key throws inside the try, and its
                // message becomes the 400 text.
                oPqr = jParams["oPqr"].ToObject<PQRS>();

                sUsuarioActivo = jParams["sUsuarioActivo"].ToString();
                sUsuarioProceso = jParams["sUsuarioProceso"].ToString();

                resultado = oRNPQR.addPQRS(oPqr,sUsuarioActivo,sUsuarioProceso);




            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(11, "addPQRS", "Error: " + ex.Message);
                return BadRequest(ex.Message);
            }

            return Ok(resultado);


        }


        // Mod Solicitud PQRs
        [HttpPost, Route("modPQRS/{sIdLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult modPQRS([FromUri] string sIdLorrinix, [FromBody] JObject jParams)
        {
            JObject resultado;
            RNPQR oRNPQR = new RNPQR(sIdLorrinix, "");

            try
            {
                string sUsuarioActivo;
                PQRS oPqr = new PQRS();
                // Same body shape as addPQRS but without sUsuarioProceso; only sUsuarioActivo
                // accompanies the modified PQRS.
                oPqr = jParams["oPqr"].ToObject<PQRS>();

                sUsuarioActivo = jParams["sUsuarioActivo"].ToString();

                resultado = oRNPQR.modPQRS(oPqr, sUsuarioActivo);




            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(11, "modPQRS", "Error: " + ex.Message);
                return BadRequest(ex.Message);
            }

            return Ok(resultado);


        }





    }
}
