/*
 * Exposes two GET endpoints under the AdminDocs route prefix. Each pulls raw parameters from the
 * current request, hands them to a Negocio.RNAdminDocs instance created with the caller's IdKatios
 * value, and maps the XmlDocument it returns onto an HTTP result. getCarptasByAccion returns the
 * whole response converted to JSON by ConvertJson, while updateEstadoFileSystemByCodigo returns an
 * empty 200. On failure both return 400 with the text of RESPUESTA/DESCRIPCION, but they detect
 * failure through the RESPUESTA/ERROR node in different ways.
 */
using System;
using System.IO.Compression;
using System.Linq;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Xml;
using Trace;
using WE8Generales;
using IHttpActionResult = System.Web.Http.IHttpActionResult;

namespace Documentos.Controllers
{
    /// <summary>
    /// Actions read their inputs from HttpContext.Current.Request.Params rather than from bound
    /// method parameters, so values may come from the query string, form body, cookies or server
    /// variables.
    /// </summary>
    [RoutePrefix("AdminDocs")]
    public class AdminDocsController : ApiController
    {
        /// <summary>
        /// Lista carpetas de docs
        /// </summary>
        /// <returns>"Carpetas" en formato json</returns>
        [HttpGet]
        [Route("getCarptasByAccion")]
        public IHttpActionResult getCarptasByAccion()
        {
            XmlDocument lsXML;
            string gsCarptas;
            ConvertJson loConvertJson = new ConvertJson();
            HttpRequest loHttpRequest = HttpContext.Current.Request;

            // Each required key is read with ToString, so a request lacking Accion, Entidad,
            // IdKatios, TDoc, NDoc, Solicitud or perfilDocumentos throws a NullReferenceException
            // before the business layer is called.
            string gsAccion = loHttpRequest.Params["Accion"].ToString();

            string gsEntidad = loHttpRequest.Params["Entidad"].ToString();
            string gsIdKatios = loHttpRequest.Params["IdKatios"].ToString();
            string gsTDoc = loHttpRequest.Params["TDoc"].ToString();
            string gsNDoc = loHttpRequest.Params["NDoc"].ToString();
            string gsSolicitud = loHttpRequest.Params["Solicitud"].ToString();
            string gsPerfilDocumentos = loHttpRequest.Params["perfilDocumentos"].ToString();
            string gsProducto = "";

            // Producto is optional; when the key is absent an empty string is passed on.
            if (loHttpRequest.Params.AllKeys.Contains("Producto"))
            {
                gsProducto = loHttpRequest.Params["Producto"].ToString();
            }

            Negocio.RNAdminDocs loRNAdminDocs = new Negocio.RNAdminDocs(gsIdKatios);
            lsXML = loRNAdminDocs.getCarptasByAccion(gsEntidad,gsAccion, gsTDoc,gsNDoc,gsSolicitud, gsPerfilDocumentos, gsProducto);
            // The XML is converted to JSON before the error check, so the conversion runs even
            // when the response is then rejected.
            gsCarptas = loConvertJson.convertXMLToJson(lsXML);
            // Success here means there is no RESPUESTA/ERROR node at all; a response holding ERROR
            // and a DESCRIPCION of "x" becomes a 400 carrying "x".
            if (object.Equals(null, lsXML.SelectSingleNode("RESPUESTA/ERROR")))
            {
                return Ok(gsCarptas);
            }
            else
            {
                return BadRequest(lsXML.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
            }
        }

        /// <summary>
        /// Devuelve una respuesta http 200 o 400
        /// </summary>
        /// <returns>respuesta vacia o la descripcion del error</returns>
        [HttpGet]
        [Route("updateEstadoFileSystemByCodigo")]
        public IHttpActionResult updateEstadoFileSystemByCodigo()
        {
            XmlDocument lsXML;
            ConvertJson loConvertJson = new ConvertJson();
            HttpRequest loHttpRequest = HttpContext.Current.Request;

            string gsCodigo = loHttpRequest.Params["codigo"].ToString();
            string gsEstado = loHttpRequest.Params["estado"].ToString();
            string idKatios = loHttpRequest.Params["idKatios"].ToString();


            Negocio.RNAdminDocs loRNAdminDocs = new Negocio.RNAdminDocs(idKatios);
            lsXML = loRNAdminDocs.updateEstadoFileSystemByCodigo(gsCodigo, gsEstado);
            // Unlike getCarptasByAccion, this action expects the ERROR node to be present and
            // treats only the text "0" as success; "1" or any other value yields a 400 with
            // DESCRIPCION, and a missing ERROR node makes the InnerText read throw.
            if (lsXML.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else
            {
                return BadRequest(lsXML.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
            }
        }
    }
}
