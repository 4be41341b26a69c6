/*
 * Exposes create, read, update and delete operations over per-company tables for one tenant,
 * delegating to RNTablasXEmpresa. Reads return model objects, and null becomes 400 "Error no
 * controlado.". Writes unwrap the payload from a "tabla" or "columnas" key with ToObject and
 * forward the operation name from the route. They then return 200 with the resulting JSON unless
 * it carries an "Error" key, in which case that whole JSON text is the 400 message.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ServGenerales.Models.TablasXEmpresa;
using ServGenerales.Negocio;
using System.Collections.Generic;
using System.Net.Http;
using System.Web.Http;
using System.Web.Script.Services;
using WE7EncCLV;
namespace ServGenerales.Controllers
{
    [RoutePrefix("tablasxemp")]
    public class TablasXEmpresaController : ApiController
    {
        [HttpGet]
        [Route("{sIdLorrinix}")]
        public IHttpActionResult getTableros(string sIdLorrinix)
        {
            RNTablasXEmpresa rn = new RNTablasXEmpresa(sIdLorrinix);
            List<TablaXEmpresa> res = rn.getTableros();
            if (res != null)
                return Ok(res);
            else
                return BadRequest("Error no controlado.");
        }

        [HttpGet]
        [Route("{sIdLorrinix}/{sTablero}")]
        public IHttpActionResult getTablero(string sIdLorrinix, string sTablero)
        {
            RNTablasXEmpresa rn = new RNTablasXEmpresa(sIdLorrinix);
            TablaXEmpresa res = rn.getTablero(sTablero);
            if (res != null)
                return Ok(res);
            else
                return BadRequest("Error no controlado.");
        }

        [HttpPut]
        [Route("registros/{sIdLorrinix}/{sOperacion}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult CRUDRegistrosTabla(string sIdLorrinix, string sOperacion, JObject jTabla)
        {
            RNTablasXEmpresa rn = new RNTablasXEmpresa(sIdLorrinix);
            var jsonS = rn.CRUDRegistrosTabla(jTabla["tabla"].ToObject<TablaXEmpresa>(), sOperacion);
            if (jsonS["Error"] == null)
                return Ok(jsonS);
            else
                return BadRequest(jsonS.ToString());
        }

        [HttpPut]
        [Route("columnas/{sIdLorrinix}/{sTablero}/{sOperacion}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult CRUDColsTabla(string sIdLorrinix, string sTablero, string sOperacion, [FromBody]JObject jColumnas)
        {
            RNTablasXEmpresa rn = new RNTablasXEmpresa(sIdLorrinix);
            // The body must hold a "columnas" array, which is deserialized into Columna models and
            // tied to the table named in the route.
            var jsonS = rn.CRUDColumnasTabla(jColumnas["columnas"].ToObject<List<Columna>>(), sOperacion, sTablero);
            if (jsonS["Error"] == null)
                return Ok(jsonS);
            else
                return BadRequest(jsonS.ToString());
        }

        /// <summary>
        /// The literal ADD segment with POST keeps this apart from the PUT route below; for
        /// example, a PUT to tablas/{id}/ADD reaches modEliTabla with sOperacion "ADD".
        /// </summary>
        [HttpPost]
        [Route("tablas/{sIdLorrinix}/ADD")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult createTabla(string sIdLorrinix, JObject jTabla)
        {
            RNTablasXEmpresa rn = new RNTablasXEmpresa(sIdLorrinix);
            TablaXEmpresa table = jTabla["tabla"].ToObject<TablaXEmpresa>();
            var jsonS = rn.CRUDTabla(table, "ADD");
            if (jsonS["Error"] == null)
                return Ok(jsonS);
            else
                return BadRequest(jsonS.ToString());
        }

        [HttpPut]
        [Route("tablas/{sIdLorrinix}/{sOperacion}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult modEliTabla(string sIdLorrinix, string sOperacion, JObject oTabla)
        {
            RNTablasXEmpresa rn = new RNTablasXEmpresa(sIdLorrinix);
            TablaXEmpresa table = oTabla["tabla"].ToObject<TablaXEmpresa>();
            var jsonS = rn.CRUDTabla(table, sOperacion);
            if (jsonS["Error"] == null)
                return Ok(jsonS);
            else
                return BadRequest(jsonS.ToString());
        }
    }
}
