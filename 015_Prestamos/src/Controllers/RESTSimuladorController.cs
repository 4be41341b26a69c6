/*
 * Serves the loan simulator's users, configuration headers and configuration details under the
 * simulador prefix. Each controller instance builds one RNSimulador, and every action delegates to
 * it and maps the result to HTTP. An XML reply whose RESPUESTA/ERROR is 0, a nonzero id, true or a
 * non-null result becomes 200, and anything else becomes 400 with a message. Only the two GET
 * actions catch exceptions, returning their message as 400.
 */
using System;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Web.Script.Serialization;
using System.Xml;
using Newtonsoft.Json.Linq;
using WE8Generales;
using Prestamos.Negocio;
using RenveRex;
using PrisaDex;
using System.Web.Script.Services;
using Contable;
using Prestamos.Models;
using ServGenerales.Models;
using Trace;
using Microsoft.VisualBasic;
using Prestamos.Negocio.Simulador;
using Prestamos.Models.Simulador;

namespace Prestamos.Controllers
{
    [RoutePrefix("simulador")]
    public class RESTSimuladorController : ApiController
    {
        /// <summary>
        /// Built in the constructor and used by every action of this instance. Web API creates a
        /// controller per request by default, so it is not shared across requests.
        /// </summary>
        private readonly RNSimulador sim;

        public RESTSimuladorController()
        {
            sim = new RNSimulador();
        }

        [HttpGet]
        [Route("GetConfiguracionesByCorreo")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult GetConfiguracionesByCorreo()
        {
            var request = HttpContext.Current.Request;
            // The mail address comes from Request.Params rather than the route. When absent it is
            // null and is passed on to GetUsuarioByCorreo as is.
            string correo = request.Params["mail"];
         
            System.Console.WriteLine("Received GET(POST) request with correo='{0}'", correo);
            try
            {
                // A null user and any exception both become 400, and the exception case carries
                // e.Message.
                SimUsuarios resp = sim.GetUsuarioByCorreo(correo);
                if (resp == null)
                {
                    return BadRequest("Error al cargar información, por favor validar.");
                }
                return Ok(resp);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }

        [HttpPost]
        [Route("configuraciones/usuarios")]
        public IHttpActionResult PostAddUsuarios([FromBody] SimUsuarios s)
        {
            XmlDocument retorno = sim.AddUsuario(s);
            // The leading slash makes the XPath start at the document root. ERROR is compared as
            // text, so only exactly 0 is success; otherwise DESCRIPCION is appended to the
            // message.
            if (retorno.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else
            {
                return BadRequest("Error en peticion para crear usuario: " + retorno.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }

        [HttpPost]
        [Route("PostEncabezadoConfiguracion")]
        public IHttpActionResult PostEncabezadoConfiguracion([FromBody] SimEncConfiguraciones s)
        {
            // The returned ulong is taken as the new header's id: 0 means failure, and any other
            // value is sent back in the 200 body.
            ulong retorno = sim.AddEncConfiguracion(s);
            if (retorno != 0)
            {
                return Ok(retorno);
            }
            else
            {
                return BadRequest("Error en peticion para crear encabezado de configuracion");
            }
        }



        [HttpPut]
        [Route("configuraciones")]
        public IHttpActionResult PutEncabezadoConfiguracion([FromBody] SimEncConfiguraciones s)
        {
            if (sim.UpdateEncConfiguracion(s))
            {
                return Ok();
            }
            else
            {
                return BadRequest("Error en peticion para actualizar encabezado de configuracion");
            }
        }

      

        [HttpPut]
        [Route("configuraciones/detalle")]
        public IHttpActionResult PutDetalleConfiguracion([FromBody] SimDetConfiguraciones s)
        {
            // Follows the same pattern as the header update, with UpdateDecConfiguration reporting
            // success as a bool.
            if (sim.UpdateDecConfiguracion(s))
            {
                return Ok();
            }
            else
            {
                return BadRequest("Error en peticion para actualizar detalle de configuracion");
            }
        }
        [HttpGet]
        [Route("get_config_by_id/{id_config}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult get_config_by_id(string id_config)
        {
            try
            {
                XmlDocument resp = sim.get_config_by_id(id_config);
                if (resp == null)
                {
                    return BadRequest("Error al cargar información, por favor validar.");
                }
                ConvertJson convert = new ConvertJson();
                // The configuration XML first becomes JSON text, and Ok then serializes that
                // string again. A JSON client therefore receives a quoted string to parse rather
                // than an object.
                return Ok(convert.convertXMLToJson(resp));
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }

    }
}
