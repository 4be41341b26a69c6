/*
 * Serves school-related queries under the Escuelas route prefix as GET actions. Each action
 * creates a Negocio.RNEscuela for one tenant id, calls one method that returns an XmlDocument, and
 * sends the result back as a JSON string. The first group (getEventos through getBusqueda) reads
 * every input, tenant id included, from HttpRequest.Params and converts with convertXMLToJson. The
 * later actions take the tenant id from the route and convert with convertToJson instead. No
 * action inspects the result for errors, so any call that returns without an exception is answered
 * with 200.
 */
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Xml;
using System.Web.Script.Services;

namespace ServGenerales.Controllers
{
    [RoutePrefix("Escuelas")]
    public class EscuelasController : ApiController
    {
        /// <summary>
        /// Lists events for the tenant named by the idLorrinix request parameter.
        /// </summary>
        [HttpGet]
        [Route("getEventos")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getEventos()
        {
            Negocio.RNEscuela objetoRN;
            XmlDocument oXMLDocument = new XmlDocument();
            HttpRequest oHttpRequest = HttpContext.Current.Request;
            // HttpRequest.Params merges the query string, form, cookies and server variables, so
            // idLorrinix may arrive through any of them. The indexer gives null for an absent key,
            // so the parameter is required before ToString can succeed.
            string idLorrinix = oHttpRequest.Params["idLorrinix"].ToString();
            WE8Generales.ConvertJson convert = new WE8Generales.ConvertJson();

            objetoRN = new Negocio.RNEscuela(idLorrinix);
            oXMLDocument = objetoRN.getEventos();

            return convert.convertXMLToJson(oXMLDocument);
        }
        /// <summary>
        /// Follows the same flow as getEventos, with no input besides the tenant id.
        /// </summary>
        [HttpGet]
        [Route("getSolicitudesporProducto")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getSolicitudesporProducto()
        {
            Negocio.RNEscuela objetoRN;
            XmlDocument oXMLDocument = new XmlDocument();
            HttpRequest oHttpRequest = HttpContext.Current.Request;
            string idLorrinix = oHttpRequest.Params["idLorrinix"].ToString();
            WE8Generales.ConvertJson convert = new WE8Generales.ConvertJson();

            objetoRN = new Negocio.RNEscuela(idLorrinix);
            oXMLDocument = objetoRN.getSolicitudesporProducto();

            return convert.convertXMLToJson(oXMLDocument);
        }
        [HttpGet]
        [Route("getTodosCreditosconSaldo")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getTodosCreditosconSaldo()
        {
            Negocio.RNEscuela objetoRN;
            XmlDocument oXMLDocument = new XmlDocument();
            HttpRequest oHttpRequest = HttpContext.Current.Request;
            string idLorrinix = oHttpRequest.Params["idLorrinix"].ToString();
            // fecha is passed on as the raw request string. Nothing here parses or checks its
            // format, so it must already be in whatever form getTodosCreditosconSaldo accepts.
            string fecha = oHttpRequest.Params["fecha"].ToString(); 
            WE8Generales.ConvertJson convert = new WE8Generales.ConvertJson();

            objetoRN = new Negocio.RNEscuela(idLorrinix);
            oXMLDocument = objetoRN.getTodosCreditosconSaldo(fecha);

            return convert.convertXMLToJson(oXMLDocument);
        }

        /// <summary>
        /// Looks up credits by a document type and number pair, TDoc and NDoc; both are required
        /// request parameters.
        /// </summary>
        [HttpGet]
        [Route("getCreditosByEstudiante")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getCreditosByEstudiante()
        {
            Negocio.RNEscuela objetoRN;
            HttpRequest oHttpRequest = HttpContext.Current.Request;
            string idLorrinix = oHttpRequest.Params["idLorrinix"].ToString();
            string TDoc = oHttpRequest.Params["TDoc"].ToString();
            string NDoc = oHttpRequest.Params["NDoc"].ToString();
            XmlDocument oXMLDocument = new XmlDocument();
            WE8Generales.ConvertJson convert = new WE8Generales.ConvertJson();

            objetoRN = new Negocio.RNEscuela(idLorrinix);
            oXMLDocument = objetoRN.getCreditosByEstudiante(TDoc, NDoc);

            return convert.convertXMLToJson(oXMLDocument);
        }

        /// <summary>
        /// Returns concept detail for one idSolicitud, which is read from the request parameters
        /// together with the tenant id.
        /// </summary>
        [HttpGet]
        [Route("GetDetalleConceptos")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string GetDetalleConceptos()
        {
            Negocio.RNEscuela objetoRN;
            HttpRequest oHttpRequest = HttpContext.Current.Request;
            string idLorrinix = oHttpRequest.Params["idLorrinix"].ToString();
            string idSolicitud = oHttpRequest.Params["idSolicitud"].ToString();
            XmlDocument oXMLDocument = new XmlDocument();
            WE8Generales.ConvertJson convert = new WE8Generales.ConvertJson();

            objetoRN = new Negocio.RNEscuela(idLorrinix);
            oXMLDocument = objetoRN.GetDetalleConceptos(idSolicitud);

            return convert.convertXMLToJson(oXMLDocument);
        }

        /// <summary>
        /// This empty public constructor is equivalent to the one the language would supply. It
        /// keeps a public parameterless constructor available, which Web API's default activator
        /// uses to create the controller for each request.
        /// </summary>
        public EscuelasController()
        {
        }

        [HttpGet]
        [Route("buscarInvitacion")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string buscarInvitacion()
        {
            Negocio.RNEscuela objetoRN;
            HttpRequest oHttpRequest = HttpContext.Current.Request;
            // Unlike its neighbours, this action reads the tenant id from the parameter named
            // idkatios, not idLorrinix, so callers must send that name.
            string idkatios = oHttpRequest.Params["idkatios"].ToString();
            string email = oHttpRequest.Params["email"].ToString();
            string celular = oHttpRequest.Params["celular"].ToString();

            XmlDocument oXMLDocument = new XmlDocument();
            WE8Generales.ConvertJson convert = new WE8Generales.ConvertJson();

            objetoRN = new Negocio.RNEscuela(idkatios);
            // email and celular are both forwarded to the invitation search. All three parameters
            // are required, because each is read with ToString.
            oXMLDocument = objetoRN.buscarInvitacion(email, celular);

            return convert.convertXMLToJson(oXMLDocument);
        }

        [HttpGet]
        [Route("getBusqueda")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getBusqueda()
        {
            Negocio.RNEscuela objetoRN;
            HttpRequest oHttpRequest = HttpContext.Current.Request;
            string idLorrinix = oHttpRequest.Params["idLorrinix"].ToString(); 
            // The search text is taken from the parameter named Busqueda, which differs from the
            // local variable's name.
            string sBusqueda = oHttpRequest.Params["Busqueda"].ToString();
            XmlDocument oXMLDocument = new XmlDocument();
            WE8Generales.ConvertJson convert = new WE8Generales.ConvertJson();

            objetoRN = new Negocio.RNEscuela(idLorrinix);
            oXMLDocument = objetoRN.getBusqueda(sBusqueda);

            return convert.convertXMLToJson(oXMLDocument);
        }

        /// <summary>
        /// The tenant id here is a route segment. The JSON is produced by convertToJson rather than
        /// by convertXMLToJson, the converter used by the query-parameter actions above.
        /// </summary>
        [HttpGet]
        [Route("getPrestamosActivos/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getPrestamosActivos(string idLorrinix)
        {
            Negocio.RNEscuela objetoRN;
            string TDoc,NDoc;
            TDoc = "";
            NDoc = "";
            XmlDocument oXMLDocument = new XmlDocument();
            WE8Generales.ConvertJson convert = new WE8Generales.ConvertJson();

            objetoRN = new Negocio.RNEscuela(idLorrinix);

            oXMLDocument = objetoRN.getPrestamosActivos();

            return convert.convertToJson(oXMLDocument);
        }
        
       
        /// <summary>
        /// Mixes both input styles: the tenant id comes from the route, while TDoc and NDoc come
        /// from request parameters. The parameters replace the empty starting values, and both must
        /// be present.
        /// </summary>
        [HttpGet]
        [Route("getPrestamosPorPersonas/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getPrestamosPorPersonas(string idLorrinix)
        {
            Negocio.RNEscuela objetoRN;
            string TDoc, NDoc;
            TDoc = "";
            NDoc = "";
            HttpRequest oHttpRequest = HttpContext.Current.Request;
            TDoc = oHttpRequest.Params["TDoc"].ToString();
            NDoc = oHttpRequest.Params["NDoc"].ToString();
            XmlDocument oXMLDocument = new XmlDocument();
            WE8Generales.ConvertJson convert = new WE8Generales.ConvertJson();

            objetoRN = new Negocio.RNEscuela(idLorrinix);

            oXMLDocument = objetoRN.getPrestamosPorPersonas(TDoc, NDoc);

            return convert.convertToJson(oXMLDocument);
        }

        /// <summary>
        /// Forwards the route segments tipo and producto to RNEscuela.GetDiscriminadoHome without
        /// checking them.
        /// </summary>
        [HttpGet]
        [Route("GetDiscriminadoHome/{idLorrinix}/{tipo}/{producto}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string GetDiscriminadoHome(string idLorrinix, string tipo,string producto)
        {
            Negocio.RNEscuela objetoRN;
            string TDoc, NDoc;
            TDoc = "";
            NDoc = "";
            XmlDocument oXMLDocument = new XmlDocument();
            WE8Generales.ConvertJson convert = new WE8Generales.ConvertJson();

            objetoRN = new Negocio.RNEscuela(idLorrinix);

            oXMLDocument = objetoRN.GetDiscriminadoHome(tipo,producto);

            return convert.convertToJson(oXMLDocument);
        }
      
        /// <summary>
        /// Works like GetDiscriminadoHome, but forwards only the tipo segment.
        /// </summary>
        [HttpGet]
        [Route("GetHomeDetalle/{idLorrinix}/{tipo}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string GetHomeDetalle(string idLorrinix, string tipo)
        {
            Negocio.RNEscuela objetoRN;
            string TDoc, NDoc;
            TDoc = "";
            NDoc = "";
            XmlDocument oXMLDocument = new XmlDocument();
            WE8Generales.ConvertJson convert = new WE8Generales.ConvertJson();

            objetoRN = new Negocio.RNEscuela(idLorrinix);

            oXMLDocument = objetoRN.GetHomeDetalle(tipo);

            return convert.convertToJson(oXMLDocument);
        }

        /// <summary>
        /// Oficina, the last route segment, is the only filter forwarded to RNEscuela.GetHome.
        /// </summary>
        [HttpGet]
        [Route("GetHome/{idLorrinix}/{Oficina}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string GetHome(string idLorrinix,string Oficina)
        {
            Negocio.RNEscuela objetoRN;
            string TDoc, NDoc;
            TDoc = "";
            NDoc = "";
            XmlDocument oXMLDocument = new XmlDocument();
            WE8Generales.ConvertJson convert = new WE8Generales.ConvertJson();

            objetoRN = new Negocio.RNEscuela(idLorrinix);

            oXMLDocument = objetoRN.GetHome(Oficina);

            return convert.convertToJson(oXMLDocument);
        }

        /// <summary>
        /// Takes nothing but the tenant id and returns RNEscuela.SolicitudesxEstado converted with
        /// convertToJson.
        /// </summary>
        [HttpGet]
        [Route("SolicitudesxEstado/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string SolicitudesxEstado(string idLorrinix)
        {
            Negocio.RNEscuela objetoRN;
            string TDoc, NDoc;
            TDoc = "";
            NDoc = "";
            XmlDocument oXMLDocument = new XmlDocument();
            WE8Generales.ConvertJson convert = new WE8Generales.ConvertJson();

            objetoRN = new Negocio.RNEscuela(idLorrinix);

            oXMLDocument = objetoRN.SolicitudesxEstado();

            return convert.convertToJson(oXMLDocument);
        }

     
        /// <summary>
        /// Usuario must be supplied as a request parameter. It is the only argument passed to
        /// getInvitacionesPendientes, while the tenant id comes from the route.
        /// </summary>
        [HttpGet]
        [Route("getInvitacionesPendientes/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getInvitacionesPendientes(string idLorrinix)
        {
            Negocio.RNEscuela objetoRN;
            string Usuario;
            Usuario = "";
            HttpRequest oHttpRequest = HttpContext.Current.Request;
            Usuario = oHttpRequest.Params["Usuario"].ToString();
            XmlDocument oXMLDocument = new XmlDocument();
            WE8Generales.ConvertJson convert = new WE8Generales.ConvertJson();

            objetoRN = new Negocio.RNEscuela(idLorrinix);

            oXMLDocument = objetoRN.getInvitacionesPendientes(Usuario);

            return convert.convertToJson(oXMLDocument);
        }

    }
}
