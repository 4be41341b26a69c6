/*
 * Exposes HTTP endpoints under the "M3Maestro" route prefix for product catalog lookups,
 * classifications, locations, price lists, promotions, payment and shipping forms, and order
 * validations. Each action takes a tenant id from the route or body, builds a fresh RNM3Maestro
 * (RNGral for classifications), calls one method, and maps the result to an HTTP response. Most of
 * those methods return an XmlDocument rooted at RESPUESTA. Depending on the action, success means
 * no RESPUESTA/ERROR node (often also a required data node), ERROR text equal to "0", or simply a
 * non-null document. Successful XML becomes a JSON string through ConvertJson or is deserialized
 * into a model object, and failures return RESPUESTA/DESCRIPCION or a fixed Spanish message as a
 * 400. Nothing is shared between requests, because every action creates its own objects.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Xml;
using System.Web.Script.Serialization;
using System.Web.Script.Services;
using M3.Negocio;
using M3.Models.Maestro;
using WE8Generales;
using Newtonsoft.Json.Linq;
using System.Net.Http.Formatting;
using System.Net.NetworkInformation;
using System.IO;
using M3.Models.Promociones;

namespace M3.Controllers
{
    /// <summary>
    /// Route templates bind the tenant id by name, so the parameter is sIdLorrinix, idLorrinix or
    /// id_lorrinix depending on the action, and each must match its own template exactly. IU_Hub is
    /// the one action that reads the id from the body instead. Optional inputs are read from
    /// HttpContext.Current.Request.Params, which merges query string, form, cookies and server
    /// variables and only exists when hosted under ASP.NET/IIS. Whenever an action returns a JSON
    /// string through Ok, the JSON formatter sends it as a quoted string that clients must parse a
    /// second time.
    /// </summary>
    [RoutePrefix("M3Maestro")]
    public class M3MaestroController : ApiController
    {

        #region addproducto
        /// <summary>
        /// Metodo Para Agregar Productos
        /// </summary>
        /// <param name="sIdLorrinix"></param>
        /// <returns></returns>
        [HttpPost]
        [Route("addProducto/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult addProducto([FromUri]string sIdLorrinix, [FromBody]JObject jParams)
        {
            // Only this action wraps its work in try/catch, so any exception below becomes a 400
            // whose body is the exception message rather than a server error.
            try
            {
                //Datos generales
                string sTdocUsuario = jParams["sTdocUsuario"].ToString();
                string sNdocUsuario = jParams["sNdocUsuario"].ToString();
                // ToObject maps the nested "oM3PrdGrp" JSON object onto the product model using
                // Json.NET's default property matching, so the client's property names must match
                // the model's.
                M3PrdGrp oM3PrdGrp = jParams["oM3PrdGrp"].ToObject<M3.Models.Maestro.M3PrdGrp>();
                // Defaults to false when the body has no "disabledWeb" key, so older callers that
                // never send the flag keep the previous behaviour.
                bool disabledWeb = false;
                //Instancias
                RNM3Maestro oRNM3Maestro = new RNM3Maestro(sIdLorrinix);
                XmlDocument xmlDoc;
                ConvertJson jConvertJson = new ConvertJson();
                // The key is only parsed when present. bool.Parse is case-insensitive, so a JSON
                // true (whose ToString is "True") or the text "false" both work, while "1" throws
                // FormatException and ends up as a 400 with that message.
                if (jParams["disabledWeb"] != null)
                {
                    disabledWeb = bool.Parse(jParams["disabledWeb"].ToString());
                }


                // The business layer receives the whole product model plus the flag and returns
                // its RESPUESTA document, which decides the outcome below.
                xmlDoc = oRNM3Maestro.addProducto(oM3PrdGrp, disabledWeb);
                // Here success is ERROR text exactly "0", not the absence of ERROR as in the
                // read-only actions. A reply without an ERROR node makes InnerText throw, and the
                // catch turns that into a 400.
                if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                {
                    // DESCRIPCION is checked before use so a failure reply without it still
                    // produces a readable 400 instead of an exception.
                    if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                    {
                        return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                    }
                    else
                    {
                        return BadRequest("Error sin especficar.");
                    }
                }
                else
                {
                    // On success the whole RESPUESTA document, including its ERROR "0" node, is
                    // converted to a JSON string and sent back.
                    return Ok(jConvertJson.convertXMLToJson(xmlDoc));
                }

                
            }
            catch (Exception ex)
            {
                // Only the exception message is returned; the stack trace and inner exceptions are
                // not included in the response.
                return BadRequest(ex.Message);
            }
        }
        #endregion

        #region Clasificacion productos

        /// <summary>
        /// Metodo /M3GetClasificacion/{sIdLorrinix}/{sTipo}
        /// 
        /// 
        /// </summary>
        /// <param name="sIdLorrinix"></param>
        /// <returns></returns>
        [HttpGet]
        [Route("M3GetClasificacion/{sIdLorrinix}/{sTipo}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult M3GetClasificacion(string sIdLorrinix, string sTipo)
        {
            // Classifications come from the shared RNGral business class rather than RNM3Maestro,
            // and it is also created per call from the tenant id.
            ServGenerales.Negocio.RNGral RNGral;
            ConvertJson jConvertJson = new ConvertJson();
            XmlDocument xmlDoc = new XmlDocument();

            RNGral = new ServGenerales.Negocio.RNGral(sIdLorrinix);
            // sTipo is passed through unchanged from the route segment, so the business layer
            // decides which classification set it means.
            xmlDoc = RNGral.M3GetClasificacion(sTipo);

            // Three conditions must all hold: no ERROR node, a CLASIFICACIONES node, and at least
            // one CATEGORIA child. A reply with an empty CLASIFICACIONES therefore falls into the
            // else branch and, lacking DESCRIPCION, returns "No hay informacion."
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlDoc.SelectSingleNode("/RESPUESTA/CLASIFICACIONES") != null && xmlDoc.SelectNodes("/RESPUESTA/CLASIFICACIONES/CATEGORIA").Count > 0)
            {
                string sResultado = jConvertJson.convertXMLToJson(xmlDoc);
                return Ok(sResultado);
            }
            else
            {
                // Error and empty replies share this branch, so a 400 can mean either a business
                // error with a description or simply no data.
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }

        /// <summary>
        /// Metodo /M3GetClasificacion/{sIdLorrinix}
        /// </summary>
        /// <param name="sIdLorrinix"></param>
        /// <returns></returns>
        [HttpGet]
        [Route("M3GetClasificacion/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult M3GetClasificacion(string sIdLorrinix)
        {
            // This overload answers the shorter route without a type segment; Web API tells the
            // two apart by segment count.
            ServGenerales.Negocio.RNGral RNGral;
            ConvertJson jConvertJson = new ConvertJson();
            XmlDocument xmlDoc = new XmlDocument();

            RNGral = new ServGenerales.Negocio.RNGral(sIdLorrinix);
            // Without a type segment the classification set is fixed to "ECOMMERCE"; the rest of
            // the flow is identical to the overload above.
            xmlDoc = RNGral.M3GetClasificacion("ECOMMERCE");

            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlDoc.SelectSingleNode("/RESPUESTA/CLASIFICACIONES") != null && xmlDoc.SelectNodes("/RESPUESTA/CLASIFICACIONES/CATEGORIA").Count > 0)
            {
                string sResultado = jConvertJson.convertXMLToJson(xmlDoc);
                return Ok(sResultado);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }

        /// <summary>
        /// Metodo /M3GetListaProdByClasificacion/{sIdLorrinix}/{sCategoria}
        /// </summary>
        /// <param name="sIdLorrinix"></param>
        /// <returns></returns>
        [HttpGet]
        [Route("M3GetListaProdByClasificacion/{sIdLorrinix}/{sCategoria}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult M3GetListaProdByClasificacion(string sIdLorrinix, string sCategoria)
        {
            // Lists the products of one category given as a route segment, so the category value
            // cannot contain characters that break a URL path.
            RNM3Maestro RNM3Maestro;
            ConvertJson jConvertJson = new ConvertJson();
            XmlDocument xmlDoc = new XmlDocument();

            RNM3Maestro = new RNM3Maestro(sIdLorrinix);
            xmlDoc = RNM3Maestro.M3GetListaProdByClasificacion(sCategoria);

            // Success needs no ERROR node and at least one M3GRP node; a well-formed reply with
            // zero products is reported as a 400 "No hay informacion."
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlDoc.SelectSingleNode("/RESPUESTA/M3GRP") != null)
            {
                string sResultado = jConvertJson.convertXMLToJson(xmlDoc);
                return Ok(sResultado);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }

        /// <summary>
        /// Metodo /M3GetListaProdByNombre/{sIdLorrinix}/{sNombre}
        /// </summary>
        /// <param name="sIdLorrinix"></param>
        /// <returns></returns>
        [HttpGet]
        [Route("M3GetListaProdByNombre/{sIdLorrinix}/{sNombre}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult M3GetListaProdByNombre(string sIdLorrinix, string sNombre)
        {
            RNM3Maestro RNM3Maestro;
            ConvertJson jConvertJson = new ConvertJson();
            XmlDocument xmlDoc = new XmlDocument();
            // Reads optional filters from the request because the route only carries tenant and
            // name.
            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            // IdLista and idUbicacion are not defaulted here; when absent they reach the business
            // layer as null.
            string IdLista = oHttpRequest.Params["IdLista"];
            string idUbicacion = oHttpRequest.Params["idUbicacion"];
            string sResultado;
            string tipo = "";
            RNM3Maestro = new RNM3Maestro(sIdLorrinix);

            // The inventory-by-location filter defaults to "0" and is forwarded as text, without
            // checking its value.
            string filtrarInvUbic = "0";
            if (oHttpRequest.Params["filtrarInvUbic"] != null)
            {
                filtrarInvUbic = oHttpRequest.Params["filtrarInvUbic"];
            }
            
            // A name starting with "_TIPOS-" is a request to filter by type rather than by name.
            // For example "_TIPOS-ABC" gives tipo "ABC" and an empty name. Split takes only the
            // part after the first dash, so "_TIPOS-A-B" yields "A".
            if (sNombre.StartsWith("_TIPOS-"))
            {
                tipo = sNombre.Split('-')[1];
                sNombre = "";
            }

            // The name, location, price list, type and inventory filter go to the business layer
            // in this order; with the prefix above, either the name or the type is empty.
            xmlDoc = RNM3Maestro.M3GetListaProdByNombre(sNombre, idUbicacion, IdLista,tipo, filtrarInvUbic);

            // Same rule as the other list endpoints: no ERROR and at least one M3GRP product
            // group.
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlDoc.SelectSingleNode("/RESPUESTA/M3GRP") != null)
            {
                sResultado = jConvertJson.convertXMLToJson(xmlDoc);
                return Ok(sResultado);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }

        /// <summary>
        /// Metodo /cargarListPrdByGeneric/{sIdLorrinix}/{busqueda}
        /// </summary>
        /// <param name="sIdLorrinix"></param>
        /// <returns></returns>
        [HttpGet]
        [Route("cargarListPrdByGeneric/{sIdLorrinix}/{busqueda}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult cargarListPrdByGeneric(string sIdLorrinix, string busqueda)
        {
            // Generic search endpoint; it follows the same parameter handling as
            // M3GetListaProdByNombre but calls cargarListPrdByGeneric.
            RNM3Maestro RNM3Maestro;
            ConvertJson jConvertJson = new ConvertJson();
            XmlDocument xmlDoc = new XmlDocument();
            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            string IdLista = oHttpRequest.Params["IdLista"];
            string idUbicacion = oHttpRequest.Params["idUbicacion"];
            string sResultado;
            string tipo = "";
            // Inventory filter defaults to "0" when the request does not supply "filtrarInvUbic".
            string filtrarInvUbic = "0";
            RNM3Maestro = new RNM3Maestro(sIdLorrinix);
            if (oHttpRequest.Params["filtrarInvUbic"] != null)
            {
                filtrarInvUbic = oHttpRequest.Params["filtrarInvUbic"];
            }
            
            // Same "_TIPOS-" convention as the name search: "_TIPOS-ABC" turns into tipo "ABC"
            // with an empty search term.
            if (busqueda.StartsWith("_TIPOS-"))
            {
                tipo = busqueda.Split('-')[1];
                busqueda = "";
            }

            // The search term goes through the same parameter order as the name search, so the two
            // endpoints stay interchangeable for callers.
            xmlDoc = RNM3Maestro.cargarListPrdByGeneric(busqueda, idUbicacion, IdLista, tipo, filtrarInvUbic);

            // A reply counts as a result only when it has no ERROR and includes at least one M3GRP
            // group.
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlDoc.SelectSingleNode("/RESPUESTA/M3GRP") != null
                
                )
            {
                sResultado = jConvertJson.convertXMLToJson(xmlDoc);
                return Ok(sResultado);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }


        //get_M3PrdGrpByNombre/{sIdLorrinix}/{sNombre}
        [HttpGet]
        [Route("get_M3PrdGrpByNombre/{sIdLorrinix}/{sNombre}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult get_M3PrdGrpByNombre(string sIdLorrinix, string sNombre)
        {
            // Looks up product groups by name from the route; unlike the list endpoints it takes
            // no location, price list or type filters.
            RNM3Maestro RNM3Maestro;
            ConvertJson jConvertJson = new ConvertJson();
            XmlDocument xmlDoc = new XmlDocument();

            RNM3Maestro = new RNM3Maestro(sIdLorrinix);
            xmlDoc = RNM3Maestro.get_M3PrdGrpByNombre(sNombre);

            // Requires at least one M3GRP node; an empty match returns 400 rather than an empty
            // array.
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlDoc.SelectSingleNode("/RESPUESTA/M3GRP") != null)
            {
                string sResultado = jConvertJson.convertXMLToJson(xmlDoc);
                return Ok(sResultado);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }


        /// <summary>
        /// This overload takes the name from the route and has no location or inventory filter
        /// parameters.
        /// </summary>
        [HttpGet]
        [Route("get_m3_prd_by_nombre_agrupado/{sIdLorrinix}/{sNombre}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult get_m3_prd_by_nombre_agrupado(string sIdLorrinix, string sNombre)
        {
            RNM3Maestro RNM3Maestro;
            ConvertJson jConvertJson = new ConvertJson();
            XmlDocument xmlDoc = new XmlDocument();

            RNM3Maestro = new RNM3Maestro(sIdLorrinix);
            // Location and inventory filter are both fixed to "0" here; the overload without a
            // name segment reads them from the request instead.
            xmlDoc = RNM3Maestro.get_m3_prd_by_nombre_agrupado(sNombre,"0","0");

            // Success needs no ERROR node and at least one M3GRP group.
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlDoc.SelectSingleNode("/RESPUESTA/M3GRP") != null)
            {
                string sResultado = jConvertJson.convertXMLToJson(xmlDoc);
                return Ok(sResultado);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }


        /// <summary>
        /// Registers a colonia address record from a JSON body; there is no try/catch, so any
        /// missing key or malformed reply surfaces as an unhandled exception instead of a 400.
        /// </summary>
        [HttpPost]
        [Route("registrarColonia/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult registrarColonia([FromUri]string sIdLorrinix, [FromBody]JObject oDataSend)
        {
            // Every key read below must exist in the body, because ToString on a missing JObject
            // key throws.
            RNM3Maestro RNM3Maestro;
            XmlDocument xmlDoc;
            //Specific
            
            string sColonia = oDataSend["sColonia"].ToString();
            string sCodPostal = oDataSend["sCodPostal"].ToString();
            string sTelefono = oDataSend["sTelefono"].ToString();
            string ndoc = oDataSend["ndoc"].ToString();
            string sLinea1 = oDataSend["sLinea1"].ToString();
            string sCodestado = oDataSend["sCodestado"].ToString();

            RNM3Maestro = new RNM3Maestro(sIdLorrinix);

            // The six values are passed positionally, so their order must match registrarColonia's
            // parameter list.
            xmlDoc = RNM3Maestro.registrarColonia(sColonia,sCodPostal,sTelefono,ndoc,sLinea1,sCodestado);
            // Success is ERROR text "0". The reply must contain both ERROR and DESCRIPCION, since
            // InnerText is read on each without a null check.
            if(xmlDoc.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                // Both branches return only the DESCRIPCION text, so the client tells success from
                // failure by the HTTP status alone.
                return Ok(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }

        }


        /// <summary>
        /// Posts an audit payload from the body's "DATOS" value to the business layer.
        /// </summary>
        [HttpPost]
        [Route("AudCtivosServer/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult AudCtivosServer([FromUri] string sIdLorrinix, [FromBody]JObject jParams)
        {
            RNM3Maestro RNM3Maestro = new RNM3Maestro(sIdLorrinix);
            XmlDocument xResultado ;
            ConvertJson jconvertJson = new ConvertJson();
            // The DATOS token is turned to text and parsed again as an object. This accepts either
            // an embedded JSON object or a string that holds object JSON, while an array or plain
            // value makes JObject.Parse throw.
            xResultado = RNM3Maestro.M3AuditoriaCtivosServer(JObject.Parse(jParams["DATOS"].ToString()));
            // Success means a non-null reply without ERROR. The XPath has no leading slash, but on
            // an XmlDocument it is evaluated from the document node, so it matches the same nodes
            // as "/RESPUESTA/ERROR".
            if (xResultado != null && xResultado.SelectSingleNode("RESPUESTA/ERROR") == null)
            {
                return Ok(jconvertJson.convertXMLToJson(xResultado));
            }
            else
            {
                // The failure body is the converted reply itself, so the client receives the full
                // ERROR and DESCRIPCION structure rather than a plain message.
                return BadRequest(jconvertJson.convertXMLToJson(xResultado)); 
            }
        }

        #region Métodos obtener atributos - categorias


        /// <summary>
        /// Grouped product search where name, location and inventory filter all come from request
        /// parameters; the route has only the tenant segment.
        /// </summary>
        [HttpGet]
        [Route("get_m3_prd_by_nombre_agrupado/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult get_m3_prd_by_nombre_agrupado(string sIdLorrinix)
        {
            RNM3Maestro RNM3Maestro;
            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            ConvertJson jConvertJson = new ConvertJson();
            XmlDocument xmlDoc = new XmlDocument();

            RNM3Maestro = new RNM3Maestro(sIdLorrinix);

            // "nombre" and "idUbicacion" are optional reads and reach the business layer as null
            // when absent.
            string sNombre = oHttpRequest.Params["nombre"];
            string sIdUbicacion = oHttpRequest.Params["idUbicacion"];
            // The inventory filter defaults to "0", as in the other product searches.
            string sFiltrar = "0";
            if (oHttpRequest.Params["filtrarInvUbic"] != null) {
                sFiltrar = oHttpRequest.Params["filtrarInvUbic"];
            }

            xmlDoc = RNM3Maestro.get_m3_prd_by_nombre_agrupado(sNombre, sIdUbicacion,sFiltrar);

            // Requires no ERROR and at least one M3GRP group.
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlDoc.SelectSingleNode("/RESPUESTA/M3GRP") != null)
            {
                string sResultado = jConvertJson.convertXMLToJson(xmlDoc);
                return Ok(sResultado);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }

        //get_clasification_attributes
        [HttpGet]
        [Route("get_clasification_attributes/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult get_clasification_attributes(string sIdLorrinix)
        {
            // Returns the classification attributes of the tenant; it needs no other input.
            RNM3Maestro RNM3Maestro;
            ConvertJson jConvertJson = new ConvertJson();
            XmlDocument xmlDoc = new XmlDocument();

            RNM3Maestro = new RNM3Maestro(sIdLorrinix);
            xmlDoc = RNM3Maestro.get_clasification_attributes();

            // Only the absence of ERROR is checked, so a reply with no attributes still returns
            // 200 with whatever RESPUESTA contains.
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null )
            {
                string sResultado = jConvertJson.convertXMLToJson(xmlDoc);
                return Ok(sResultado);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }

        /// <summary>
        /// Returns the categories under one attribute named in the route.
        /// </summary>
        [HttpGet]
        [Route("get_clasification_categories/{sIdLorrinix}/{attribute}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult get_clasification_categories(string sIdLorrinix, string attribute)
        {
            RNM3Maestro RNM3Maestro;
            ConvertJson jConvertJson = new ConvertJson();
            XmlDocument xmlDoc = new XmlDocument();

            RNM3Maestro = new RNM3Maestro(sIdLorrinix);
            xmlDoc = RNM3Maestro.get_clasification_categories(attribute);

            // Like the attribute list, an empty but error-free reply is a 200.
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                string sResultado = jConvertJson.convertXMLToJson(xmlDoc);
                return Ok(sResultado);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }

        /// <summary>
        /// Returns the tenant's additional options; success is only the absence of ERROR.
        /// </summary>
        [HttpGet]
        [Route("getOpcionesAdicionales/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getOpcionesAdicionales(string sIdLorrinix)
        {
            RNM3Maestro RNM3Maestro;
            ConvertJson jConvertJson = new ConvertJson();
            XmlDocument xmlDoc = new XmlDocument();

            RNM3Maestro = new RNM3Maestro(sIdLorrinix);
            xmlDoc = RNM3Maestro.getOpcionesAdicionales();

            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                string sResultado = jConvertJson.convertXMLToJson(xmlDoc);
                return Ok(sResultado);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }

        /// <summary>
        /// Returns the additional attributes for the attribute given in the route segment.
        /// </summary>
        [HttpGet]
        [Route("getAtributosAdicionales/{sIdLorrinix}/{attribute}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getAtributosAdicionales(string sIdLorrinix, string attribute)
        {
            RNM3Maestro RNM3Maestro;
            ConvertJson jConvertJson = new ConvertJson();
            XmlDocument xmlDoc = new XmlDocument();

            RNM3Maestro = new RNM3Maestro(sIdLorrinix);
            xmlDoc = RNM3Maestro.getAtributosAdicionales(attribute);

            // No data node is required, so an empty RESPUESTA still yields 200.
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                string sResultado = jConvertJson.convertXMLToJson(xmlDoc);
                return Ok(sResultado);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }

        /// <summary>
        /// Returns additional data for a given value used as SKP1, passed straight from the route
        /// segment.
        /// </summary>
        [HttpGet]
        [Route("getAdicionalesBySKP1/{sIdLorrinix}/{atributo}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getAdicionalesBySKP1(string sIdLorrinix, string atributo)
        {
            RNM3Maestro RNM3Maestro;
            ConvertJson jConvertJson = new ConvertJson();
            XmlDocument xmlDoc = new XmlDocument();
            

            RNM3Maestro = new RNM3Maestro(sIdLorrinix);

            xmlDoc = RNM3Maestro.getAdicionalesBySKP1(atributo);

            // Only the absence of ERROR is checked before conversion.
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null )
            {
                string sResultado = jConvertJson.convertXMLToJson(xmlDoc);
                return Ok(sResultado);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }

        #endregion

        /// <summary>
        /// Same lookup as get_M3PrdGrpByNombre, but the name comes from the "sNombre" request
        /// parameter instead of a path segment, so values that do not fit a path can be sent. The
        /// parameter is required, since ToString on a missing value throws.
        /// </summary>
        [HttpGet]
        [Route("get_M3PrdGrpByNombreTF/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult get_M3PrdGrpByNombreTF(string sIdLorrinix)
        {
            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            string nombre = oHttpRequest.Params["sNombre"].ToString();
            RNM3Maestro RNM3Maestro;
            ConvertJson jConvertJson = new ConvertJson();
            XmlDocument xmlDoc = new XmlDocument();

            RNM3Maestro = new RNM3Maestro(sIdLorrinix);
            // Reuses the same business method as the route-based name lookup, so the two endpoints
            // return identical data for the same name.
            xmlDoc = RNM3Maestro.get_M3PrdGrpByNombre(nombre);

            // Requires no ERROR and at least one M3GRP group.
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlDoc.SelectSingleNode("/RESPUESTA/M3GRP") != null)
            {
                string sResultado = jConvertJson.convertXMLToJson(xmlDoc);
                return Ok(sResultado);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }
        /// <summary>
        /// Returns one product by SKU as a deserialized M3PrdGrp object instead of a JSON string.
        /// </summary>
        [HttpGet]
        [Route("M3GetProductoBySKU/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult M3GetProductoBySKU(string sIdLorrinix)
        {
            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            // Defaults: location "-1" and AplExc "1" when not sent. The SKU parameter is required,
            // since ToString on a missing value throws.
            string idUbicacion = "-1";
            string AplExc = "1";
            string SKU = oHttpRequest.Params["SKU"].ToString();
            string fechaLPrecio;

            RNM3Maestro RNM3Maestro;
            ConvertJson jConvertJson = new ConvertJson();
            XmlDocument xmlDoc = new XmlDocument();
            M3PrdGrp oM3PrdGrp = new M3PrdGrp();

            if (oHttpRequest.Params["UBICACION"] != null)
            {
                idUbicacion = oHttpRequest.Params["UBICACION"].ToString();
            }


            if (oHttpRequest.Params["AplExc"] != null)
            {
                AplExc = oHttpRequest.Params["AplExc"].ToString();
            }

            // When no price-list date is supplied an empty string is passed, leaving date handling
            // to the business layer.
            fechaLPrecio = (oHttpRequest.Params["fechaLPrecio"] != null) ? oHttpRequest.Params["fechaLPrecio"].ToString() : "";
            
            RNM3Maestro = new RNM3Maestro(sIdLorrinix);
            // The fourth argument is always "-1" from this endpoint; it cannot be set by the
            // caller.
            xmlDoc = RNM3Maestro.M3GetProductoBySKU(SKU,idUbicacion,AplExc,"-1", fechaLPrecio);

            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlDoc.SelectSingleNode("/RESPUESTA/M3GRP") != null)
            {
                // Replaces the document with RESPUESTA's inner content so that M3GRP becomes the
                // root the deserializer expects. RESPUESTA must contain exactly one element here,
                // because a document allows only one root and LoadXml throws on several.
                xmlDoc.LoadXml(xmlDoc.SelectSingleNode("RESPUESTA").InnerXml);
                oM3PrdGrp = oM3PrdGrp.serializarFromXML(xmlDoc);
                // The model object, not a string, is returned, so the formatter serializes it as a
                // real JSON object.
                return Ok(oM3PrdGrp);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }

        [HttpGet]
        [Route("M3GetProductoRandomBySKP1/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult M3GetProductoRandomBySKP1(string sIdLorrinix)
        {
            // Returns a random product for a location as a deserialized M3PrdGrp.
            RNM3Maestro RNM3Maestro;
            ConvertJson jConvertJson = new ConvertJson();
            XmlDocument xmlDoc = new XmlDocument();
            M3PrdGrp oM3PrdGrp = new M3PrdGrp();
            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;

            // "id_ubicacion" is required: ToString on a missing parameter throws before any
            // business call.
            string sIdUbicacion = oHttpRequest.Params["id_ubicacion"].ToString();
            if (oHttpRequest.Params["inventario"] != null)
            {

            }

            RNM3Maestro = new RNM3Maestro(sIdLorrinix);
            xmlDoc = RNM3Maestro.M3GetProductoRandomBySKP1(sIdUbicacion);

            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlDoc.SelectSingleNode("/RESPUESTA/M3GRP") != null)
            {
                // Same unwrapping as the SKU lookup: RESPUESTA's single child becomes the document
                // root before deserialization.
                xmlDoc.LoadXml(xmlDoc.SelectSingleNode("RESPUESTA").InnerXml);
                oM3PrdGrp = oM3PrdGrp.serializarFromXML(xmlDoc);
                return Ok(oM3PrdGrp);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }

        }

        [HttpGet]
        [Route("M3GetProductoBySKP1/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult M3GetProductoBySKP1(string sIdLorrinix)
        {
            // Returns a product by SKP1 and type as a deserialized object.
            RNM3Maestro RNM3Maestro;
            ConvertJson jConvertJson = new ConvertJson();
            XmlDocument xmlDoc = new XmlDocument();
            M3PrdGrp oM3PrdGrp = new M3PrdGrp();
            
            // AplExc defaults to "1" and location to "-1"; "skp1" and "tipo" are required because
            // ToString on a missing value throws.
            string AplExc = "1";
            string id_ubicacion = "-1";

            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            string skp1 = oHttpRequest.Params["skp1"].ToString();
            string tipo = oHttpRequest.Params["tipo"].ToString();
            if (oHttpRequest.Params["id_ubicacion"] != null)
            {
                id_ubicacion = oHttpRequest.Params["id_ubicacion"].ToString();
            }


            if (oHttpRequest.Params["AplExc"] != null)
            {
                AplExc = oHttpRequest.Params["AplExc"].ToString();
            }
            RNM3Maestro = new RNM3Maestro(sIdLorrinix);
            
            // The trailing true is fixed by this endpoint and cannot be changed through the
            // request.
            xmlDoc = RNM3Maestro.M3GetProductoBySKP1(skp1, tipo, id_ubicacion, AplExc, true);

            // The usual check: no ERROR and an M3GRP node, which is then unwrapped and
            // deserialized.
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlDoc.SelectSingleNode("/RESPUESTA/M3GRP") != null)
            {
                xmlDoc.LoadXml(xmlDoc.SelectSingleNode("RESPUESTA").InnerXml);
                oM3PrdGrp = oM3PrdGrp.serializarFromXML(xmlDoc);
                return Ok(oM3PrdGrp);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }

        [HttpGet]
        [Route("M3GetProductoBySKP2/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult M3GetProductoBySKP2(string sIdLorrinix)
        {
            // Same as the SKP1 lookup but narrowed by a second key, "skp2", which is also
            // required.
            RNM3Maestro RNM3Maestro;
            ConvertJson jConvertJson = new ConvertJson();
            XmlDocument xmlDoc = new XmlDocument();
            M3PrdGrp oM3PrdGrp = new M3PrdGrp();
            string AplExc = "1";
            string id_ubicacion = "-1";

            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            string skp1 = oHttpRequest.Params["skp1"].ToString();
            string skp2 = oHttpRequest.Params["skp2"].ToString();
            string tipo = oHttpRequest.Params["tipo"].ToString();
            if (oHttpRequest.Params["id_ubicacion"] != null)
            {
                id_ubicacion = oHttpRequest.Params["id_ubicacion"].ToString();
            }


            if (oHttpRequest.Params["AplExc"] != null)
            {
                AplExc = oHttpRequest.Params["AplExc"].ToString();
            }
            RNM3Maestro = new RNM3Maestro(sIdLorrinix);

            // Arguments are positional; skp1, skp2 and tipo must stay in this order to match
            // M3GetProductoBySKP2.
            xmlDoc = RNM3Maestro.M3GetProductoBySKP2(skp1, skp2, tipo, id_ubicacion, AplExc, true);

            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlDoc.SelectSingleNode("/RESPUESTA/M3GRP") != null)
            {
                // RESPUESTA is unwrapped so M3GRP becomes the root; more than one child element
                // would make LoadXml throw.
                xmlDoc.LoadXml(xmlDoc.SelectSingleNode("RESPUESTA").InnerXml);
                oM3PrdGrp = oM3PrdGrp.serializarFromXML(xmlDoc);
                return Ok(oM3PrdGrp);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }

        [HttpGet]
        [Route("M3GetCatAsociadasBySKP1/{sIdLorrinix}/{sSKP1}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult M3GetCatAsociadasBySKP1(string sIdLorrinix, string sSKP1)
        {

            // Returns the categories associated with an SKP1 value taken from the route.
            RNM3Maestro RNM3Maestro;
            ConvertJson jConvertJson = new ConvertJson();

            RNM3Maestro = new RNM3Maestro(sIdLorrinix);
            XmlDocument xmlDoc = RNM3Maestro.M3GetCatAsociadasBySKP1(sSKP1);

            // Only the absence of ERROR is checked, so no associated categories still gives 200.
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                string sResultado = jConvertJson.convertXMLToJson(xmlDoc);
                return Ok(sResultado);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }

        [HttpGet]
        [Route("Get_M3SKPlantillaBySKUID/{sIdLorrinix}/{sSKUID}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult Get_M3SKPlantillaBySKUID(string sIdLorrinix, string sSKUID)
        {
            // Returns the template for an SKU id as a deserialized M3Plantilla.
            RNM3Maestro RNM3Maestro;
            XmlDocument xmlDoc = new XmlDocument();
            M3Plantilla oM3Plantilla = new M3Plantilla();
            RNM3Maestro = new RNM3Maestro(sIdLorrinix);

            xmlDoc = RNM3Maestro.Get_M3SKPlantillaBySKUID(sSKUID);

            // Requires no ERROR and an M3SKPlantilla node.
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlDoc.SelectSingleNode("/RESPUESTA/M3SKPlantilla") != null)
            {
                // The root tag is renamed by plain text replacement so the deserializer finds an
                // M3Plantilla root. This only works when the tags are exactly "<RESPUESTA>" and
                // "</RESPUESTA>" without attributes, and any other occurrence of those strings
                // would also be replaced.
                xmlDoc.LoadXml(xmlDoc.OuterXml.Replace("<RESPUESTA>", "<M3Plantilla>").Replace("</RESPUESTA>", "</M3Plantilla>"));
                oM3Plantilla = oM3Plantilla.serializarFromXML(xmlDoc);
                // A null result from deserialization is reported as a 400 rather than returned as
                // an empty body.
                if (oM3Plantilla != null)
                {
                    return Ok(oM3Plantilla);
                }
                else
                {
                    return BadRequest("Error deserealizando objeto...");
                }
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }

        [HttpGet]
        [Route("Get_ListPRDFiltros/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult Get_ListPRDFiltros(string sIdLorrinix)
        {
            
            // Filtered product list driven by a JSON array of filters in the "Filtros" parameter.
            RNM3Maestro RNM3Maestro;
            List<M3Filtro> Filtros;
            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            // "Filtros" is required and must be a JSON array; JArray.Parse throws on null or on
            // any other JSON shape.
            JArray filerJson = JArray.Parse(oHttpRequest.Params["Filtros"]);
            string IdLista = oHttpRequest.Params["IdLista"];
            // Defaults: location "-1", apply-last-filter true, topLimit "0" and inventory filter
            // "0" unless sent.
            string idUbicacion = "-1";
            bool aplUltimoFiltro = true;
            string topLimit = "0";
            string filtrarInvUbic = "0";

            if (oHttpRequest.Params["idUbicacion"]!=null)
            {
                idUbicacion = oHttpRequest.Params["idUbicacion"];
            }

            if (oHttpRequest.Params["aplUltimoFiltro"] != null)
            {
                // bool.Parse accepts "true" or "False" in any casing, but "1" or "yes" throw
                // FormatException, which this action does not catch.
                aplUltimoFiltro = bool.Parse(oHttpRequest.Params["aplUltimoFiltro"].ToString());
            }

            if (oHttpRequest.Params["topLimit"] != null)
            {
                topLimit = oHttpRequest.Params["topLimit"];
            }

            if (oHttpRequest.Params["filtrarInvUbic"] != null)
            {
                filtrarInvUbic = oHttpRequest.Params["filtrarInvUbic"];
            }
            
            XmlDocument xmlDoc;
            ConvertJson jConvertJson = new ConvertJson();

            // Each array element maps to an M3Filtro by property name, and elements keep their
            // array order, which matters for the last-filter flag.
            Filtros = filerJson.ToObject<List<M3Filtro>>();
            
            RNM3Maestro = new RNM3Maestro(sIdLorrinix);
            xmlDoc = RNM3Maestro.M3Get_ListPRDFiltros(Filtros, IdLista, idUbicacion, aplUltimoFiltro, topLimit,filtrarInvUbic);

            // The order of checks differs from its siblings: errors come first with a generic
            // fallback message, then an error-free reply without M3GRP gets "No hay información
            // para mostrar."
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {

                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error no controlado. Por favor vuelve a intentarlo mas tarde.");
                }
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/M3GRP") != null)
                {
                    string sResultado = jConvertJson.convertXMLToJson(xmlDoc);
                    return Ok(sResultado);
                }
                else
                {
                    return BadRequest("No hay información para mostrar.");
                }
            }
        }

        [HttpGet]
        [Route("Get_M3MultimediaByPath/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult Get_M3MultimediaByPath(string sIdLorrinix)
        {
            // Returns the multimedia list for a path and SKU; both parameters are optional and
            // reach the business layer as null when missing.
            RNM3Maestro RNM3Maestro = new RNM3Maestro(sIdLorrinix);
            XmlDocument xmlDoc;
            M3EncMultimedia oM3EncMultimedia = new M3EncMultimedia();
            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            string sPath = oHttpRequest.Params["Path"];
            string sSKU = oHttpRequest.Params["SKU"];

            xmlDoc = RNM3Maestro.Get_M3MultimediaByPath(sPath, sSKU);

            // Requires no ERROR and at least one MULTIMEDIA node before deserializing.
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlDoc.SelectSingleNode("/RESPUESTA/MULTIMEDIA") != null && xmlDoc.SelectNodes("/RESPUESTA/MULTIMEDIA").Count > 0)
            {
                // Unlike the product lookups, the full RESPUESTA document is deserialized without
                // unwrapping.
                oM3EncMultimedia = oM3EncMultimedia.serializarFromXML(xmlDoc);

                // Only the inner MULTIMEDIA list is returned; a null or empty list after
                // deserialization is reported as a serialization error.
                if (oM3EncMultimedia != null && oM3EncMultimedia.MULTIMEDIA != null && oM3EncMultimedia.MULTIMEDIA.Count > 0)
                {
                    return Ok(oM3EncMultimedia.MULTIMEDIA);
                }
                else
                {
                    return BadRequest("Error serializando el objeto.");
                }

            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Consulta sin registro.");
                }
            }

        }

        [HttpGet]
        [Route("M3GetCantidadBySKP1/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult M3GetCantidadBySKP1(string sIdLorrinix)
        {
            // Returns availability for a location, SKP1 and type.
            RNM3Maestro RNM3Maestro = new RNM3Maestro(sIdLorrinix);
            XmlDocument xmlDoc;
            ConvertJson jConvertJson = new ConvertJson();
            string UBICACION, SKP1,TIPO;
            string interfaz = "";

            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            // UBICACION, SKP1 and TIPO are not defaulted and reach the business layer as null when
            // absent, while INTERFAZ defaults to an empty string.
            UBICACION = oHttpRequest.Params["UBICACION"];
            SKP1 = oHttpRequest.Params["SKP1"];
            TIPO = oHttpRequest.Params["TIPO"];
            if (oHttpRequest.Params["INTERFAZ"] != null)
            {
                interfaz = oHttpRequest.Params["INTERFAZ"];
            }

            xmlDoc = RNM3Maestro.M3GetCantidadBySKP1(UBICACION, SKP1,TIPO, interfaz);
            

            // Requires no ERROR and at least one DISPONIBILIDAD node; otherwise DESCRIPCION or
            // "Consulta sin registro." is returned.
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlDoc.SelectSingleNode("/RESPUESTA/DISPONIBILIDAD") != null && xmlDoc.SelectNodes("/RESPUESTA/DISPONIBILIDAD").Count > 0)
            {
                string sResultado = jConvertJson.convertXMLToJson(xmlDoc);
                return Ok(sResultado);
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Consulta sin registro.");
                }
            }
        }

        [HttpGet]
        [Route("getM3PRDGRP/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getM3PRDGRP(string sIdLorrinix)
        {
            
            // Returns the tenant's product groups with no filters.
            XmlDocument xmlDoc;
            ConvertJson jConvertJson = new ConvertJson();

            RNM3Maestro oRNM3Maestro = new RNM3Maestro(sIdLorrinix);
            xmlDoc = oRNM3Maestro.getM3PRDGRP();

            // Only the absence of ERROR is checked before conversion to JSON.
            if(xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                return Ok(jConvertJson.convertXMLToJson(xmlDoc));
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error no definido. Por favor intenta de nuevo por favor.");
                }
            }
        }

        [HttpGet]
        [Route("M3GetSKP1PrdsByFiltersCode/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult M3GetSKP1PrdsByFiltersCode(string sIdLorrinix)
        {
            // Returns SKP1 products for a filter code; FILTERCODE is passed as null when the
            // request omits it.
            string FILTERCODE;
            HttpRequest oHttpRequest = HttpContext.Current.Request;

            FILTERCODE = oHttpRequest.Params["FILTERCODE"];
            XmlDocument xmlDoc;
            ConvertJson jConvertJson = new ConvertJson();
            RNM3Maestro oRNM3Maestro = new RNM3Maestro(sIdLorrinix);

            xmlDoc = oRNM3Maestro.M3GetSKP1PrdsByFiltersCode(FILTERCODE);

            // An error-free reply is returned as JSON even when it holds no products.
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                return Ok(jConvertJson.convertXMLToJson(xmlDoc));
            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error no definido. Por favor intenta de nuevo por favor.");
                }
            }
        }


        [HttpGet]
        [Route("get_M3UbicacionesCompleta/{sIdLorrinix}/{sIdUbicacion}/{sIdHub}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult get_M3UbicacionesCompleta(string sIdLorrinix,string sIdUbicacion,string sIdHub)
        {
            // The business layer returns a model object directly, so the only failure signal is
            // null, which becomes a 400 with no body.
            RNM3Maestro oRNM3Maestro = new RNM3Maestro(sIdLorrinix);
            M3Ubicacion oM3Ubicacion = oRNM3Maestro.get_M3UbicacionesCompleta(sIdUbicacion,sIdHub);
            if (oM3Ubicacion != null)
            {
                return Ok(oM3Ubicacion);
            }
            else
            {
                return BadRequest();
            }
            
        }

        [HttpGet]
        [Route("get_M3Ubicaciones/{sIdLorrinix}/{sIdUbicacion}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult get_M3Ubicaciones(string sIdLorrinix, string sIdUbicacion)
        {
            // Same shape as the complete variant, keyed only by location id.
            RNM3Maestro oRNM3Maestro = new RNM3Maestro(sIdLorrinix);
            M3Ubicacion oM3Ubicacion = oRNM3Maestro.get_M3Ubicaciones(sIdUbicacion);
            if (oM3Ubicacion != null)
            {
                return Ok(oM3Ubicacion);
            }
            else
            {
                return BadRequest();
            }



        }

        [HttpGet]
        [Route("get_PathServidorImagenes/{idLorrinix}")]
        public IHttpActionResult get_PathServidorImagenes( [FromUri]string idLorrinix)
        {
            // Returns the image server path as plain text; a null from the business layer becomes
            // a 400 with no body.
            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);
            String sResultado = RNM3Maestro.get_PathServidorImagenes();
            
            if (sResultado != null)
            {
                return Ok(sResultado);
            }
            else
            {
                return BadRequest();
            }
        }

        [HttpGet]
        [Route("Get_M3ProductoEspecByCode/{idLorrinix}")]
        public IHttpActionResult Get_M3ProductoEspecByCode([FromUri] string idLorrinix)
        {
            // Returns a product's specification by code as a deserialized M3PrdGrp.
            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);
            M3PrdGrp oM3PrdGrp = new M3PrdGrp();
            XmlDocument xmlDoc;
            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            string Codigo = oHttpRequest.Params["Codigo"];
            string id_ubicacion = oHttpRequest.Params["id_ubicacion"];
            // The price-list date defaults to an empty string; Codigo and id_ubicacion are passed
            // as null when absent.
            string sFecha = (oHttpRequest.Params["fechaLPrecio"] != null) ? oHttpRequest.Params["fechaLPrecio"] : "";
            xmlDoc = RNM3Maestro.Get_M3ProductoEspecByCode(Codigo, id_ubicacion, sFecha);

            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlDoc.SelectSingleNode("/RESPUESTA/M3GRP") != null)
            {
                // RESPUESTA is unwrapped so its single M3GRP child becomes the root for
                // deserialization.
                xmlDoc.LoadXml(xmlDoc.SelectSingleNode("RESPUESTA").InnerXml);
                oM3PrdGrp = oM3PrdGrp.serializarFromXML(xmlDoc);
                // A deserialized object without SKP1 is treated as failed deserialization.
                if (oM3PrdGrp != null && oM3PrdGrp.SKP1 != null)
                {
                    return Ok(oM3PrdGrp);
                }
                else
                {
                    return BadRequest("Error al serializar la informacion");
                }

            }
            else
            {
                if (xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    // The fallback message is the text "404", but the HTTP status is still 400
                    // from BadRequest.
                    return BadRequest("404");
                }
            }
        }


        [HttpGet]
        [Route("get_TiposProceso/{idLorrinix}")]
        public IHttpActionResult get_TiposProceso([FromUri] string idLorrinix)
        {
            // Returns process types for the fixed activity "Ventas"; the two-segment overload
            // accepts any activity.
            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);
            String sResultado;
            XmlDocument xmlDoc;
            ConvertJson jConvertJson = new ConvertJson();
            xmlDoc = RNM3Maestro.get_TiposProceso("Ventas");
            // Only a null document fails, so a RESPUESTA carrying ERROR is still returned with
            // 200.
            if (xmlDoc != null)
            {
                return Ok(jConvertJson.convertXMLToJson(xmlDoc));
            }
            else
            {
                return BadRequest();
            }
        }

        [HttpGet]
        [Route("getPackDetBySKU/{idLorrinix}/{sku}")]
        public IHttpActionResult getPackDetBySKU([FromUri] string idLorrinix, [FromUri] string sku)
        {
            // Returns pack detail for an SKU; any non-null reply, including an error reply, is a
            // 200.
            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);
            XmlDocument xResultado;
            ConvertJson jConvertJson = new ConvertJson();
            xResultado = RNM3Maestro.getPackDetBySKU(sku);
            if (xResultado != null)
            {
                return Ok(jConvertJson.convertXMLToJson(xResultado));
            }
            else
            {
                return BadRequest();
            }
        }

        [HttpGet]
        [Route("get_TiposProceso/{idLorrinix}/{actividad}")]
        public IHttpActionResult get_TiposProceso([FromUri] string idLorrinix, [FromUri] string actividad)
        {
            // Overload taking the activity from the route; otherwise identical to the one above.
            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);
            XmlDocument xmlDoc;
            ConvertJson jConvertJson = new ConvertJson();
            xmlDoc = RNM3Maestro.get_TiposProceso(actividad);
            if (xmlDoc != null)
            {
                return Ok(jConvertJson.convertXMLToJson(xmlDoc));
            }
            else
            {
                return BadRequest();
            }
        }

        [HttpGet]
        [Route("get_InfoPersona_Proceso/{idLorrinix}")]
        public IHttpActionResult get_InfoPersona_Proceso([FromUri] string idLorrinix)
        {
            // Returns person information for a process, with all inputs from request parameters.
            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);

            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            string IdM3;
            string IdProceso;
            string RFC;
            double valor_neto;
            XmlDocument xmlDoc;
            ConvertJson jConvertJson = new ConvertJson();
            IdM3 = oHttpRequest.Params["IdM3"];
            IdProceso = oHttpRequest.Params["IdProceso"];
            RFC = oHttpRequest.Params["RFC"];
            // double.Parse uses the server's current culture, so "150.75" parses as 150.75 only
            // where the dot is the decimal separator, and a missing value throws
            // ArgumentNullException.
            valor_neto = double.Parse(oHttpRequest.Params["valor_neto"]);
            // Note the argument order: the amount goes before the RFC even though it is read after
            // it.
            xmlDoc = RNM3Maestro.get_InfoPersona_Proceso(IdM3, IdProceso, valor_neto, RFC);
            // Only a null document fails; error replies pass through as 200.
            if (xmlDoc != null)
            {
                return Ok(jConvertJson.convertXMLToJson(xmlDoc));
            }
            else
            {
                return BadRequest();
            }
        }

        [HttpGet]
        [Route("get_ProcesosAbiertos/{idLorrinix}")]
        public IHttpActionResult get_ProcesosAbiertos([FromUri] string idLorrinix)
        {
            // Returns open processes for a location and process list, both passed as raw strings
            // that may be null.
            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);

            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            string IDUBICACION;
            string PROCESOS;
            XmlDocument xmlDoc;
            ConvertJson jConvertJson = new ConvertJson();
            IDUBICACION = oHttpRequest.Params["IDUBICACION"];
            PROCESOS = oHttpRequest.Params["PROCESOS"];
            xmlDoc = RNM3Maestro.get_ProcesosAbiertos(IDUBICACION, PROCESOS);
            if (xmlDoc != null)
            {
                return Ok(jConvertJson.convertXMLToJson(xmlDoc));
            }
            else
            {
                return BadRequest();
            }
        }

        [HttpGet]
        [Route("get_XmlConfig_x_IdUbicacion/{idLorrinix}")]
        public IHttpActionResult get_XmlConfig_x_IdUbicacion([FromUri] string idLorrinix)
        {
            // Returns the XML configuration for a location; "id_ubicacion" is required because
            // ToString on a missing value throws.
            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);
            string id_ubicacion = oHttpRequest.Params["id_ubicacion"].ToString();
            XmlDocument xmlDoc;
            ConvertJson jConvertJson = new ConvertJson();
            xmlDoc = RNM3Maestro.get_XmlConfig_x_IdUbicacion(id_ubicacion);
            if (xmlDoc != null)
            {
                return Ok(jConvertJson.convertXMLToJson(xmlDoc));
            }
            else
            {
                return BadRequest();
            }
        }

        #region getCFDIsXProceso

        /// <summary>
        /// Metodo /M3/M3Maestro/getCFDIsXProceso/
        /// </summary>
        /// <param name="idLorrinix"></param>
        /// <returns></returns>
        [HttpGet]
        [Route("getCFDIsXProceso/{idLorrinix}")]
        public IHttpActionResult getCFDIsXProceso([FromUri] string idLorrinix)
        {
            // Returns the CFDIs of a process; "IdProceso" is required for the same reason.
            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);
            string sIdProceso = oHttpRequest.Params["IdProceso"].ToString();
            XmlDocument xmlDoc;
            ConvertJson jConvertJson = new ConvertJson();

            xmlDoc = RNM3Maestro.getCFDIsXProceso(sIdProceso);

            // Only null is treated as failure, so business errors arrive as a 200 containing
            // ERROR.
            if (xmlDoc != null)
            {
                return Ok(jConvertJson.convertXMLToJson(xmlDoc));
            }
            else
            {
                return BadRequest();
            }
        }

        #endregion
        #region getDatosFacturacionFromRFC

        /// <summary>
        /// Metodo /M3/M3Maestro/getDatosFacturacionFromRFC/
        /// </summary>
        /// <param name="idLorrinix"></param>
        /// <returns></returns>
        [HttpGet]
        [Route("getDatosFacturacionFromRFC/{idLorrinix}")]
        public IHttpActionResult getDatosFacturacionFromRFC([FromUri] string idLorrinix)
        {
            // Returns billing data for an RFC; the "RFC" parameter must be present.
            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);
            string sRfc = oHttpRequest.Params["RFC"].ToString();
            XmlDocument xmlDoc;
            ConvertJson jConvertJson = new ConvertJson();

            xmlDoc = RNM3Maestro.getDatosFacturacionFromRFC(sRfc);

            if (xmlDoc != null)
            {
                return Ok(jConvertJson.convertXMLToJson(xmlDoc));
            }
            else
            {
                return BadRequest();
            }
        }

        #endregion

        #region actualizar datos_personales del rfc

        [HttpPost]
        [Route("actualizarRFC/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult actualizarRFC([FromUri]string sIdLorrinix, [FromBody]JObject oDataSend)
        {
            // Updates fiscal data for an RFC from a JSON body; all four keys must exist, and there
            // is no try/catch.
            RNM3Maestro RNM3Maestro;
            XmlDocument xmlDoc;
            //Specific
            string RFC = oDataSend["RFC"].ToString();
            string RegFiscal = oDataSend["RegFiscal"].ToString();
            string CodArea = oDataSend["CodArea"].ToString();
            string RazonSocial = oDataSend["RazonSocial"].ToString();

            RNM3Maestro = new RNM3Maestro(sIdLorrinix);

            xmlDoc = RNM3Maestro.actualizarRFC(RFC, RegFiscal, CodArea, RazonSocial);
            // Success is ERROR "0", and both ERROR and DESCRIPCION must be present, since
            // InnerText is read without a null check.
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return BadRequest(xmlDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }

        }

        #endregion

        #region Get M3GetFormasEnvio

        [HttpGet]
        [Route("M3GetFormasEnvio/{idLorrinix}")]
        public IHttpActionResult M3GetFormasEnvio([FromUri] string idLorrinix)
        {

            // Returns shipping forms; only a null document fails.
            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);
            XmlDocument xmlDoc;
            ConvertJson jConvertJson = new ConvertJson();
            xmlDoc = RNM3Maestro.M3GetFormasEnvio();
            if (xmlDoc != null)
            {
                return Ok(jConvertJson.convertXMLToJson(xmlDoc));
            }
            else
            {
                return BadRequest();
            }
        }
        #endregion


        #region get_ubicaciones_complete
        [HttpGet]
        [Route("get_ubicaciones_complete/{id_lorrinix}")]
        public IHttpActionResult get_ubicaciones_complete([FromUri]string id_lorrinix)
        {
            // Returns all locations as a deserialized list object.
            ListUbicaciones ubi = new ListUbicaciones();
            M3.Negocio.RNM3Maestro SQL = new M3.Negocio.RNM3Maestro(id_lorrinix);
            System.Xml.XmlDocument M3UBICACION = SQL.M3_GETUBICACIONCOMPLETE();
            // Requires no ERROR and at least one M3UBICACION; otherwise a 400 with no body, so
            // callers cannot tell an error from an empty list.
            if (M3UBICACION.SelectSingleNode("/RESPUESTA/ERROR") == null && M3UBICACION.SelectNodes("/RESPUESTA/M3UBICACION").Count > 0)
            {
                ubi = ubi.desSerializarM3Ubicacion(M3UBICACION);
                return Ok(ubi);
            }
            else
            {
                return BadRequest();
            }
        }
        #endregion

        #region get_ubicaciones_simple
        [HttpGet]
        [Route("get_ubicaciones_simple/{id_lorrinix}")]
        public IHttpActionResult get_ubicaciones_simple([FromUri]string id_lorrinix)
        {
            // Same as the complete variant but with the simple business query; both use the same
            // deserializer.
            ListUbicaciones ubi = new ListUbicaciones();
            M3.Negocio.RNM3Maestro SQL = new M3.Negocio.RNM3Maestro(id_lorrinix);
            System.Xml.XmlDocument M3UBICACION = SQL.M3_GETUBICACIONSIMPLE();
            if (M3UBICACION.SelectSingleNode("/RESPUESTA/ERROR") == null && M3UBICACION.SelectNodes("/RESPUESTA/M3UBICACION").Count > 0)
            {
                ubi = ubi.desSerializarM3Ubicacion(M3UBICACION);
                return Ok(ubi);
            }
            else
            {
                return BadRequest();
            }
        }
        #endregion

        #region M3GET_LISTAPRECIOS
        // http://localhost:41093/M3Maestro/M3GET_LISTAPRECIOS/1
        [HttpGet]
        [Route("M3GET_LISTAPRECIOS/{id_lorrinix}")]
        public IHttpActionResult M3GET_LISTAPRECIOS([FromUri]string id_lorrinix)
        {
            // Returns price-list precedence entries as objects rather than a JSON string.
            System.Xml.XmlDocument m3XMLListPrecios;
            ListM3PrecListPrecios ListaPrecios = new ListM3PrecListPrecios();
            RNM3Maestro RNM3Maestro = new RNM3Maestro(id_lorrinix);

            m3XMLListPrecios = RNM3Maestro.M3GET_LISTAPRECIOS();

            // Requires no ERROR and at least one PRECEDENCIA under RESPUESTA/ROOT.
            if (m3XMLListPrecios.SelectSingleNode("/RESPUESTA/ERROR") == null && m3XMLListPrecios.SelectNodes("/RESPUESTA/ROOT/PRECEDENCIA").Count > 0)
            {
                // Unwrapping RESPUESTA makes ROOT the document root, which is the shape
                // serializarFromXML reads; RESPUESTA must hold only ROOT or LoadXml throws.
                m3XMLListPrecios.LoadXml(m3XMLListPrecios.SelectSingleNode("RESPUESTA").InnerXml);
                ListaPrecios = ListaPrecios.serializarFromXML(m3XMLListPrecios);
                // Only the PRECEDENCIA list is returned, not the wrapper object.
                return Ok(ListaPrecios.PRECEDENCIA);
            }
            else
            {
                if (m3XMLListPrecios.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(m3XMLListPrecios.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error no especificado.");
                }
            }
        }
        #endregion

        #region /M3_GetPromocionesMaestro/{id_lorrinix}

        /// <summary>
        /// Metodo "/M3_GetPromocionesMaestro/{id_lorrinix}"
        /// /
        /// </summary>
        /// <param name="id_lorrinix"></param>
        /// <returns></returns>
        [HttpGet]
        [Route("M3_GetPromocionesMaestro/{id_lorrinix}")]
        public IHttpActionResult M3_GetPromocionesMaestro([FromUri]string id_lorrinix)
        {

            // Returns the master promotions, deserializing the full RESPUESTA document whenever
            // there is no ERROR, even if it holds no promotions.
            RNM3Maestro RNM3Maestro = new RNM3Maestro(id_lorrinix);
            XmlDocument xResultado;
            M3.Models.Promociones.M3ListENCPROMO Promociones = new M3.Models.Promociones.M3ListENCPROMO();

            xResultado = RNM3Maestro.M3_GetPromocionesMaestro();

            if (xResultado.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                Promociones = Promociones.serializarFromXML(xResultado);

                return Ok(Promociones);

            }
            else
            {
                if (xResultado.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xResultado.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error no especificado.");
                }
            }
        }

        #endregion


        #region M3GetDinByActividad

        [HttpGet]
        [Route("M3GetDinByActividad/{id_lorrinix}")]
        public IHttpActionResult M3GetDinByActividad([FromUri]string id_lorrinix)
        {
            // All three parameters are required because ToString on a missing value throws before
            // any business call.
            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            string idActividad = oHttpRequest.Params["idActividad"].ToString();
            string Actividad = oHttpRequest.Params["Actividad"].ToString();
            string idProceso = oHttpRequest.Params["idProceso"].ToString();
            RNM3Maestro RNM3Maestro = new RNM3Maestro(id_lorrinix);

            XmlDocument xResultado;
            M3.Models.Maestro.ListM3DinByActividad actividades = new M3.Models.Maestro.ListM3DinByActividad();

            // The business call takes Actividad first, then idActividad, then idProceso, which
            // differs from the order they are read above.
            xResultado = RNM3Maestro.M3GetDinByActividad(Actividad, idActividad, idProceso);

            if (xResultado.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                // Only the inner M3DinByActividad list is returned after loading.
                actividades = actividades.cargarDesdeXML(xResultado);

                return Ok(actividades.M3DinByActividad);
            }
            else
            {
                if (xResultado.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xResultado.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error no especificado.");
                }
            }
        }
        #endregion
        #region get_formas_pago

        [HttpGet]
        [Route("get_formas_pago/{idLorrinix}")]
        public IHttpActionResult get_formas_pago([FromUri] string idLorrinix)
        {
            // Returns payment forms; it uses convertToJson rather than convertXMLToJson, so the
            // JSON shape may differ from the other endpoints.
            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);
            XmlDocument xmlDoc;
            string sResultado;
            ConvertJson jConvertJson;

            xmlDoc = RNM3Maestro.get_formas_pago();

            // Only a null document fails; a RESPUESTA with ERROR is still converted and returned
            // as 200.
            if (xmlDoc != null)
            {
                jConvertJson = new ConvertJson();
                sResultado = jConvertJson.convertToJson(xmlDoc);
                return Ok(sResultado);
            }
            else
            {
                return BadRequest();
            }
        }

        #endregion

        #region get_formas_pago_x_proceso

        [HttpGet]
        [Route("get_formas_pago_x_proceso/{idLorrinix}")]
        public IHttpActionResult get_formas_pago_x_proceso([FromUri] string idLorrinix)
        {
            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);

            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            // "id_proceso" is required; the sub-state defaults to "*" when not sent.
            string id_proceso = oHttpRequest.Params["id_proceso"].ToString();
            string subEstado = "*";

            if (oHttpRequest.Params["subEstado"] != null)
            {
                subEstado = oHttpRequest.Params["subEstado"].ToString();
            }


            XmlDocument xRespuesta;
            string sResultado;
            ConvertJson jconvert;
            xRespuesta = RNM3Maestro.get_formas_pago_x_proceso(id_proceso, subEstado);

            // Only null is treated as failure.
            if (xRespuesta != null)
            {
                jconvert = new ConvertJson();
                sResultado = jconvert.convertXMLToJson(xRespuesta);
                return Ok(sResultado);
            }
            else
            {
                return BadRequest();
            }

        }

        #endregion

        #region get_formas_pago_x_proceso_y_ubic

        [HttpGet]
        [Route("get_formas_pago_x_proceso_y_ubic/{idLorrinix}")]
        public IHttpActionResult get_formas_pago_x_proceso_y_ubic([FromUri] string idLorrinix)
        {
            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);

            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            // "id_proceso" is required; sub-state and location both default to "*" when absent.
            string id_proceso = oHttpRequest.Params["id_proceso"].ToString();
            string subEstado = "*";
            string idUbicacion = "*";

            if (oHttpRequest.Params["subEstado"] != null)
            {
                subEstado = oHttpRequest.Params["subEstado"].ToString();
            }

            if (oHttpRequest.Params["idUbicacion"] != null)
            {
                idUbicacion = oHttpRequest.Params["idUbicacion"].ToString();
            }

            XmlDocument xRespuesta;
            string sResultado;
            ConvertJson jconvert;
            // Arguments are process, sub-state, then location, in that positional order.
            xRespuesta = RNM3Maestro.get_formas_pago_x_proceso_y_ubic(id_proceso, subEstado, idUbicacion);

            if (xRespuesta != null)
            {
                jconvert = new ConvertJson();
                sResultado = jconvert.convertXMLToJson(xRespuesta);
                return Ok(sResultado);
            }
            else
            {
                return BadRequest();
            }

        }

        #endregion

        #region getUbicacionesWeb
        /// <summary>
        /// Método que consulta las ubicaciones disponibles para mostrar en la web
        /// Metodo "/M3/M3Maestro/getUbicacionesWeb/{idLorrinix}"
        /// </summary>
        /// <param name="idLorrinix">Id del proveedor</param>
        /// <returns></returns>
        [HttpGet]
        [Route("getUbicacionesWeb/{idLorrinix}")]
        public IHttpActionResult getUbicacionesWeb([FromUri] string idLorrinix)
        {
            // Returns locations shown on the web, converted with convertToJson.
            XmlDocument xResultado;
            ConvertJson jconvert;

            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);

            xResultado = RNM3Maestro.getUbicacionesWeb();

            // The relative XPath is evaluated from the document node, so it matches the same ERROR
            // node as "/RESPUESTA/ERROR"; errors give a 400 with no body.
            if (xResultado.SelectSingleNode("RESPUESTA/ERROR") == null)
            {
                jconvert = new ConvertJson();
                return Ok(jconvert.convertToJson(xResultado));
            }
            else
            {
                return BadRequest();
            }
        }
        #endregion

        #region getUbicacionesByCodPostal
        [HttpGet]
        [Route("getUbicacionesByCodPostal/{idLorrinix}")]
        public IHttpActionResult getUbicacionesByCodPostal([FromUri] string idLorrinix)
        {
            // Returns locations for a postal code from the "codPostal" parameter, which must be
            // present.
            XmlDocument xResultado;
            ConvertJson jconvert;

            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);

            System.Web.HttpRequest oHttpRequest = HttpContext.Current.Request;
            string CodigoPostal = oHttpRequest.Params["codPostal"].ToString();

            xResultado = RNM3Maestro.getUbicacionesByCodPostal(CodigoPostal);

            // Error replies give a 400 without a message; any other reply is converted with
            // convertToJson.
            if (xResultado.SelectSingleNode("RESPUESTA/ERROR") == null)
            {
                jconvert = new ConvertJson();
                return Ok(jconvert.convertToJson(xResultado));
            }
            else
            {
                return BadRequest();
            }
        }
        #endregion

        #region IU_Hub
        /// <summary>
        /// Desc: Controller parala realizar un IU sobre un Hub
        /// Metodo: "IU_Hub/"
        /// Request: { "idLorrinix":"XXX", "uTActivo":"XXX", "uNActivo":"XXX", "oHub":"{JSON}"}
        /// </summary>
        [HttpPost]
        [Route("IU_Hub")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult IU_Hub([FromBody]JObject jParams)
        {
            // The tenant id comes from the body, since the route has no segments. All four keys
            // must exist, because ToString on a missing key throws.
            XmlDocument oXResultado = new XmlDocument();
            string sIdLorrinix = jParams["idLorrinix"].ToString();
            string uTActivo = jParams["uTActivo"].ToString();
            string uNActivo = jParams["uNActivo"].ToString();
            // The "oHub" object is mapped onto M3Ubicacion, so a hub is saved through the location
            // model.
            M3Ubicacion oHub = jParams["oHub"].ToObject<M3Ubicacion>();
            ConvertJson jconvert = new ConvertJson();
            RNM3Maestro oRNM3Maestro = new RNM3Maestro(sIdLorrinix);
            // The hub is saved through the location create/update method, and its reply decides
            // the response.
            oXResultado = oRNM3Maestro.CU_Ubicaciones(oHub);

            // Success is ERROR "0" and returns the literal "OK"; a reply without ERROR makes
            // InnerText throw, with no catch here.
            if (oXResultado.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok("OK");
            }
            else
            {
                return BadRequest(oXResultado.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
            }
        }
        #endregion

        #region Validaciones de detOrden

        #region validarPrdsMismoProveedor
        /// <summary>
        /// Controller para validar los productos que no son del mismo proveedor
        /// /M3/M3Maestro/validarPrdsMismoProveedor
        /// Request: {"idLorrinix"="X", "idM3Proceso"="x", "detOrden"... , "M3MedPag":null}
        /// </summary>
        /// <param name="idLorrinix"></param>
        /// <param name="oM3Procesos"></param>
        /// <param name="nombreAdicionalProveedor"></param>
        /// <returns></returns>
        [HttpPost]
        [Route("validarPrdsMismoProveedor/{idLorrinix}/{nombreAdicionalProveedor}")]
        public IHttpActionResult validarPrdsMismoProveedor([FromUri] string idLorrinix, [FromUri] string nombreAdicionalProveedor, [FromBody]M3.Models.Registro.M3Procesos oM3Procesos)
        {

            // The body is bound by Web API's formatter to M3Procesos, and the provider name
            // segment is passed unchanged to the business check.
            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);

            XmlDocument xResultado = new XmlDocument();
            ConvertJson jconvert = new ConvertJson();
            xResultado = RNM3Maestro.validarPrdsMismoProveedor(oM3Procesos, nombreAdicionalProveedor);

            // Success is ERROR "0". Both outcomes return the converted reply, so the client can
            // read validation details on a 400 as well.
            if (xResultado.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok(jconvert.convertXMLToJson(xResultado));
            }
            else
            {
                return BadRequest(jconvert.convertXMLToJson(xResultado));
            }

        }
        #endregion
        #region validarRestriccionInvNegativo
        /// <summary>
        /// Desc: Controller parala realizar validaciones en el detOrden
        /// Metodo: "validarNegativo/"
        /// Request: {"idLorrinix"="X","idM3Proceso"="x", "detOrden"... , "M3MedPag":null}
        /// </summary>
        /// <param name="oM3Procesos"></param>
        /// <returns></returns>
        [HttpPost]
        [Route("validarRestriccionInvNegativo/{idLorrinix}")]
        public IHttpActionResult validarRestriccionInvNegativo([FromUri] string idLorrinix, [FromBody]M3.Models.Registro.M3Procesos oM3Procesos)
        {
            // Checks the order's detail lines against the negative-inventory restriction.
            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);

            XmlDocument xResultado = new XmlDocument();
            ConvertJson jconvert = new ConvertJson();
            xResultado = RNM3Maestro.validarRestriccionInvNegativo(oM3Procesos);

            // Same contract as the supplier check: ERROR "0" gives 200, anything else returns the
            // full converted reply as a 400.
            if (xResultado.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok(jconvert.convertXMLToJson(xResultado));
            }
            else
            {
                return BadRequest(jconvert.convertXMLToJson(xResultado));
            }
        }
        #endregion
        #region getInfoPrdGastosEnvio

        /// <summary>
        /// Controller que consulta la información de los productos de Gastos de Envio
        /// /M3/M3Maestro/getInfoPrdGastosEnvio
        /// </summary>
        /// <param name="idLorrinix"></param>
        /// <param name="oM3Procesos"></param>
        /// <returns></returns>
        [HttpPost]
        [Route("getInfoPrdGastosEnvio/{idLorrinix}")]
        public IHttpActionResult getInfoPrdGastosEnvio([FromUri] string idLorrinix, [FromBody]M3.Models.Registro.M3Procesos oM3Procesos)
        {
            // Looks up shipping-cost product information for the posted process.
            RNM3Maestro RNM3Maestro = new RNM3Maestro(idLorrinix);

            XmlDocument xResultado = new XmlDocument();
            ConvertJson jconvert = new ConvertJson();
            xResultado = RNM3Maestro.getInfoPrdGastosEnvio(oM3Procesos);

            // Unlike the two validations above, success here is the absence of an ERROR node, not
            // ERROR "0".
            if (xResultado.SelectSingleNode("RESPUESTA/ERROR") == null)
            {
                return Ok(jconvert.convertXMLToJson(xResultado));
            }
            else
            {
                return BadRequest(jconvert.convertXMLToJson(xResultado));
            }

        }
        #endregion



        #endregion

        #endregion
    }
}
