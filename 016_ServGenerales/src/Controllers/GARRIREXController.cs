/*
 * Provides GET endpoints under the GARRIREX prefix. Each builds an RNAKZ for an idLorrinix, calls
 * one RNAKZ query and returns the XmlDocument it gets back, converted to a JSON string. Most
 * actions take idLorrinix from the route; getBusqueda, getValoresAPagar, getSolicitudesporProducto
 * and getTodosCreditosconSaldo read it from the request values instead. No action inspects the
 * reply for errors, so whatever RNAKZ returns is sent with a success status unless an exception is
 * thrown. Tdoc and Ndoc are treated as an optional pair, while other request values are read as
 * required.
 */
using System.Net.Http;
using System.Web.Http;
using System.Web.Security;
using ServGenerales.Negocio;
using ServGenerales.Models;
using Newtonsoft.Json;
using System.Web;
using System.Xml;
using System.Web.Script.Services;
using RenveRex;
using WE8Generales;
using System.Web.Http.Results;
using Newtonsoft.Json.Linq;
using System.Net.Mail;
using System.Net.Http.Headers;
using PrisaDex;

namespace ServGenerales.Controllers
{
    [RoutePrefix("GARRIREX")]
    public class GARRIREXController : ApiController
    {
        [HttpGet]
        [Route("getEncabezadoGARRIREX/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getEncabezadoGARRIREX(string idLorrinix)
        {
            RNAKZ objRNAKZ;
            string Tdoc = "";
            string Ndoc = "";
            HttpRequest httpRequest = HttpContext.Current.Request;
            // Tdoc and Ndoc are used only when both are present. If either is missing, both stay
            // empty; for example, sending Tdoc alone passes ("", "") to RNAKZ.
            if (httpRequest.Params["Tdoc"] != null && httpRequest.Params["Ndoc"] != null)
            {
                Tdoc = httpRequest.Params["Tdoc"].ToString();
                Ndoc = httpRequest.Params["Ndoc"].ToString();
            }
            XmlDocument retDoc = new XmlDocument();
            ConvertJson objConvertJso = new ConvertJson();
            objRNAKZ = new RNAKZ(idLorrinix);
            // The document created above is replaced by the RNAKZ result, and only that result is
            // converted.
            retDoc = objRNAKZ.getEncabezadoGARRIREX(Tdoc, Ndoc);
            return objConvertJso.convertXMLToJson(retDoc);
        }

        [HttpGet]
        [Route("getInfoGraficaGARRIREX/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getInfoGraficaGARRIREX(string idLorrinix)
        {
            RNAKZ objRNAKZ;
            HttpRequest httpRequest = HttpContext.Current.Request;
            XmlDocument retDoc = new XmlDocument();
            ConvertJson objConvertJso = new ConvertJson();
            objRNAKZ = new RNAKZ(idLorrinix);
            // The chart data comes from a parameterless RNAKZ call, so the result depends only on
            // the idLorrinix route value.
            retDoc = objRNAKZ.getInfoGraficaGARRIREX();
            return objConvertJso.convertXMLToJson(retDoc);
        }

        /// <summary>
        /// Here tipo is a route segment, passed first to GET_DETALLEHOMEAKZ and followed by the
        /// optional Tdoc and Ndoc pair.
        /// </summary>
        [HttpGet]
        [Route("getDetalleHomeGARRIREX/{idLorrinix}/{tipo}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getDetalleHomeGARRIREX(string idLorrinix, string tipo)
        {
            RNAKZ objRNAKZ;
            HttpRequest httpRequest = HttpContext.Current.Request;
            string Tdoc = "";
            string Ndoc = "";
            if (httpRequest.Params["Tdoc"] != null && httpRequest.Params["Ndoc"] != null)
            {
                Tdoc = httpRequest.Params["Tdoc"].ToString();
                Ndoc = httpRequest.Params["Ndoc"].ToString();
            }
            XmlDocument retDoc = new XmlDocument();
            ConvertJson objConvertJso = new ConvertJson();
            objRNAKZ = new RNAKZ(idLorrinix);
            retDoc = objRNAKZ.GET_DETALLEHOMEAKZ(tipo, Tdoc, Ndoc);
            return objConvertJso.convertXMLToJson(retDoc);
        }

        /// <summary>
        /// Proyecto and mes come straight from the route and are passed as strings without any
        /// format check; for example, a path ending in /P1/03 passes "P1" and "03".
        /// </summary>
        [HttpGet]
        [Route("getFacturacionById/{idLorrinix}/{Proyecto}/{mes}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getFacturacionById(string idLorrinix, string Proyecto, string mes)
        {
            RNAKZ objRNAKZ;

            XmlDocument retDoc = new XmlDocument();
            ConvertJson objConvertJso = new ConvertJson();
            objRNAKZ = new RNAKZ(idLorrinix);
            retDoc = objRNAKZ.getFacturacionById(Proyecto, mes);
            return objConvertJso.convertXMLToJson(retDoc);
        }

        [HttpGet]
        [Route("getDetalleDiscriminadoHomeGARRIREX/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getDetalleDiscriminadoHomeGARRIREX(string idLorrinix)
        {
            RNAKZ objRNAKZ;
            
            HttpRequest httpRequest = HttpContext.Current.Request;
            // tipo and producto are required request values, unlike the optional Tdoc and Ndoc
            // pair read next.
            string tipo = httpRequest.Params["tipo"].ToString();
            string prod = httpRequest.Params["producto"].ToString();
            string Tdoc = "";
            string Ndoc = "";
            if (httpRequest.Params["Tdoc"] != null && httpRequest.Params["Ndoc"] != null)
            {
                Tdoc = httpRequest.Params["Tdoc"].ToString();
                Ndoc = httpRequest.Params["Ndoc"].ToString();
            }
            XmlDocument retDoc = new XmlDocument();
            ConvertJson objConvert = new ConvertJson();
            objRNAKZ = new RNAKZ(idLorrinix);
            // The query receives four arguments in this order: tipo, product, Tdoc, Ndoc. The last
            // two are empty when the pair is incomplete.
            retDoc = objRNAKZ.getDetalleDiscriminadoHomeGARRIREX(tipo, prod, Tdoc, Ndoc);
            return objConvert.convertXMLToJson(retDoc);
        }


        [HttpGet]
        [Route("getBusqueda")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getBusqueda()
        {
            RNAKZ objRNAKZ;
            HttpRequest httpRequest = HttpContext.Current.Request;
            // idLorrinix comes from the request values here rather than the route, so the path is
            // just getBusqueda and the request must carry both idLorrinix and Busqueda.
            string idLorrinix = httpRequest.Params["idLorrinix"].ToString();
            string busqueda = httpRequest.Params["Busqueda"].ToString();
            
            XmlDocument retDoc = new XmlDocument();
            ConvertJson objConvert = new ConvertJson();
            objRNAKZ = new RNAKZ(idLorrinix);
            // The search text is passed on exactly as received.
            retDoc = objRNAKZ.getBusqueda(busqueda);
            return objConvert.convertXMLToJson(retDoc);
        }


        [HttpGet]
        [Route("getAllUnidades/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getAllUnidades(string idLorrinix)
        {
            RNAKZ objRNAKZ;
            
            XmlDocument retDoc = new XmlDocument();
            ConvertJson objConvert = new ConvertJson();
            objRNAKZ = new RNAKZ(idLorrinix);
            // This listing takes no filter; the result depends only on idLorrinix.
            retDoc = objRNAKZ.getAllUnidades();
            return objConvert.convertXMLToJson(retDoc);
        }

        [HttpGet]
        [Route("getCExUnidad/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getCExUnidad(string idLorrinix)
        {
            RNAKZ objRNAKZ;
            XmlDocument retDoc = new XmlDocument();
            HttpRequest httpRequest = HttpContext.Current.Request;
            // The request key is sIdPrestamo, and it must be present. getFacturasxUnidad reads the
            // same key.
            string Prestamo = httpRequest.Params["sIdPrestamo"].ToString();
            ConvertJson objConvert = new ConvertJson();
            objRNAKZ = new RNAKZ(idLorrinix);
            retDoc = objRNAKZ.getCExUnidad(Prestamo);
            return objConvert.convertXMLToJson(retDoc);
        }

        [HttpGet]
        [Route("getFacturasxUnidad/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getFacturasxUnidad(string idLorrinix)
        {
            RNAKZ objRNAKZ;
            XmlDocument retDoc = new XmlDocument();
            HttpRequest httpRequest = HttpContext.Current.Request;
            // As in getCExUnidad, the unit is selected by the required sIdPrestamo request value.
            string Prestamo = httpRequest.Params["sIdPrestamo"].ToString();
            ConvertJson objConvert = new ConvertJson();
            objRNAKZ = new RNAKZ(idLorrinix);
            retDoc = objRNAKZ.getFacturasxUnidad(Prestamo);
            return objConvert.convertXMLToJson(retDoc);
        }


        [HttpGet]
        [Route("getValoresAPagar")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getValoresAPagar()
        {
            RNAKZ objRNAKZ;
            XmlDocument retDoc = new XmlDocument();
            HttpRequest httpRequest = HttpContext.Current.Request;
            // idLorrinix, solicitud and fecha must all be present in the request values. solicitud
            // and fecha are passed to RNAKZ as raw strings and are not parsed here.
            string idLorrinix = httpRequest.Params["idLorrinix"].ToString();
            string solicitud = httpRequest.Params["solicitud"].ToString();
            string fecha = httpRequest.Params["fecha"].ToString();
            ConvertJson objConvert = new ConvertJson();
            objRNAKZ = new RNAKZ(idLorrinix);
            retDoc = objRNAKZ.getValoresAPagar(solicitud, fecha);
            return objConvert.convertXMLToJson(retDoc);
        }


        [HttpGet]
        [Route("getSolicitudesporProducto")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getSolicitudesporProducto()
        {
            RNAKZ objRNAKZ;
            XmlDocument retDoc = new XmlDocument();
            HttpRequest httpRequest = HttpContext.Current.Request;
            // Only idLorrinix is read, and the query itself takes no further arguments.
            string idLorrinix = httpRequest.Params["idLorrinix"].ToString();
            ConvertJson objConvert = new ConvertJson();
            objRNAKZ = new RNAKZ(idLorrinix);
            retDoc = objRNAKZ.getSolicitudesporProducto();
            return objConvert.convertXMLToJson(retDoc);
        }

        [HttpGet]
        [Route("getTodosCreditosconSaldo")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getTodosCreditosconSaldo()
        {
            RNAKZ objRNAKZ;
            XmlDocument retDoc = new XmlDocument();
            HttpRequest httpRequest = HttpContext.Current.Request;
            string idLorrinix = httpRequest.Params["idLorrinix"].ToString();
            // fecha is passed to getTodosCreditosconSaldo as an unparsed string, so its format is
            // whatever the client sent.
            string fecha = httpRequest.Params["fecha"].ToString();
            ConvertJson objConvert = new ConvertJson();
            objRNAKZ = new RNAKZ(idLorrinix);
            retDoc = objRNAKZ.getTodosCreditosconSaldo(fecha);
            return objConvert.convertXMLToJson(retDoc);
        }

    }
}
