/*
 * Provides authentication and system-user lookup endpoints under the Login prefix. Each one builds
 * a business object from the client id in the route and delegates the check to it. Credentials and
 * tokens arrive either as route segments or through HttpRequest.Params, and the TCI and GARRIREX
 * logins also pass the caller address from getIp. Actions typed as IHttpActionResult test
 * ErrorD.Nivel, treat "0" as success and otherwise answer 400 with hand-built JSON text. Actions
 * typed to return the user object pass it on whatever its error state, and ValidarToken maps an
 * XML answer instead.
 */
using PrisaDex;
using RenveRex;
using Newtonsoft.Json.Linq;
using ServGenerales.Negocio;
using System;
using System.Linq;
using System.Web;
using System.Web.Http;
using System.Web.Security;
using System.Web.Script.Serialization;
using System.Web.Script.Services;
using System.Xml;
using WE8Generales;

namespace ServGenerales.Controllers
{
    [RoutePrefix("Login")]
    public class LoginController : ApiController
    {
        /// <summary>
        /// Username and password travel as route segments of a GET. The literal "1" goes as the
        /// first argument, and the returned UsuarioSistema is serialized as is, error fields
        /// included.
        /// </summary>
        [HttpGet, Route("loginWE8/{user}/{pass}/{idLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public WE8Generales.UsuarioSistema loginWE8(string user, string pass, string idLorrinix)
        {

            RNGeneral RNGral = new RNGeneral(idLorrinix);
            return RNGral.persona_IngresoWE8("1", user, pass);

        }

        [HttpGet, Route("loginTokenWE8/{sIDLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public UsuarioActivo loginTokenWE8(string sIDLorrinix)
        {
            HttpRequest httpRequest = HttpContext.Current.Request;
            //Generamos el objeto RN para interactuar con las consultas
            FRNLorrinix oFRNLorrinix = new FRNLorrinix(sIDLorrinix);
            //Moldeamos el token de acceso
            string cToken = httpRequest.Params["Token"].ToString();
            // The token is percent-decoded before validation, so "a%2Bb%3D" becomes "a+b=". A
            // request without a Token parameter throws at the ToString call above.
            cToken = Uri.UnescapeDataString(cToken);

            //Invocamos el método del RN para validar el token
            return oFRNLorrinix.Persona_IngresoPorToken(cToken);
        }

        /// <summary>
        /// Two loginTCI routes coexist: this one takes user, password and client id as three
        /// segments, the other only the client id, so attribute routing separates them by segment
        /// count. This variant always sends authentication type "1".
        /// </summary>
        [HttpGet, Route("loginTCI/{user}/{pass}/{idLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public WE8Generales.UsuarioSistema loginTCI(string user, string pass, string idLorrinix)
        {
            //Se hace ip por separado.
            HttpRequest httpRequest = HttpContext.Current.Request;
            string ip = this.getIp();
            
            
            RNGeneral RNGral = new RNGeneral(idLorrinix);
            return RNGral.persona_IngresoTCI(user, pass, ip, "1" );
        }

        /// <summary>
        /// User and Pass come from request parameters, and either one missing throws. The
        /// authentication type comes from GetipoAuth, so a request without TipoAuth behaves like
        /// the three-segment route.
        /// </summary>
        [HttpGet, Route("loginTCI/{sIdLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult loginTCI(string sIdLorrinix)
        {
            //Se hace ip por separado.
            HttpRequest httpRequest = HttpContext.Current.Request;  
            string ip = this.getIp();

            string user = httpRequest.Params["User"].ToString();
            string pass = httpRequest.Params["Pass"].ToString();
            string TipoAuth = GetipoAuth(httpRequest);

            string resultadoError;
            WE8Generales.UsuarioSistema resultado;
            
            WE8Generales.RNGeneral RNGral = new WE8Generales.RNGeneral(sIdLorrinix);
            resultado = RNGral.persona_IngresoTCI(user, pass, ip, TipoAuth);

            // A Nivel other than "0" means the login was rejected. The error fields are
            // concatenated into JSON-shaped text: Nivel "2" with Descripcion "Clave" gives
            // {"Nivel":"2","Descripcion":"Clave","TDOC":...,"NDOC":...}. BadRequest(string) then
            // carries that text in the Message property of the error response.
            if (resultado.ErrorD.Nivel != "0")
            {
                resultadoError = "{\"Nivel\":\"" + resultado.ErrorD.Nivel + "\",\"Descripcion\":\"" + resultado.ErrorD.Descripcion + "\",\"TDOC\":\"" + resultado.TDOC + "\",\"NDOC\":\"" + resultado.NDOC + "\"}";
                return BadRequest(resultadoError);
            }

            return Ok(resultado);


        }

        /// <summary>
        /// This action treats the mere presence of a /RESPUESTA/ERROR node as failure, whatever its
        /// value, unlike actions that compare ERROR with "0". On success it returns the XML
        /// converted to a JSON string. The TOKEN parameter must be present or its ToString call
        /// throws.
        /// </summary>
        [HttpGet, Route("ValidarToken/{sIdLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult ValidarToken(string sIdLorrinix)
        {

            ConvertJson convertTojson = new ConvertJson();

            RNSesion RNCreNom = new RNSesion(sIdLorrinix);
            XmlDocument resultado;

            HttpRequest httpRequest = HttpContext.Current.Request;
            string Token = (httpRequest.Params["TOKEN"]).ToString();

            resultado = RNCreNom.ValidarToken(Token);


            if (resultado.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                if (resultado.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(resultado.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error no especificado.");
                }
            }

            return Ok(convertTojson.convertXMLToJson(resultado));

        }

        /// <summary>
        /// Gives "1" both when TipoAuth is absent and when reading the parameters throws, so the
        /// caller never receives null.
        /// </summary>
        public string GetipoAuth(HttpRequest httpRequest)
        {
            //Tipo de autenticacion a realizar Login 1/ recuperar clave/delegado 2
            try
            {
                string sTipoAuth = "1";
                if (httpRequest.Params["TipoAuth"] != null)
                {
                    sTipoAuth = httpRequest.Params["TipoAuth"].ToString();
                }
                return sTipoAuth;
            }
            catch{
                return "1";
            }
           

        }

        /// <summary>
        /// Looks up a system user by the Tdoc and Ndoc request parameters, both required. A
        /// non-zero Nivel is reported in the same JSON shape as loginTCI.
        /// </summary>
        [HttpGet, Route("GetUsuSistema/{sIdLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult GetUsuSistema(string sIdLorrinix)
        {
            //Se hace ip por separado.
            HttpRequest httpRequest = HttpContext.Current.Request;
            string ip = this.getIp();
            string Tdoc = httpRequest.Params["Tdoc"].ToString();
            string Ndoc = httpRequest.Params["Ndoc"].ToString();
            string resultadoError;
            WE8Generales.UsuarioSistema resultado;

            WE8Generales.RNGeneral RNGral = new WE8Generales.RNGeneral(sIdLorrinix);
            resultado = RNGral.GetUsuSistema(Tdoc, Ndoc);

            if (resultado.ErrorD.Nivel != "0")
            {
                resultadoError = "{\"Nivel\":\"" + resultado.ErrorD.Nivel + "\",\"Descripcion\":\"" + resultado.ErrorD.Descripcion + "\",\"TDOC\":\"" + resultado.TDOC + "\",\"NDOC\":\""+ resultado.NDOC + "\"}";
                return BadRequest(resultadoError);
            }

            return Ok(resultado);
        }

        /// <summary>
        /// The result is the UsuariosSistemasC collection type rather than a single user. No
        /// document data is read here, so on rejection TDOC is left empty and the submitted user
        /// name is reported as NDOC.
        /// </summary>
        [HttpGet, Route("loginGARRIREX/{sIdLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult loginGARRIREX(string sIdLorrinix)
        {
            HttpRequest httpRequest = HttpContext.Current.Request;
            string ip = this.getIp();
            string user = httpRequest.Params["User"].ToString();
            string pass = httpRequest.Params["Pass"].ToString();
            string resultadoError;
            UsuariosSistemasC resultado;

            WE8Generales.RNGeneral RNGral = new WE8Generales.RNGeneral(sIdLorrinix);
            resultado = RNGral.persona_IngresoGARRIREX(user, pass, ip);

            if (resultado.ErrorD.Nivel != "0")
            {
                resultadoError = "{\"Nivel\":\"" + resultado.ErrorD.Nivel + "\",\"Descripcion\":\"" + resultado.ErrorD.Descripcion + "\",\"TDOC\":\"\",\"NDOC\":\"" + user + "\"}";
                return BadRequest(resultadoError);
            }

            return Ok(resultado);
        }

        /// <summary>
        /// Document type and number both come from the route. The error text reports the route's
        /// ndoc with an empty TDOC.
        /// </summary>
        [HttpGet, Route("GetAllUsuarioSistema/{tdoc}/{ndoc}/{idLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult GetAllUsuarioSistema(string tdoc, string ndoc, string idLorrinix)
        {
            WE8Generales.UsuariosSistemasC resultado;

            WE8Generales.RNGeneral RNGral = new WE8Generales.RNGeneral(idLorrinix);
            resultado = RNGral.geEmpresasUsuarioSistema(tdoc,ndoc);

            if (resultado.ErrorD.Nivel != "0")
            {
                string resultadoError = "{\"Nivel\":\"" + resultado.ErrorD.Nivel + "\",\"Descripcion\":\"" + resultado.ErrorD.Descripcion + "\",\"TDOC\":\"\",\"NDOC\":\"" + ndoc + "\"}";
                return BadRequest(resultadoError);
            }

            return Ok(resultado);
        }

        /// <summary>
        /// No Nivel check is made here: whatever getUsuarioSistema returns is sent with a 200
        /// status.
        /// </summary>
        [HttpGet, Route("GetUsuarioSistema/{tdoc}/{ndoc}/{idLorrinix}"), ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public WE8Generales.UsuarioSistema GetUsuarioSistema(string tdoc, string ndoc, string idLorrinix)
        {

            WE8Generales.RNGeneral RNGral = new WE8Generales.RNGeneral(idLorrinix);
            return RNGral.getUsuarioSistema(tdoc, ndoc);
        }


        /// <summary>
        /// Prefers the last trimmed entry of X-Forwarded-For; a missing or empty header falls
        /// through to REMOTE_ADDR.
        /// </summary>
        public string getIp()
        {
            string ip = null;

            ip = System.Web.HttpContext.Current.Request.ServerVariables["HTTP_X_FORWARDED_FOR"];

            if (string.IsNullOrEmpty(ip))
            {
                ip = System.Web.HttpContext.Current.Request.ServerVariables["REMOTE_ADDR"];
            }
            else
            {
                ip = ip.Split(',').Last().Trim();
            }
            return (ip);
        }
    }
}
