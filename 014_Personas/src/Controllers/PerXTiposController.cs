#pragma warning disable 1591

namespace Personas.Controllers
{
    using Newtonsoft.Json.Linq;
    using Personas.Models.Tipos;
    using Personas.Negocio;
    using System.Web;
    using System.Web.Http;
    using System.Web.Script.Serialization;
    using System.Web.Script.Services;
    using System.Xml;
    using Trace;
    using WE8Generales;
    using System;


    /// <summary>
    /// Controlador de personas por tipo.
    /// </summary>
    [RoutePrefix("PerXTipos")]
    public class PerXTiposController : ApiController
    {

        /// <summary>
        /// Función que busca una persona por tipo a partir de su documento.
        /// </summary>
        /// <param name="sIdKatios">Identificador de catios.</param>
        /// <param name="Request">
        /// Params del REQUEST:
        ///     • NDOC: Número de documento de la PerXTipo.
        ///     • TDOC: Tipo de documento de la PerXTipo.
        ///     • TIPO: Tipo de PerXTipo.
        /// </param>
        /// <returns>
        /// Datos de la PerXTipo encontrada.
        /// </returns>
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [HttpGet]
        [Route("getBusquedaPersonaXTipo/{sIdKatios}")]
        public IHttpActionResult getBusquedaPersonaXTipo(string sIdKatios)
        {
			// The identifier from the route is passed straight to the business layer. Each request
			// builds its own RNPerxTipo, so nothing is shared between calls.
			RNPerxTipo objRNPerxTipo = new RNPerxTipo(sIdKatios);
			HttpRequest Request = HttpContext.Current.Request;

			// Request.Params merges the query string, form, cookies and server variables. If a key
			// is absent, Params returns null and ToString throws, so NDOC, TDOC and TIPO are all
			// required.
			string  NDOC = Request.Params["NDOC"].ToString();
			string  TDOC = Request.Params["TDOC"].ToString();
			string  TIPO = Request.Params["TIPO"].ToString();
			XmlDocument XMLData;

			PerXTipo PerXTipoRespuesta = new PerXTipo();

			// The argument order is TDOC, NDOC, TIPO, which differs from the order they are read
			// in above. Keep this order when adding or renaming parameters.
			XMLData = objRNPerxTipo.GetPersonasXTipo(TDOC, NDOC, TIPO);

			//Se comprueba si no hay ningún error para realizar la consulta y continuar con la ejecución del servicio.
			if (XMLData.SelectSingleNode("/RESPUESTA/ERROR") == null)
			{
				// serializarFromXML is called on an empty instance and its result replaces that
				// instance, so the object created above is only used as the receiver of the call.
				PerXTipoRespuesta = PerXTipoRespuesta.serializarFromXML(XMLData);
				return Ok(PerXTipoRespuesta);
			}
			else
			{
				//Comprobar si existe descripción de error
				if (XMLData.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
				{
					//Siempre y cuando sea un error de log normal controlado por entidades, se llevará a cabo su tratamiento por tanto el mensaje de error siempre vendrá incluido en el body del HTTP, pero solo se incluirá la descripción
					//del mismo en la salida del HTTP.            
					return BadRequest(XMLData.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
				}
				else
				{
					return BadRequest("Error sin identificar.");
				}
			}
        }

        /// <summary>
        /// Función que obtiene las personas por tipo
        /// </summary>
        /// <param name="sIdKatios">Id katios</param>
        /// <param name="Request"><para>Request con los siguientes parámetros:</para>
        /// <para>• NOMBRE: Nombre de la persona a buscar.</para>
        /// <para>• TIPO: Tipo de la persona X.</para>
        /// </param>
        /// <returns>Datos de las personas que cumplen los parámetros de busqueda en formato JSON.</returns>
        /// <remarks>Función que obtiene las personas por tipo</remarks>
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [HttpGet]
        [Route("GetPersonasXTipoBYNombre/{sIdKatios}")]
        public IHttpActionResult GetPersonasXTipoBYNombre(string sIdKatios)
        {
            RNPerxTipo objRN = new RNPerxTipo(sIdKatios);
            XmlDocument lo_strRespuesta;
            HttpRequest Request = HttpContext.Current.Request;
            // NOMBRE and TIPO must both be present, because a missing key makes ToString throw
            // before any query is run.
            string Nombre = Request.Params["NOMBRE"].ToString();
            string Tipo = Request.Params["TIPO"].ToString();
            ConvertJson convertJson = new ConvertJson();

            // In the GET actions, the mere presence of an ERROR node marks failure, whatever its
            // content. This differs from the POST actions, which compare its text to "0".
            lo_strRespuesta = objRN.GetPersonasXTipoBYNombre(Nombre, Tipo);

            //Se comprueba si no hay ningún error para realizar la consulta y continuar con la ejecución del servicio.
            if (lo_strRespuesta.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                // The XML reply is converted to JSON as a whole, including the RESPUESTA root.
                // Clients receive that structure rather than a typed model.
                return Ok(convertJson.convertXMLToJson(lo_strRespuesta));
            }
            else
            {
                //Comprobar si existe descripción de error
                if (lo_strRespuesta.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    //Siempre y cuando sea un error de log normal controlado por entidades, se llevará a cabo su tratamiento por tanto el mensaje de error siempre vendrá incluido en el body del HTTP, pero solo se incluirá la descripción
                    //del mismo en la salida del HTTP.            
                    return BadRequest(lo_strRespuesta.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error sin identificar.");
                }
            }
        }

        /// <summary>
        /// Función que obtiene los perTipoDef
        /// </summary>
        /// <param name="id_katios">Id katios</param>
        /// <param name="Request"><para>Request con los siguientes parámetros:</para>
        /// <para>• tipo: Tipo de perTipoDef.</para>
        /// </param>
        /// <returns>Datos de perTipoDef en formato JSON.</returns>
        /// <remarks>Función que obtiene los perTipoDef</remarks>
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [HttpGet]
        [Route("getPerTipoDef/{id_katios}")]
        public IHttpActionResult getPerTipoDef(string id_katios)
        {
            RNPerxTipo objRN = new RNPerxTipo(id_katios);
            XmlDocument lo_strRespuesta;
            HttpRequest Request = HttpContext.Current.Request;
            // The key is the lowercase "tipo". Params lookup ignores case, so "TIPO" is accepted
            // as well.
            string tipo = Request.Params["tipo"].ToString();
            ConvertJson convertJson = new ConvertJson();

            lo_strRespuesta = objRN.getPerTipoDef(tipo);

            //Se comprueba si no hay ningún error para realizar la consulta y continuar con la ejecución del servicio.
            if (lo_strRespuesta.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                return Ok(convertJson.convertXMLToJson(lo_strRespuesta));
            }
            else
            {
                //Comprobar si existe descripción de error
                if (lo_strRespuesta.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    //Siempre y cuando sea un error de log normal controlado por entidades, se llevará a cabo su tratamiento por tanto el mensaje de error siempre vendrá incluido en el body del HTTP, pero solo se incluirá la descripción
                    //del mismo en la salida del HTTP.            
                    return BadRequest(lo_strRespuesta.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error sin identificar.");
                }
            }
        }

        /// <summary>
        /// Función que obtiene los perXTipos
        /// </summary>
        /// <param name="id_katios">Id katios</param>
        /// <param name="Request"><para>Request con los siguientes parámetros:</para>
        /// <para>• perXTipo: Datos de perXTipo en formato JSON.</para>
        /// </param>
        /// <returns>Datos de perXTipo en formato JSON.</returns>
        /// <remarks>Función que obtiene los perXTipos</remarks>
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [HttpGet]
        [Route("getPerXTipo/{id_katios}")]
        public IHttpActionResult getPerXTipo(string id_katios)
        {
            RNPerxTipo objRN = new RNPerxTipo(id_katios);
            PerXTipo perXTipo;
            XmlDocument lo_strRespuesta;
            HttpRequest Request = HttpContext.Current.Request;    
		    // The perXTipo value arrives as a JSON string in the request parameters of a GET
		    // request, not in the body. If the parameter is absent, JObject.Parse receives null
		    // and throws. If it is present but malformed, it throws a JsonReaderException.
		    perXTipo = JObject.Parse(Request.Params["perXTipo"]).ToObject<PerXTipo>();
			ConvertJson convertJson = new ConvertJson();
            lo_strRespuesta = objRN.getPerXTipo(perXTipo);

            //Se comprueba si no hay ningún error para realizar la consulta y continuar con la ejecución del servicio.
            if (lo_strRespuesta.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                return Ok(convertJson.convertXMLToJson(lo_strRespuesta));
            }
            else
            {
                //Comprobar si existe descripción de error
                if (lo_strRespuesta.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    //Siempre y cuando sea un error de log normal controlado por entidades, se llevará a cabo su tratamiento por tanto el mensaje de error siempre vendrá incluido en el body del HTTP, pero solo se incluirá la descripción
                    //del mismo en la salida del HTTP.            
                    return BadRequest(lo_strRespuesta.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error sin identificar.");
                }
            }
        }

        /// <summary>
        /// This action saves the assignment described by the JSON body. A null body makes
        /// data.ToObject throw before the data layer is called.
        /// </summary>
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [HttpPost]
        [Route("auPerXTipo/{id_katios}")]
        public IHttpActionResult auPerXTipo([FromUri] String id_katios, [FromBody] JObject data)
        {
            RNPerxTipo objRP = new RNPerxTipo(id_katios);
            XmlDocument doc;
            // JSON properties that do not match PerXTipo members are ignored by ToObject. Members
            // that are missing from the JSON keep their default values.
            PerXTipo per = data.ToObject<PerXTipo>();
            doc = objRP.auPerXTipo(per);
            // Unlike the GET actions, success here needs an ERROR node whose text is exactly "0";
            // any other value, including "1" or an empty string, is reported as a bad request.
            // SelectSingleNode returns null when the node is absent, so a reply without
            // /RESPUESTA/ERROR throws instead of returning a response.
            if (doc.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
            {
                // This assumes DESCRIPCION is present whenever ERROR is not "0"; if it is absent,
                // reading InnerText throws a NullReferenceException.
                return BadRequest(doc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return Ok();
            }
         }

        /// <summary>
        /// This action deletes the assignment described by the JSON body. The record to remove is
        /// identified entirely by the fields of the deserialized PerXTipo.
        /// </summary>
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [HttpPost]
        [Route("delPerXTipo/{id_katios}")]
        public IHttpActionResult delPerXTipo([FromUri] String id_katios, [FromBody] JObject data)
        {
            RNPerxTipo objRP = new RNPerxTipo(id_katios);
            XmlDocument doc;
            PerXTipo per = data.ToObject<PerXTipo>();
            doc = objRP.delPerXTipo(per);
            // Deletion uses the same rule as auPerXTipo: only an ERROR node containing exactly "0"
            // counts as success, and an absent ERROR node throws before any response is built.
            if (doc.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
            {
                // There is no fallback message here. A missing DESCRIPCION node throws, whereas
                // the GET actions answer "Error sin identificar." in that case.
                return BadRequest(doc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return Ok();
            }
        }
    }
}
