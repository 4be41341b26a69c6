/*
 * Exposes loan-payment endpoints under the PAGOS route prefix; each one builds a Negocio.RNPagos
 * from the sIdLorrinix URL segment and passes it the request data. The GET endpoint returns the
 * business layer's XmlDocument converted to a JSON string. The two POST endpoints read the
 * RESPUESTA/ERROR code from the returned XML and turn it into an HTTP result.
 */
using Prestamos.Models.Pago;
using System.Collections.Generic;
using System.Web.Http;
using System.Xml;
using System.Xml.Serialization;
using WE8Generales;

namespace Prestamos.Controllers
{
    [RoutePrefix("PAGOS")]
    public class PagosController : ApiController
    {

        [HttpGet]
        [Route("getReferenciasPago/{sIdLorrinix}/{sIdPrestamo}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getReferenciasPago(string sIdLorrinix, string sIdPrestamo)
        {
            Prestamos.Negocio.RNPagos oRNPagos;
            XmlDocument xmlDocRespuesta;
            ConvertJson oConvertJson = new ConvertJson();
            oRNPagos = new Negocio.RNPagos(sIdLorrinix);
            xmlDocRespuesta = oRNPagos.getReferenciasPago(sIdPrestamo);
            // No status check is made here, so whatever XML comes back, including an error reply,
            // is converted and returned with a 200 status.
            return oConvertJson.convertToJson(xmlDocRespuesta);
        }


        [HttpPost]
        [Route("procesarPagoWeb/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult procesarPagoWeb([FromUri] string sIdLorrinix, [FromBody] AlistamientoPago oAlistamientoPago)
        {

            Prestamos.Negocio.RNPagos oRNPagos;
            XmlDocument xmlDocRespuesta = new XmlDocument();

            ConvertJson oConvertJson = new ConvertJson();

           
                oRNPagos = new Negocio.RNPagos(sIdLorrinix);
                xmlDocRespuesta = oRNPagos.procesarPagoWeb(oAlistamientoPago);

                // The reply must contain a RESPUESTA/ERROR node holding an integer. A value of 0
                // yields an empty 200 response, and any other value, for example 3, takes the
                // BadRequest branch. A missing node or non-numeric text makes this line throw
                // instead of returning a result.
                if (int.Parse(xmlDocRespuesta.SelectSingleNode("RESPUESTA/ERROR").InnerText) == 0)
                {
                    return Ok();
                }
                else
                {
                    // DESCRIPCION is optional: when present, its text becomes the 400 message;
                    // otherwise a fixed message is sent.
                    if(xmlDocRespuesta.SelectSingleNode("RESPUESTA/DESCRIPCION") != null)
                    {
                        return BadRequest(xmlDocRespuesta.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
                    }
                    else
                    {
                        return BadRequest("ERROR SIN DESCRIPCION");
                    }
                    
                   
                }
            
          


        }

        [HttpPost]
        [Route("procesarNPagosWeb/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult procesarNPagosWeb([FromUri] string sIdLorrinix, [FromBody] List<AlistamientoPago> oListaAlistamientoPago)
        {

            Prestamos.Negocio.RNPagos oRNPagos;
            XmlDocument xmlDocRespuesta = new XmlDocument();

            ConvertJson oConvertJson = new ConvertJson();


            oRNPagos = new Negocio.RNPagos(sIdLorrinix);
            xmlDocRespuesta = oRNPagos.procesarNPagoWeb(oListaAlistamientoPago);

            if (int.Parse(xmlDocRespuesta.SelectSingleNode("RESPUESTA/ERROR").InnerText) == 0)
            {
                return Ok();
            }
            else
            {
                if (xmlDocRespuesta.SelectSingleNode("RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xmlDocRespuesta.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("ERROR SIN DESCRIPCION");
                }
            }




        }

    }
}
