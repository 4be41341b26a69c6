/*
 * Provides two GET endpoints that fetch CRUD definitions for an entity through RNCrud, which is
 * created for each request from the idLorrinix route segment.
 */
using System;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Web.Http.Results;
using System.Web.Script.Services;
using Newtonsoft.Json.Linq;
using ServGenerales.Models;
using ServGenerales.Negocio;
using WE8Generales;

namespace ServGenerales.Controllers
{
    [RoutePrefix("crud")]
    public class CrudController : ApiController
    {

        [HttpGet]
        [Route("{idLorrinix}/{idEntidad}")]
        public IHttpActionResult getCrudByEntidad(string idLorrinix, string idEntidad)
        {
            JObject jRetorno = new JObject();

            RNCrud rnCrud = new RNCrud(idLorrinix);

            jRetorno = rnCrud.getCrudByEntidad(idEntidad);
            
            // A result carrying an "Error" property becomes a 400 containing only that value; any
            // other JObject is returned unchanged.
            if (jRetorno["Error"] != null)
                return BadRequest(jRetorno["Error"].ToString());
            else
                return Ok(jRetorno);
        }
        
        [HttpGet]
        [Route("forms/{idLorrinix}/{idEntidad}")]
        public IHttpActionResult getAdvancedCrudByEntidad(string idLorrinix, string idEntidad)
        {
            RNCrud rnCrud = new RNCrud(idLorrinix);

            try
            {
                // The idEntidad segment is passed to getCrudByIdForm. Failures arrive as
                // exceptions and are turned into a 400 with the exception message.
                var jForm = rnCrud.getCrudByIdForm(idEntidad);
                
                return Ok(jForm);
            }
            catch(Exception e)
            {
                return BadRequest(e.Message);
            }
        }
    }
}
