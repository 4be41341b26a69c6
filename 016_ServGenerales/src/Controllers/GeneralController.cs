/*
 * Routes HTTP requests under the General prefix to business-layer classes and turns their answers
 * into HTTP responses. Each action takes its inputs from one or more of three places: route
 * segments, HttpContext.Current.Request.Params, or a JSON or XML body. It then builds a new
 * RNGral, FRNLorrinix, RNGeneral, RNSesion or RNStimulsoft from the idLorrinix-style identifier
 * and makes one business call. Most calls return an XmlDocument rooted at RESPUESTA, which
 * ConvertJson turns into JSON text; the rest return a JObject whose Error or error key marks
 * failure. The class has no fields and every action creates its own helpers, so actions share no
 * state and need no call order.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ServGenerales.Models.Clasificacion;
using ServGenerales.Models.PerTipoDEF;
using ServGenerales.Negocio;
using System;
using WE7EncCLV;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Web;
using System.Web.Http;
using System.Xml;
using System.Xml.Linq;
using Trace;
using WE8Generales;
using System.Configuration;
using RenveRex;
using PrisaDex;
using ServGenerales.Negocio.RNStimulsoft;

namespace ServGenerales.Controllers
{
    /// <summary>
    /// Every Route below is relative to this prefix, so for example getTareas is served at
    /// General/getTareas. Success is detected in three ways: an ERROR node whose text is exactly
    /// "0", the absence of an ERROR node, or a missing Error or error key in a JObject. Check which
    /// one an action uses before changing the business method it calls.
    /// </summary>
    [RoutePrefix("General")]
    public class GeneralController : ApiController
    {
        // GENERAL
        [System.Web.Http.HttpGet]
        [Route("getUsuariosSistema")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getUsuariosSistema()
        {
            // Reads idLorrinix from the request, asks RNGral for the system users and answers with
            // their JSON. Failure here means any /RESPUESTA/ERROR node exists, whatever its text.
            // A response that carries ERROR with "0" therefore still ends in BadRequest, unlike
            // the CRUD actions below, which test the value.
            XmlDocument result;
            string resultJson;
            ConvertJson ConvertJSON = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;
            

            // Params merges the query string, form, cookies and server variables and returns null
            // for a missing key. A request without idLorrinix therefore throws
            // NullReferenceException here, before any business call. The same holds for every
            // req.Params[...].ToString() in this class.
            string empresa = req.Params["idLorrinix"].ToString();
            RNGral negocio = new RNGral(empresa);

            result = negocio.getUsuariosSistema();
          
            // The path is absolute, so ERROR is only found as a direct child of a RESPUESTA
            // document element.
            if (result.SelectSingleNode("/RESPUESTA/ERROR") != null){

                if (result.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(result.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }  else
                {
                    return BadRequest("Error sin especficar.");
                }
            } else
            {
                // Passing a string to Ok makes the JSON formatter write it as a JSON string
                // literal. The client gets quoted, escaped JSON text and has to parse it a second
                // time. The same applies to every action that returns a plain string.
                resultJson = ConvertJSON.convertXMLToJson(result);
                return Ok(resultJson);
            }

        }
        /// <summary>
        /// Expects a body like {"idLorrinix": ..., "Tarea": ...}. The Tarea token is turned back
        /// into JSON text, converted to an XmlDocument whose root is named Respuesta, and passed to
        /// RNGral.CRUD_TAREAS. The result is the string "OK" when RESPUESTA/ERROR is exactly "0",
        /// and otherwise the DESCRIPCION text. The HTTP status is 200 either way, so callers detect
        /// success by comparing with "OK".
        /// </summary>
        [System.Web.Http.HttpPost]
        [Route("CRUD_Tareas")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string CRUD_Tareas([FromBody] JObject jParams)
        {
            string cadena = "";
            XmlDocument resp = new XmlDocument();
            ConvertJson json = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;
            string idLorrinix;
            string tareas;
            string cadenaJson;
            XmlDocument xmlTareas;
            RNGral negocio;

            // A JObject indexer returns null for an absent property, so both keys are required.
            // ToString on a string token returns its bare text, and on an object or array it
            // returns that token's JSON.
            idLorrinix = jParams["idLorrinix"].ToString();
            tareas = jParams["Tarea"].ToString();

            negocio = new RNGral(idLorrinix);
            xmlTareas = json.convertJsonToXML(tareas,"Respuesta");
            resp = negocio.CRUD_TAREAS(xmlTareas);
            cadenaJson = json.convertXMLToJson(resp);

            // The ERROR node has to be present. If it is missing, SelectSingleNode returns null
            // and reading InnerText throws. The value must be exactly "0": a value such as " 0" is
            // read as failure.
            if (resp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
               return "OK";
            } else
            {
                return resp.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText;
            }      
        }
        /// <summary>
        /// Returns RNGral.Tareas() through the converter without looking at ERROR. A business error
        /// therefore reaches the client as ordinary JSON with status 200.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getTareas")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getTareas()
        {
            string cadena = "";
            XmlDocument resp;
            ConvertJson json = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;
            string idLorrinix;
            RNGral negocio;

            idLorrinix = req.Params["idLorrinix"].ToString();
            negocio = new RNGral(idLorrinix);
            resp = negocio.Tareas();
           
            return json.convertXMLToJson(resp);
        }
        
        /// <summary>
        /// Here RNGral answers with a JObject instead of XML. An Error property turns into
        /// BadRequest with its text. Otherwise only the RESPUESTA property is returned, which
        /// removes one level of wrapping. idLorrinix comes from the route segment, not the query.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("XmlPreguntas/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult XmlPreguntas(string idLorrinix)
        {
            JObject result;

            RNGral rnGral = new RNGral(idLorrinix);
            result = rnGral.getXmlPreguntas();
            if (result["Error"] != null)
                return BadRequest(result["Error"].ToString());
            else
                return Ok(result["RESPUESTA"]);
        }
        
        /// <summary>
        /// Shares its route template with the GET action above and is chosen by the POST verb. The
        /// whole body goes to RNGral.setXmlPreguntas. On success the entire result object is
        /// returned, not just its RESPUESTA property.
        /// </summary>
        [System.Web.Http.HttpPost]
        [Route("XmlPreguntas/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult setXmlPreguntas(string idLorrinix,[FromBody]JObject jPreguntas)
        {
            JObject result;
            
            RNGral rnGral = new RNGral(idLorrinix);
            result = rnGral.setXmlPreguntas(jPreguntas);
            if (result["Error"] != null)
                return BadRequest(result["Error"].ToString());
            else
                return Ok(result);
        }
        /// <summary>
        /// Follows the same flow and OK/DESCRIPCION contract as CRUD_Tareas, reading sOpciones and
        /// calling CRUD_SecOpcionesMenuxPerfil. CRUD_SecOpciones below reads the same sOpciones key
        /// but calls CRUD_SecOpcionesMenu, so the route decides which business operation runs, not
        /// the body.
        /// </summary>
        [System.Web.Http.HttpPost]
        [Route("CRUD_SecOpcionesMenu")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string CRUD_SecOpcionesMenu([FromBody] JObject jParams)
        {
            string cadena = "";
            XmlDocument resp = new XmlDocument();
            ConvertJson json = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;
            string idLorrinix;
            string secOpciones;
            string cadenaJson;
            XmlDocument xmlSecOpciones;
            RNGral negocio;

            idLorrinix = jParams["idLorrinix"].ToString();
            secOpciones = jParams["sOpciones"].ToString();

            negocio = new RNGral(idLorrinix);
            xmlSecOpciones = json.convertJsonToXML(secOpciones, "Respuesta");
            resp = negocio.CRUD_SecOpcionesMenuxPerfil(xmlSecOpciones);
            cadenaJson = json.convertXMLToJson(resp);

            if (resp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return "OK";
            }
            else
            {
                return resp.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText;
            }
        }
        /// <summary>
        /// Returns RNGral.PERFILACIONPROCESOS() for the idLorrinix in the request parameters,
        /// converted without checking ERROR.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("PERFILACIONPROCESOS")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string PERFILACIONPROCESOS()
        {
            string cadena = "";
            XmlDocument resp;
            ConvertJson json = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;
            string idLorrinix;
            RNGral negocio;

            idLorrinix = req.Params["idLorrinix"].ToString();
            negocio = new RNGral(idLorrinix);
            resp = negocio.PERFILACIONPROCESOS();

            return json.convertXMLToJson(resp);
        }
        /// <summary>
        /// Works like PERFILACIONPROCESOS but calls PERFILACIONMENU. Any business error comes back
        /// as ordinary JSON with status 200.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("PERFILACIONMENU")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string PERFILACIONMENU()
        {
            string cadena = "";
            XmlDocument resp;
            ConvertJson json = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;
            string idLorrinix;
            RNGral negocio;

            idLorrinix = req.Params["idLorrinix"].ToString();
            negocio = new RNGral(idLorrinix);
            resp = negocio.PERFILACIONMENU();

            return json.convertXMLToJson(resp);
        }
        /// <summary>
        /// Uses the CRUD_Tareas contract with the sProcesos key. The local named xmlSecOpciones
        /// holds the converted process data passed to CRUD_ProcesosxPerfil.
        /// </summary>
        [System.Web.Http.HttpPost]
        [Route("CRUD_ProcesosxPerfil")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string CRUD_ProcesosxPerfil([FromBody] JObject jParams)
        {
            string cadena = "";
            XmlDocument resp,xmlSecOpciones;
            ConvertJson json = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;
            string idLorrinix;
            string procesos;
            string cadenaJson;
            RNGral negocio;

            idLorrinix = jParams["idLorrinix"].ToString();
            procesos = jParams["sProcesos"].ToString();

            negocio = new RNGral(idLorrinix);
            xmlSecOpciones = json.convertJsonToXML(procesos, "Respuesta");
            resp = negocio.CRUD_ProcesosxPerfil(xmlSecOpciones);
            cadenaJson = json.convertXMLToJson(resp);

            if (resp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return "OK";
            }
            else
            {
                return resp.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText;
            }
        }
        /// <summary>
        /// Takes the same body shape as CRUD_SecOpcionesMenu and calls RNGral.CRUD_SecOpcionesMenu.
        /// It answers "OK" only when ERROR is "0", and otherwise returns the DESCRIPCION text.
        /// </summary>
        [System.Web.Http.HttpPost]
        [Route("CRUD_SecOpciones")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string CRUD_SecOpciones([FromBody] JObject jParams)
        {
            string cadena = "";
            XmlDocument resp, xmlSecOpciones;
            ConvertJson json = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;
            string idLorrinix;
            string secOpciones;
            string cadenaJson;
            RNGral negocio;

            idLorrinix = jParams["idLorrinix"].ToString();
            secOpciones = jParams["sOpciones"].ToString();

            negocio = new RNGral(idLorrinix);
            xmlSecOpciones = json.convertJsonToXML(secOpciones, "Respuesta");
            resp = negocio.CRUD_SecOpcionesMenu(xmlSecOpciones);
            cadenaJson = json.convertXMLToJson(resp);

            if (resp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return "OK";
            }
            else
            {
                return resp.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText;
            }
        }
        /// <summary>
        /// Converts RNGral.GETSECOPCIONES() as a pass-through and never checks ERROR.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("GETSECOPCIONES")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string GETSECOPCIONES()
        {
            string cadena = "";
            XmlDocument resp;
            ConvertJson json = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;
            string idLorrinix;
            RNGral negocio;

            idLorrinix = req.Params["idLorrinix"].ToString();
            negocio = new RNGral(idLorrinix);
            resp = negocio.GETSECOPCIONES();

            return json.convertXMLToJson(resp);
        }

        //Perfiles por tipo de definicion
        [System.Web.Http.HttpGet]
        [Route("getPerxTipoDef")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getPerxTipoDef()
        {
            // Returns the profiles per definition type for the idLorrinix request parameter,
            // converted without any ERROR check.
            string cadena = "";
            XmlDocument resp;
            ConvertJson convertJson = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;
            string idLorrinix;
            RNGral negocio;

            idLorrinix = req.Params["idLorrinix"].ToString();
            
            negocio = new RNGral(idLorrinix);
            resp = negocio.getPerxTipoDef();

            return convertJson.convertXMLToJson(resp);
        }
        /// <summary>
        /// The body must carry idLorrinix, uActivo and oPerDef. oPerDef is deserialized into
        /// PerTipoDEF by matching JSON property names to the model's members. The result follows
        /// the same "OK" or DESCRIPCION string contract as the CRUD actions.
        /// </summary>
        [System.Web.Http.HttpPost]
        [Route("guardarPerxTipoDef")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string guardarPerxTipoDef([FromBody] JObject jParams)
        {
            string cadena = "";
            XmlDocument resp;
            ConvertJson convertJson = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;
            string idLorrinix,uActivo;
            string cadenaJson;
            RNGral negocio;
            PerTipoDEF perxTipoDef;

            idLorrinix = jParams["idLorrinix"].ToString();
            uActivo = jParams["uActivo"].ToString();
            // If oPerDef is absent, the indexer yields null and calling ToObject on it throws
            // NullReferenceException.
            perxTipoDef = jParams["oPerDef"].ToObject<PerTipoDEF>();

            negocio = new RNGral(idLorrinix);
            resp = negocio.CRUDGuardarPerxTipoDef(uActivo, perxTipoDef);

            cadenaJson = convertJson.convertXMLToJson(resp);
            if (resp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return "OK";
            }
            else
            {
                return resp.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText;
            }
        }
        
            //Diccionario dinamico
        [System.Web.Http.HttpGet]
        [Route("getDiccionarioDinamico")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getDiccionarioDinamico()
        {
            // Returns RNGral.getDiccionarioDinamico() as converted JSON with status 200, whatever
            // its content.
            string cadena = "";
            XmlDocument resp;
            ConvertJson json = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;
            string idLorrinix;
            RNGral negocio;
            
            idLorrinix = req.Params["idLorrinix"].ToString();
            negocio = new RNGral(idLorrinix);
            resp = negocio.getDiccionarioDinamico();

            return json.convertXMLToJson(resp);
        }
        
        /// <summary>
        /// This getPerfiles takes no arguments and reads idLorrinix from the request. The overload
        /// further down serves perfiles/{idLorrinix}/{sTipo} and returns a JObject, and attribute
        /// routing keeps the two apart.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getPerfiles")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getPerfiles()
        {
            string cadena = "";
            XmlDocument resp;
            ConvertJson json = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;
            string idLorrinix;
            RNGral negocio;

            idLorrinix = req.Params["idLorrinix"].ToString();
            negocio = new RNGral(idLorrinix);
            resp = negocio.getPerfiles();

            return json.convertXMLToJson(resp);
        }
        /// <summary>
        /// Passes RNGral.getPoliticas() through the converter without checking ERROR.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getPoliticas")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getPoliticas()
        {
            string cadena = "";
            XmlDocument resp;
            ConvertJson json = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;
            string idLorrinix;
            RNGral negocio;

            idLorrinix = req.Params["idLorrinix"].ToString();
            negocio = new RNGral(idLorrinix);
            resp = negocio.getPoliticas();

            return json.convertXMLToJson(resp);
        }
        /// <summary>
        /// Sends the Accion text and the deserialized PoliticasEncabezado to
        /// CRUDPoliticasMotorFabrica. Unlike the other save actions, it returns the whole converted
        /// business response instead of "OK", so the client has to read ERROR itself.
        /// </summary>
        [System.Web.Http.HttpPost]
        [Route("guardarPolitica")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string guardarPolitica([FromBody] JObject jParams)
        {
            string cadena = "";
            XmlDocument resp;
            ConvertJson json = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;
            string idLorrinix, uActivo, accion;
            RNGral negocio;
            PoliticasEncabezado politica;

            idLorrinix = jParams["idLorrinix"].ToString();
            uActivo = jParams["uActivo"].ToString();
            accion = jParams["Accion"].ToString();
            // Politica has to map to PoliticasEncabezado. A missing Politica key leaves the
            // indexer null and ToObject throws.
            politica = jParams["Politica"].ToObject<PoliticasEncabezado>();

            negocio = new RNGral(idLorrinix);
            resp = negocio.CRUDPoliticasMotorFabrica(uActivo, politica,accion);

            return json.convertXMLToJson(resp);
        }
        /// <summary>
        /// Returns FRNLorrinix-free RNGral.getOpcionesMotorFabrica() output converted to JSON.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getOpcionesMotorFabrica")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getOpcionesMotorFabrica()
        {
            string cadena = "";
            XmlDocument resp;
            ConvertJson json = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;
            string idLorrinix;
            RNGral negocio;

            idLorrinix = req.Params["idLorrinix"].ToString();
            negocio = new RNGral(idLorrinix);
            resp = negocio.getOpcionesMotorFabrica();

            return json.convertXMLToJson(resp);
        }
        /// <summary>
        /// Uses FRNLorrinix instead of RNGral. It needs five request values (idLorrinix,
        /// idAplicacion, idForma, Perfil and tipo) and passes the last four to
        /// obtenerSECOpcionesPag in the order they are read.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("CapturasXPerfil")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string CapturasXPerfil()
        {
            string cadena = "";
            XmlDocument resp;
            ConvertJson json = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;
            string idLorrinix;
            string idApli;
            string idForma;
            string perfil;
            string tipo;
            FRNLorrinix negocio;

            idLorrinix = req.Params["idLorrinix"].ToString();
            idApli = req.Params["idAplicacion"].ToString();
            idForma = req.Params["idForma"].ToString();
            perfil = req.Params["Perfil"].ToString();
            tipo = req.Params["tipo"].ToString();

            negocio = new FRNLorrinix(idLorrinix);
            resp = negocio.obtenerSECOpcionesPag(idApli, idForma, perfil, tipo);

            return json.convertXMLToJson(resp);
        }

        /// <summary>
        /// The whole current HttpRequest goes to getCapturasXEstado, so RNGral decides which
        /// request values are read. The only failure here is a null result; any Error key inside a
        /// returned object is sent back with status 200.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("capturasxestado/{idkatios}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult capturasxEstado(string idkatios)
        {
            // This empty object is replaced by the business result two lines below.
            JObject result = new JObject();
            RNGral negocio = new RNGral(idkatios);
            HttpRequest req = HttpContext.Current.Request;

            result = negocio.getCapturasXEstado(req);
            if (result == null)
                return BadRequest("Error sin especficar.");
            else
                return Ok(result);
        }


        /// <summary>
        /// Clients call the route segment OpcionesXPerfil; the C# method name does not affect
        /// routing. getOpcionesxPerfil takes the profile first and then application and form, which
        /// differs from the order they are read in.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("OpcionesXPerfil/{idkatios}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult OpcionesXPeril(string idkatios)
        {
            ConvertJson json = new ConvertJson();
            JObject jResp = new JObject();
            RNGral negocio = new RNGral(idkatios);
            HttpRequest req = HttpContext.Current.Request;
            string idApli = req.Params["idAplicacion"].ToString();
            string idForma = req.Params["idForma"].ToString();
            string perfil = req.Params["Perfil"].ToString();

            // On success only the data property of the business JObject is returned. If that
            // property is absent, Ok receives null.
            jResp = negocio.getOpcionesxPerfil(perfil, idApli, idForma);
            if (jResp["Error"] != null)
                return BadRequest(jResp["Error"].ToString());
            else
                return Ok(jResp["data"]);
        }
        /// <summary>
        /// Needs idLorrinix, TDoc, NDoc and IdProceso in the request and returns
        /// getProcesosXUsuario's converted XML without checking ERROR.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getProcesosXUsuario")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getProcesosXUsuario()
        {
            XmlDocument result;
            ConvertJson convertJson = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;

            string idLorrinix = req.Params["idLorrinix"].ToString();
            string tDoc = req.Params["TDoc"].ToString();
            string nDoc = req.Params["NDoc"].ToString();
            string idProceso = req.Params["IdProceso"].ToString();
            RNGral negocio;
            XmlDocument Procesos = new XmlDocument();

            negocio = new RNGral(idLorrinix);
            result = negocio.getProcesosXUsuario(tDoc, nDoc,idProceso);

            return convertJson.convertXMLToJson(result);
        }
        /// <summary>
        /// Every one of the nine request values read below has to be present, because each is
        /// followed by ToString. Seven of them, with Tipo converted to int, go to
        /// FRNLorrinix.get_tableroControlProcesos, and the converted result is returned unchecked.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("GetTableroControl")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string GetTableroControl()
        {
            string cadena = "";
            XmlDocument resp;
            ConvertJson json = new ConvertJson();
            HttpRequest req = HttpContext.Current.Request;
            string idLorrinix;
            string procesos;
            string tipo;
            string tablero;
            string tdoc;
            string ndoc;
            string busqueda;
            string ncausal;
            string bsolidario;
            FRNLorrinix negocio;

            idLorrinix = req.Params["idLorrinix"].ToString();
            procesos = req.Params["Procesos"].ToString();
            tipo = req.Params["Tipo"].ToString();
            tablero = req.Params["Tablero"].ToString();
            tdoc = req.Params["TDoc"].ToString();
            ndoc = req.Params["NDoc"].ToString();
            busqueda = req.Params["Busqueda"].ToString();
            ncausal = req.Params["NCausal"].ToString();
            bsolidario = req.Params["BSOLIDARIOS"].ToString();

            negocio = new FRNLorrinix(idLorrinix);
            // int.Parse accepts an integer string such as "3" or "-1". A value like "3.0", "" or
            // "abc" throws FormatException before the business call.
            resp = negocio.get_tableroControlProcesos(int.Parse(tipo), procesos, tablero, tdoc, ndoc, busqueda, ncausal);

            return json.convertXMLToJson(resp);
        }

        /// <summary>
        /// sIdLorrinix both builds FRNLorrinix and is its first argument, with an empty string and
        /// false as fixed further arguments. The converted JSON is parsed again and only its
        /// RESPUESTA property is returned. If RESPUESTA is a plain value instead of an object, the
        /// JObject cast throws InvalidCastException; if it is missing, Ok gets null.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("estados/{sIdLorrinix}")]
        public IHttpActionResult getEstados(string sIdLorrinix)
        {
            FRNLorrinix frnGeneral = new FRNLorrinix(sIdLorrinix);
            ConvertJson json = new ConvertJson();
            XmlDocument resp = frnGeneral.empresa_EstadosPosibles(sIdLorrinix, "", false);
            JObject jsonResp = (JObject)JObject.Parse(json.convertXMLToJson(resp))["RESPUESTA"];
            
            return Ok(jsonResp);
        }

        /// <summary>
        /// Looks up a transaction by id and returns the XML document stored as text in its DocIMP
        /// attribute. When the attribute is missing, the empty document created above is converted.
        /// When it holds text that is not well-formed XML, LoadXml throws XmlException.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getDocumentosbyIdTrx/{sIdLorrinix}/{idTrx}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getDocumentosbyIdTrx(string sIdLorrinix,string idTrx)
        {
            ConvertJson json = new ConvertJson();
            XmlDocument resp = new XmlDocument();
            XmlDocument jsonResp = new XmlDocument();

            FRNLorrinix frnLorrinix = new FRNLorrinix(sIdLorrinix);
            resp = frnLorrinix.trxbyId(idTrx);

            if (resp.SelectSingleNode("RESPUESTA/TRX/@DocIMP") != null)
            {
                 jsonResp.LoadXml(resp.SelectSingleNode("RESPUESTA/TRX/@DocIMP").InnerText);
            }
            
            return json.convertToJson(jsonResp);
        }

        /// <summary>
        /// Decrypts aEncriptar with a key that is, by default, first passed through
        /// EncClv.EncripcionClave. Both aEncriptar and key are required, and EncriptarClave is
        /// optional.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("desencriptar")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string desencriptar()
        {
            HttpRequest req = HttpContext.Current.Request;
            string aEncriptar = req.Params["aEncriptar"].ToString();
            
            // Params has already URL-decoded query values once. This second decode handles a
            // ciphertext that the client percent-encoded again, for example %252B, which arrives
            // as %2B and becomes +.
            aEncriptar = Uri.UnescapeDataString(aEncriptar);

            string key = req.Params["key"].ToString();

            // Key transformation is on unless EncriptarClave is sent. Only a value that
            // upper-cases to TRUE keeps it on. "false", "0" or any other value passes the raw key
            // to Decrypt.
            string DecrypSRK ="TRUE";

            if (req.Params["EncriptarClave"] != null)
                DecrypSRK = req.Params["EncriptarClave"].ToString();

            string errorDecrypt = "";
            EncClv oEncription = new EncClv();
            WE8Generales.Encripcion oEncript = new WE8Generales.Encripcion();
            PrisaDex.Encripcion oEntiEncript = new PrisaDex.Encripcion();
            if (DecrypSRK.ToUpper() == "TRUE")
                key = oEncription.EncripcionClave(key);

            // Decrypt writes any error text into errorDecrypt by ref, but only its return value
            // goes to the client.
            return oEncript.Decrypt(aEncriptar, key, ref errorDecrypt);
        }

        /// <summary>
        /// Encrypts aEncriptar and always transforms the key with EncripcionClave first. Output
        /// from here can be decrypted by desencriptar with the same key when EncriptarClave is
        /// omitted or TRUE. aEncriptar is not unescaped here, unlike in desencriptar.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("Encriptar")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string encriptar()
        {
            HttpRequest req = HttpContext.Current.Request;
            string aEncriptar = req.Params["aEncriptar"].ToString();
            string key = req.Params["key"].ToString();
            EncClv oEncription = new EncClv();
            WE8Generales.Encripcion oEncript = new WE8Generales.Encripcion();
            key = oEncription.EncripcionClave(key);

            return oEncript.Encrypt(aEncriptar, key);
        }

        /* GENERAL */
        [System.Web.Http.HttpGet]
        [Route("getCambioEmpresa/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getCambioEmpresa(string idLorrinix)
        {
            // Uses RNGeneral and converts with convertToJson, which is a different ConvertJson
            // method from the convertXMLToJson used by the RNGral actions.
            RNGeneral negocio;
            XmlDocument result = new XmlDocument();
            ConvertJson json = new ConvertJson();

            negocio = new RNGeneral(idLorrinix);

            result = negocio.getCambioEmpresa();

            return json.convertToJson(result);
        }
        /// <summary>
        /// Builds one menu from two FRNLorrinix queries, the general options and the
        /// profile-specific options for the same application and profile. It takes the children of
        /// the OPCION whose IDElemento is WE7 from each query and wraps them in a new MENU root
        /// before converting.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getMenu/{sIDLorrinix}/{sAplicacion}/{sPerfil}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getMenu(string sIDLorrinix, string sAplicacion, string sPerfil)
        {
            FRNLorrinix negocio;
            XmlDocument result = new XmlDocument();
            string retorno, sOpcionesMenu, sOpcionesGeneral;
            ConvertJson json = new ConvertJson();
            negocio = new FRNLorrinix(sIDLorrinix);

            XmlDocument xMenu, xMenuGeneral;
            XmlDocument respuesta = new XmlDocument();
            xMenu = negocio.traerMenuDinamicoSECOpciones(sAplicacion, sPerfil);
            xMenuGeneral = negocio.traerMenuDinamicoSECOpcionesGeneral(sAplicacion, sPerfil);
            sOpcionesGeneral = "";
            sOpcionesMenu = "";
            // The // path finds a MENU anywhere in the document. SelectSingleNode returns the
            // first matching OPCION, and InnerXml keeps its children but not the OPCION element
            // itself. With no match the fragment stays empty.
            if(xMenuGeneral.SelectSingleNode("//MENU/OPCION [@IDElemento='WE7']") != null)
            {
                sOpcionesGeneral = xMenuGeneral.SelectSingleNode("//MENU/OPCION [@IDElemento='WE7']").InnerXml;
            }
            if (xMenu.SelectSingleNode("//MENU/OPCION [@IDElemento='WE7']") != null)
            {
                sOpcionesMenu = xMenu.SelectSingleNode("//MENU/OPCION [@IDElemento='WE7']").InnerXml;
            }

            // General options come before profile options. The new root lets LoadXml accept
            // several sibling elements. If both fragments are empty the text is <MENU></MENU>,
            // which still loads.
            respuesta.LoadXml("<MENU>" + sOpcionesGeneral + sOpcionesMenu + "</MENU>");

            retorno = json.convertXMLToJson(respuesta);
            return retorno;
        }
        /// <summary>
        /// Every input is a route segment and the POST carries no body. uActivo has to contain a
        /// hyphen: only its first two pieces are passed on, and anything after a second hyphen is
        /// dropped.
        /// </summary>
        [System.Web.Http.HttpPost]
        [Route("cambiarEmpresa/{idLorrinix}/{idSolicitud}/{tipo}/{idLorrinixDestino}/{uActivo}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string cambiarEmpresa(string idLorrinix, string idSolicitud, string tipo, string idLorrinixDestino, string uActivo)
        {
            RNGeneral negocio;
            XmlDocument result = new XmlDocument();
            ConvertJson json = new ConvertJson();

            negocio = new RNGeneral(idLorrinix);

            // For uActivo "CC-123" the business call receives "CC" and "123". A value with no
            // hyphen has a single piece, so index [1] throws IndexOutOfRangeException.
            result = negocio.cambiarEmpresa(idSolicitud, tipo, idLorrinixDestino, uActivo.Split('-')[0], uActivo.Split('-')[1]);

            return json.convertToJson(result);
        }
        /// <summary>
        /// Returns RNGeneral.getCodigosDane() converted through convertToJson without any ERROR
        /// check.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("CodigosDane/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string CodigosDane(string idLorrinix)
        {
            RNGeneral rnGeneral;
            XmlDocument result = new XmlDocument();
            ConvertJson ConvertJSON = new ConvertJson();

            rnGeneral = new RNGeneral(idLorrinix);

            result = rnGeneral.getCodigosDane();

            return ConvertJSON.convertToJson(result);
        }
        /// <summary>
        /// Returns RNGeneral.getMascaraDirecciones() through convertToJson and never checks for
        /// errors.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("MascaraDirecciones/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string MascaraDirecciones(string idLorrinix)
        {
            RNGeneral negocio;
            XmlDocument result = new XmlDocument();
            ConvertJson json = new ConvertJson();

            negocio = new RNGeneral(idLorrinix);

            result = negocio.getMascaraDirecciones();

            return json.convertToJson(result);
        }
        /// <summary>
        /// The profile name comes from the route segment isPerfil and is passed to
        /// Empresa_getPerfil. The result is converted without a check.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("empresa_getPerfil/{sIdLorrinix}/{isPerfil}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string empresa_getPerfil(string sIdLorrinix, string isPerfil)
        {
            RNGeneral negocio;
            ConvertJson convertXML = new ConvertJson();
            XmlDocument result = new XmlDocument();
            negocio = new RNGeneral(sIdLorrinix);
            result = negocio.Empresa_getPerfil(isPerfil);
            return convertXML.convertXMLToJson(result);
        }
        /// <summary>
        /// Needs a producto request value and returns FRNLorrinix.getAdicionalesxFondoV2 for it,
        /// converted without checking ERROR.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getAdicionalesxFondo/{sIdLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getAdicionalesxFondo(string sIdLorrinix)
        {
            FRNLorrinix frnGral;
            ConvertJson convertXML = new ConvertJson();
            XmlDocument result = new XmlDocument();
            string xmlToJSON, producto;
            HttpRequest req = HttpContext.Current.Request;
            producto = req.Params["producto"].ToString();
            
            frnGral = new FRNLorrinix(sIdLorrinix);
            result = frnGral.getAdicionalesxFondoV2(producto);
            xmlToJSON = convertXML.convertXMLToJson(result);
            return xmlToJSON;
        }
        /// <summary>
        /// Needs tipo and Perfil in the request, in addition to the route's sIdLorrinix, and
        /// returns RNGral.empresa_Procesos converted unchecked.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("empresa_Procesos/{sIdLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string empresa_Procesos(string sIdLorrinix)
        {
            RNGral negocio;
            ConvertJson convertXML = new ConvertJson();
            XmlDocument result = new XmlDocument();
            string tipo, perfil;

            HttpRequest req = HttpContext.Current.Request;
            tipo = req.Params["tipo"].ToString();
            perfil = req.Params["Perfil"].ToString();
            
            negocio = new RNGral(sIdLorrinix);
            result = negocio.empresa_Procesos(tipo, perfil);
            return convertXML.convertXMLToJson(result);
        }
        /// <summary>
        /// Writes trace entries at level 1 on entry and exit and calls empresa_ProductosxFondo with
        /// an empty string as its only argument.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("empresa_ProductosxFondo/{sIdLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string empresa_ProductosxFondo(string sIdLorrinix)
        {
            we7Trace.GetInstance.escribir(1, "empresa_ProductosxFondo", "Entro Controller");
            RNGeneral negocio;
            ConvertJson convertXML = new ConvertJson();
            XmlDocument result = new XmlDocument();
            negocio = new RNGeneral(sIdLorrinix);
            result = negocio.empresa_ProductosxFondo("");
            string xmlToJSON = convertXML.convertXMLToJson(result);
            we7Trace.GetInstance.escribir(1, "empresa_ProductosxFondo", "Salio Controller");
            return xmlToJSON;
        }
        /// <summary>
        /// RNGral returns a JObject here. RESPUESTA has to exist, because indexing ["ERROR"] on a
        /// missing RESPUESTA dereferences null and throws. Any ERROR key counts as failure, and
        /// DESCRIPCION is then required for the 400 message.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("configuracionProductos/{sIdLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult configuracionProductos(string sIdLorrinix)
        {
            RNGral negocio;
            ConvertJson convertJson = new ConvertJson();
            JObject result = new JObject();
            negocio = new RNGral(sIdLorrinix);
            result = negocio.configuracionProductos();
            if (result["RESPUESTA"]["ERROR"] == null) {
                return Ok(result);
            }else
            {
                return BadRequest(result["RESPUESTA"]["DESCRIPCION"].ToString());
            }
        }
        /// <summary>
        /// A POST whose four inputs all come from the route. A JObject result without an Error key
        /// is returned whole with status 200.
        /// </summary>
        [System.Web.Http.HttpPost]
        [Route("asignarUsuarioAProceso/{sIdLorrinix}/{sIdPrd}/{sCtivo}/{sIdProceso}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult asignarUsuarioAProceso(string sIdLorrinix, string sIdPrd, string sCtivo, string sIdProceso)
        {
            JObject result;
            RNGral negocio = new RNGral(sIdLorrinix);
            result = negocio.asignarUsuarioAProceso(sIdPrd, sCtivo, sIdProceso);
            if (result["Error"] == null)
            {
                return Ok(result);
            }
            else
            {
                return BadRequest(result["Error"].ToString());
            }
        }
        
        /// <summary>
        /// Needs oficina, busqueda, estado and Producto in the request and passes them to
        /// RNGral.getComerciales in that order. The converted result is returned without a check.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getComerciales/{sIdLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getComerciales(string sIdLorrinix)
        {
            RNGral negocio;
            ConvertJson convertJson = new ConvertJson();
            XmlDocument result = new XmlDocument();
            HttpRequest req = HttpContext.Current.Request;
            string oficina = req.Params["oficina"].ToString();
            string busqueda = req.Params["busqueda"].ToString();
            string estado = req.Params["estado"].ToString();
            string producto = req.Params["Producto"].ToString();
            negocio = new RNGral(sIdLorrinix);
            result = negocio.getComerciales(oficina,busqueda,estado,producto);
            return convertJson.convertXMLToJson(result);
        }
        /// <summary>
        /// Loads a per-identifier configuration file from the Docs folder under the pathBase
        /// setting and parses its content as JSON, even though the name ends in .xml. When the file
        /// is missing the response is an empty JSON object with status 200. The full path is traced
        /// before the existence check.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getConfigJson/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getConfigJson(string idLorrinix)
        {
            RNGeneral negocio;
            XmlDocument result = new XmlDocument();
            ConvertJson convertJson = new ConvertJson();
            negocio = new RNGeneral(idLorrinix);
            JObject result2 = new JObject();
            // With pathBase P and idLorrinix " abc ", the file checked is P\Docs\CFGABC.xml: the
            // identifier is trimmed and upper-cased, and a backslash separator is used.
            string sCarpeta = ConfigurationManager.AppSettings["pathBase"] + @"\Docs";
            Trace.we7Trace.GetInstance.escribir(1, "getConfigJson", sCarpeta + @"\CFG" + idLorrinix.ToUpper().Trim() + ".xml");
            if (File.Exists(sCarpeta + @"\CFG" + idLorrinix.ToUpper().Trim() + ".xml"))
            {
                Trace.we7Trace.GetInstance.escribir(1, "getConfigJson", @"ENCONTRO " + idLorrinix.ToUpper().Trim());
                // File content that is not a JSON object makes JObject.Parse throw
                // JsonReaderException.
                result2 = JObject.Parse(File.ReadAllText(sCarpeta + @"\CFG" + idLorrinix.ToUpper().Trim() + ".xml"));
            }
            return Ok(result2);
        }
        /// <summary>
        /// Uses RNSesion with profile name and component from the route. Any RESPUESTA/ERROR node
        /// means failure, and DESCRIPCION then has to exist for the 400 message.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getPerfilacionByComponente/{sIdLorrinix}/{sNomPerfil}/{sComponente}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getPerfilacionByComponente(string sIdLorrinix,string sNomPerfil,string sComponente)
        {
            RNSesion negocio;
            ConvertJson convertJson = new ConvertJson();
            XmlDocument result = new XmlDocument();
            negocio = new RNSesion(sIdLorrinix);
            result = negocio.getPerfilacionByComponente(sNomPerfil,sComponente);
            if(result.SelectSingleNode("RESPUESTA/ERROR") == null)
            {
                string jsonresult = convertJson.convertXMLToJson(result);
                return Ok(jsonresult);
            } else
            {
                return BadRequest(result.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
            }
        }
        /// <summary>
        /// Works like getPerfilacionByComponente but with only the profile name. Success returns
        /// the converted XML as a JSON string literal.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getControlesPerfilacion/{sIdLorrinix}/{sNomPerfil}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getControlesPerfilacion(string sIdLorrinix, string sNomPerfil)
        {
            RNSesion negocio;
            ConvertJson convertJson = new ConvertJson();
            XmlDocument result = new XmlDocument();
            negocio = new RNSesion(sIdLorrinix);
            result = negocio.getControlesPerfilacion(sNomPerfil);
            if (result.SelectSingleNode("RESPUESTA/ERROR") == null)
            {
                string jsonresult = convertJson.convertXMLToJson(result);
                return Ok(jsonresult);
            }
            else
            {
                return BadRequest(result.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
            }
        }
        /// <summary>
        /// The oJUsura body property is converted to XML rooted at Respuesta. Its OuterXml text,
        /// not the document, is passed to addUsura, and the response is converted without checking
        /// ERROR.
        /// </summary>
        [System.Web.Http.HttpPost]
        [Route("empresa_AddUsura/{idkatios}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string empresa_AddUsura([FromUri]string idkatios,[FromBody]JObject jParams)
        {
            XmlDocument xml;
            XmlDocument xmlResp;
            FRNLorrinix negocio;
            ConvertJson convertJson = new ConvertJson();

            negocio = new FRNLorrinix(idkatios);
            xml = convertJson.convertJsonToXML(jParams["oJUsura"].ToString(), "Respuesta");
            xmlResp = negocio.addUsura(xml.OuterXml);
            return convertJson.convertXMLToJson(xmlResp);
        }
        /// <summary>
        /// Both branches convert and return the document the same way. The status is therefore 200
        /// whether or not RESPUESTA/ERROR is present, and the client has to read ERROR itself.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getUsuraCargada/{sIdLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getUsuraCargada(string sIdLorrinix)
        {
            RNGral negocio;
            ConvertJson convertJson = new ConvertJson();
            XmlDocument result = new XmlDocument();
            negocio = new RNGral(sIdLorrinix);
            result = negocio.getUsuraCargada();
            if(result.SelectSingleNode("RESPUESTA/ERROR")==null)
            {
                string jsonresult = convertJson.convertXMLToJson(result);
                return jsonresult;
            } else
            {
                string jsonresult = convertJson.convertXMLToJson(result);
                return jsonresult;
            }
        }
        /// <summary>
        /// Needs numeroCuenta in the request and returns getPlantillasIbyNumeroCuenta's converted
        /// XML unchecked.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getPlantillasIbyNumeroCuenta/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getPlantillasIbyNumeroCuenta(string idLorrinix)
        {
            HttpRequest req = HttpContext.Current.Request;
            string numeroCuenta = req.Params["numeroCuenta"].ToString();
            string bsonString = "";
            RNGral negocio;
            ConvertJson convertJson = new ConvertJson();
            XmlDocument result = new XmlDocument();
            negocio = new RNGral(idLorrinix);
            result = negocio.getPlantillasIbyNumeroCuenta(numeroCuenta);
            return convertJson.convertXMLToJson(result);

        }
        /// <summary>
        /// Needs idProceso in the request and calls RNGral.ActividadxProceso, named in the
        /// singular, returning its converted XML.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("ActividadesxProceso/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string ActividadesxProceso(string idLorrinix)
        {
            RNGral negocio;
            ConvertJson convertJson = new ConvertJson();
            XmlDocument result = new XmlDocument();
            HttpRequest req = HttpContext.Current.Request;
            string idProceso = req.Params["idProceso"].ToString();
            negocio = new RNGral(idLorrinix);
            result = negocio.ActividadxProceso(idProceso);
            return convertJson.convertXMLToJson(result);
        }
        /// <summary>
        /// The office code comes from the route segment sIdOf and an empty string fills
        /// Comerciales_lista's first argument.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("Comerciales_lista/{idLorrinix}/{sIdOf}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string Comerciales_lista(string idLorrinix, string sIdOf)
        {
            RNGral negocio;
            ConvertJson convertJson = new ConvertJson();
            XmlDocument result = new XmlDocument();
            negocio = new RNGral(idLorrinix);
            result = negocio.Comerciales_lista("", sIdOf);
            return convertJson.convertXMLToJson(result);
        }
        /// <summary>
        /// Returns RNGral.GRL_GETINFOLOCATION() converted to JSON with no arguments and no check.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("grl_getinfolocation/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string grl_getinfolocation(string idLorrinix)
        {
            RNGral negocio;
            ConvertJson convertJson = new ConvertJson();
            XmlDocument result = new XmlDocument();

            negocio = new RNGral(idLorrinix);
            result = negocio.GRL_GETINFOLOCATION();
            return convertJson.convertXMLToJson(result);
        }
        /// <summary>
        /// Returns the pathBase application setting as text. If the setting is absent,
        /// ConfigurationManager gives null and the response body is null.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getPathBase")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getPathBase()
        {
            return ConfigurationManager.AppSettings["pathBase"];
        }
        /// <summary>
        /// Runs a business operation named by stored_name with attributes (JSON text) converted to
        /// XML. Formato defaults to xml; Download only matters for json. The client IP is recorded:
        /// the forwarded header is used when present, otherwise the socket address.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("ejecutar_stored_generico/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult ejecutar_stored_generico(string idLorrinix)
        {
            we7Trace.GetInstance.escribir(1, "ejecutarStoredGenerico", "Entro: " + idLorrinix);
            RNGral negocio = new RNGral(idLorrinix);
            HttpRequest req = HttpContext.Current.Request;
            // X-Forwarded-For is passed through as received, which may be a comma-separated list.
            // REMOTE_ADDR is used only when the header is missing or empty.
            String  Ip = HttpContext.Current.Request.ServerVariables["HTTP_X_FORWARDED_FOR"];

            we7Trace.GetInstance.escribir(1, "ejecutarStoredGenerico", "Entro IP1: " + Ip);
            if (string.IsNullOrEmpty(Ip))
            {
                Ip = HttpContext.Current.Request.ServerVariables["REMOTE_ADDR"];
                we7Trace.GetInstance.escribir(1, "ejecutarStoredGenerico", "Entro IP2: " + Ip);
            }

            ConvertJson convertJson = new ConvertJson();
            XmlDocument result = new XmlDocument();
            string resultadojson;
            string stored_name = req.Params["stored_name"].ToString();
            string attributes = req.Params["attributes"].ToString();
            string formato = "xml";
            string download = "";
            JObject json = new JObject();
            if (req.Params["Formato"] != null)
            {
                formato = req.Params["Formato"].ToString();
            }
            if (req.Params["Download"] != null)
            {
                download = req.Params["Download"].ToString();
            }
            // attributes has to be JSON text. convertJsonToXML wraps it under a Respuesta root
            // before the business call.
            XmlDocument attributes_ = convertJson.convertJsonToXML(attributes, "Respuesta");

            // The comparison is case-sensitive, so "XML" or "Json" match no case. result then
            // stays the empty XmlDocument created above, which has no ERROR node and goes down the
            // Ok branch.
            switch (formato)
            {
                case "xml":
                    result = negocio.ejecutarStoredGenerico(stored_name, attributes_, Ip);
                    break;
                // The json branch answers directly with a hand-built response message. The JSON
                // text is sent raw as UTF-8 application/json with a Content-Disposition attachment
                // header and a fixed file name, so browsers offer it as a download. The ERROR
                // check below is skipped for this branch.
                case "json":
                    json = negocio.ejecutarStoredGenericoJson(stored_name, attributes_, download,null,null);
                    var oRespuesta = Request.CreateResponse(HttpStatusCode.OK);
                    oRespuesta.Content = new StringContent(json.ToString(), System.Text.Encoding.UTF8, "application/json");
                    oRespuesta.Content.Headers.ContentDisposition = new ContentDispositionHeaderValue("attachment")
                    {
                        FileName = "nombre_del_archivo.json"
                    };

                    return ResponseMessage(oRespuesta);
            }

            // For xml, success means a non-null result without an ERROR node. On failure the
            // converted document itself becomes the 400 body, so the client sees ERROR and
            // DESCRIPCION.
            if (result != null && result.SelectSingleNode("RESPUESTA/ERROR") == null)
            {
                resultadojson = convertJson.convertXMLToJson(result);
                return Ok(resultadojson);
            }
            else
            {
                resultadojson = convertJson.convertXMLToJson(result);
                return BadRequest(resultadojson);
            }
        }

        /// <summary>
        /// POST counterpart of the GET above. stored_name and attributes come from the body, the
        /// XML path is always taken, and Formato and Download are not read.
        /// </summary>
        [System.Web.Http.HttpPost]
        [Route("ejecutar_stored_generico/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult ejecutar_stored_genericoPost(string idLorrinix, [FromBody] JObject jParams)
        {
            RNGral negocio = new RNGral(idLorrinix);
            HttpRequest req = HttpContext.Current.Request;
            String Ip = HttpContext.Current.Request.ServerVariables["HTTP_X_FORWARDED_FOR"];

            we7Trace.GetInstance.escribir(1, "ejecutarStoredGenerico", "Entro IP1: " + Ip);

            if (string.IsNullOrEmpty(Ip))
            {
                Ip = HttpContext.Current.Request.ServerVariables["REMOTE_ADDR"];
                we7Trace.GetInstance.escribir(1, "ejecutarStoredGenerico", "Entro IP2: " + Ip);
            }
            
            ConvertJson convertJson = new ConvertJson();
            XmlDocument result;
            string resultadojson;
            string stored_name = jParams["stored_name"].ToString();
            // If attributes is a JSON object in the body, ToString gives its JSON text. If it is a
            // string holding JSON, the bare string is used. Either way the text must be valid JSON
            // for the conversion.
            string attributes = jParams["attributes"].ToString();
            
            XmlDocument attributes_ = convertJson.convertJsonToXML(attributes, "Respuesta");

            result = negocio.ejecutarStoredGenerico(stored_name, attributes_,Ip);


            if (result != null && result.SelectSingleNode("RESPUESTA/ERROR") == null)
            {
                resultadojson = convertJson.convertXMLToJson(result);
                return Ok(resultadojson);
            }
            else
            {
                resultadojson = convertJson.convertXMLToJson(result);
                return BadRequest(resultadojson);
            }
        }

        /// <summary>
        /// Passes the whole body as JSON text, together with the template id from the route, to
        /// importarData. An ERROR of "0" returns the converted response; anything else returns a
        /// 400 with no body.
        /// </summary>
        [System.Web.Http.HttpPost]
        [Route("importarData/{idLorrinix}/{idPlantilla}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult importarData([FromUri]string idLorrinix,[FromUri]string idPlantilla , [FromBody]JObject jParams)
        {
            RNGral negocio = new RNGral(idLorrinix);
            ConvertJson convertJson = new ConvertJson();
            XmlDocument jResp = negocio.importarData(jParams.ToString(),idPlantilla);
            // ERROR has to be present, otherwise InnerText on a null node throws.
            if (jResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                return Ok(convertJson.convertXMLToJson(jResp));
            else
                return BadRequest();
        }
        
        /// <summary>
        /// The body is bound as an XElement and its ToString text goes to importarDataXML. The
        /// success test is the same as in importarData, and any other ERROR value gives a bare 400.
        /// </summary>
        [System.Web.Http.HttpPost]
        [Route("importarDataXML/{idLorrinix}/{idPlantilla}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult importarDataXML([FromUri]string idLorrinix,[FromUri]string idPlantilla , [FromBody]XElement xParams)
        {
            RNGral negocio = new RNGral(idLorrinix);
            ConvertJson convertJson = new ConvertJson();
            XmlDocument jResp;
            string sXDoc = xParams.ToString();
            jResp = negocio.importarDataXML(sXDoc, idPlantilla);
            if (jResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                return Ok(convertJson.convertXMLToJson(jResp));
            else
                return BadRequest();
        }
        
        /// <summary>
        /// Reads tDoc and nDoc from the body and also passes the whole body as JSON text. Both keys
        /// are required, because ToString is called on each indexer result.
        /// </summary>
        [System.Web.Http.HttpPost]
        [Route("crearProcesoExportarReporteAsync/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult crearProcesoExportarReporteAsync([FromUri]string idLorrinix, [FromBody]JObject jParams)
        {
            RNGral negocio = new RNGral(idLorrinix);
            ConvertJson convertJson = new ConvertJson();
            XmlDocument jResp;
            string tdoc = jParams["tDoc"].ToString();
            string ndoc = jParams["nDoc"].ToString();
            jResp = negocio.crearProcesoExportarReporteAsync(jParams.ToString(), tdoc, ndoc);

            if (jResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                return Ok(convertJson.convertXMLToJson(jResp));
            else
                return BadRequest();
        }

        /// <summary>
        /// Runs a business operation by name and lets the caller pick the response shape. format
        /// XML gives XML and anything else gives JSON; isFront true gives a raw string, otherwise
        /// structured content. The IP argument is an empty string here.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("ejecutarStoredGenericoWithFormat/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult ejecutarStoredGenericoWithFormat(string idLorrinix)
        {

            RNGral negocio = new RNGral(idLorrinix);
            HttpRequest req = HttpContext.Current.Request;

            ConvertJson convertJson = new ConvertJson();
            XmlDocument result;
            bool isFront;
            string stored_name = req.Params["stored_name"].ToString();
            string attributes = req.Params["attributes"].ToString();
            string format = "";

            XmlDocument attributes_ = convertJson.convertJsonToXML(attributes, "Respuesta");

            // When the converter returns null for the attributes text, a document holding only an
            // empty DATOS element under Respuesta is used instead, so the business call always
            // gets a document.
            if (attributes_ == null)
            {
                attributes_ = new XmlDocument();
                attributes_.LoadXml("<Respuesta><DATOS /></Respuesta>");
            }

            result = negocio.ejecutarStoredGenerico(stored_name, attributes_,"");

            if (req.Params["format"] != null)
            {
                format = req.Params["format"].ToString();
            }

            if (result != null && result.SelectSingleNode("RESPUESTA/ERROR") == null)
            {
                // ToUpper makes the choice case-insensitive: "xml" and "Xml" both select XML. A
                // missing or different format selects JSON.
                if(format.ToUpper() == "XML")
                {
                    // bool.TryParse accepts "true" in any letter case. A missing value, "1" or
                    // "yes" all leave isFront false. True returns the XML text as a string, and
                    // false returns the XmlElement for the formatter to serialize.
                    if (bool.TryParse(req.Params["isFront"], out isFront) && isFront)
                    {
                        return Ok(result.OuterXml);
                    } else
                    {
                        return Ok(result.DocumentElement);
                    }
                    
                } else
                {

                    if (bool.TryParse(req.Params["isFront"], out isFront) && isFront)
                    {
                        return Ok(convertJson.convertXMLToJson(result));
                    } else
                    {
                        // Json bypasses content negotiation and writes the parsed object itself.
                        // The isFront branch above instead sends the converted text as a JSON
                        // string literal.
                        return Json(JObject.Parse(convertJson.convertXMLToJson(result)));
                    }
                    
                }
            }
            else
            {
                return BadRequest();
            }
        }

        /// <summary>
        /// Needs idioma in the request. Success means RESPUESTA has at least one child node, and
        /// text counts as a child. An empty RESPUESTA gives a 400 with no body.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getDiccionarioIdioma/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getDiccionarioIdioma(string idLorrinix)
        {
            

            RNGral negocio = new RNGral(idLorrinix);
            HttpRequest req = HttpContext.Current.Request;

            ConvertJson convertJson = new ConvertJson();
            XmlDocument result;
            string idioma = req.Params["idioma"].ToString();

            result = negocio.getDiccionarioIdioma(idioma);

            if (result != null && result.SelectSingleNode("RESPUESTA").HasChildNodes)
            {
                return Ok(convertJson.convertXMLToJson(result));
            }
            else
            {
                return BadRequest();
            }
        }

        /// <summary>
        /// Uses the same success test as getDiccionarioIdioma: RESPUESTA must exist and have
        /// children, and otherwise the response is a 400 with no body.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getConfiguracionLorrinix/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getConfiguracionLorrinix(string idLorrinix)
        {
            RNGral negocio = new RNGral(idLorrinix);
            ConvertJson convertJson = new ConvertJson();
            XmlDocument result = negocio.getConfiguracionLorrinix();
            if (result != null && result.SelectSingleNode("RESPUESTA").HasChildNodes)
            {
                return Ok(convertJson.convertXMLToJson(result));
            }
            else
            {
                return BadRequest();
            }
        }
        /// <summary>
        /// Returns the classifications of type sTipo as a Clasificaciones object. The response must
        /// have no ERROR, a CLASIFICACIONES node and at least one CATEGORIA under it. Otherwise
        /// DESCRIPCION, or a fixed message, becomes the 400 text.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("M3GetClasificacionByTipo/{sIdLorrinix}/{sTipo}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult M3GetClasificacionByTipo(string sIdLorrinix, string sTipo)
        {
            RNGral negocio;
            ConvertJson convertJson = new ConvertJson();
            XmlDocument result = new XmlDocument();
            Clasificaciones result2Sobject = new Clasificaciones();
            negocio = new RNGral(sIdLorrinix);
            result = negocio.M3GetClasificacion(sTipo);
            if (result.SelectSingleNode("/RESPUESTA/ERROR") == null && result.SelectSingleNode("/RESPUESTA/CLASIFICACIONES") != null && result.SelectNodes("/RESPUESTA/CLASIFICACIONES/CATEGORIA").Count > 0)
            {
                // The document is reloaded from RESPUESTA's inner XML so CLASIFICACIONES becomes
                // the root that serializarFromXML reads. LoadXml needs a single root, so this
                // relies on CLASIFICACIONES being RESPUESTA's only element child.
                result.LoadXml(result.SelectSingleNode("RESPUESTA").InnerXml);
                result2Sobject = result2Sobject.serializarFromXML(result);
                return Ok(result2Sobject);
            }
            else
            {
                if (result.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(result.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("No hay informacion.");
                }
            }
        }

        /// <summary>
        /// Needs idOficina, sNdocUsuario and sTdocUsuario in the request. There are three outcomes.
        /// A RESPUESTA with children is converted. A childless RESPUESTA returns a fixed empty ofi
        /// list, so clients always get an array. A null result, or one without RESPUESTA, gives a
        /// bare 400.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("get_ListaOficinas/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult get_ListaOficinas(string idLorrinix)
        {
            FRNLorrinix negocio;
            ConvertJson convertJson = new ConvertJson();
            XmlDocument result = new XmlDocument();
            HttpRequest req = HttpContext.Current.Request;
            string codOf = req.Params["idOficina"].ToString();
            string ndoc = req.Params["sNdocUsuario"].ToString();
            string tdoc = req.Params["sTdocUsuario"].ToString();
            negocio = new FRNLorrinix(idLorrinix);
            // The identifier goes both to the constructor and as the first argument. Document type
            // comes before number here, the opposite of the order read above, and the final
            // argument is fixed at true.
            result = negocio.get_ListaOficinas(idLorrinix, codOf, tdoc, ndoc, true);
            if (result != null && result.SelectSingleNode("RESPUESTA") != null && result.SelectSingleNode("RESPUESTA").HasChildNodes)
            {
                return Ok(convertJson.convertXMLToJson(result));
            } else if(result != null && result.SelectSingleNode("RESPUESTA") != null && !result.SelectSingleNode("RESPUESTA").HasChildNodes)
            {
                return Ok("{\"RESPUESTA\": {\"ofi\": []}}");
            }
            else
            {
                return BadRequest();
            }
        }

        /// <summary>
        /// Needs sNdocUsuario and sTdocUsuario in the request. RNGral answers with a JObject, and
        /// its Error key decides between BadRequest and returning the whole object.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getOficinasxUsuario/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getOficinasxUsuario(String idLorrinix)
        {
            RNGral negocio = new RNGral(idLorrinix);
            JObject jResp = new JObject();
            HttpRequest req = HttpContext.Current.Request;
            string ndoc = req.Params["sNdocUsuario"].ToString();
            string tdoc = req.Params["sTdocUsuario"].ToString();

            jResp = negocio.getOficinasxUsuario(tdoc, ndoc);
            if (jResp["Error"] != null)
                return BadRequest(jResp["Error"].ToString());
            else
                return Ok(jResp);
        }

        /// <summary>
        /// The office code comes from the route. The JObject from getOficina is returned whole
        /// unless it has an Error key.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("oficina/{idLorrinix}/{codigo}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getOficina(String idLorrinix, string codigo)
        {
            RNGral negocio = new RNGral(idLorrinix);
            JObject jResp = new JObject();
            jResp = negocio.getOficina(codigo);
            if (jResp["Error"] != null)
                return BadRequest(jResp["Error"].ToString());
            else
                return Ok(jResp);
        }

        /// <summary>
        /// Passes the identifier both to the constructor and to empresasClaEmpresa, and returns the
        /// converted result with status 200 whatever it contains.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("empresasAsociadas/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult empresasAsociadas(string idLorrinix)
        {
            FRNLorrinix negocio;
            ConvertJson convertJson = new ConvertJson();
            XmlDocument result = new XmlDocument();
            negocio = new FRNLorrinix(idLorrinix);
            result = negocio.empresasClaEmpresa(idLorrinix);
            return Ok(convertJson.convertXMLToJson(result));
        }

        /// <summary>
        /// Returns get_PagaduriasInfoMovil's converted XML unchecked.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getAllPagadurias/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getAllPagadurias(string idLorrinix)
        {
            FRNLorrinix negocio;
            
            ConvertJson convertJson = new ConvertJson();
            XmlDocument result = new XmlDocument();
            negocio = new FRNLorrinix(idLorrinix);
            result = negocio.get_PagaduriasInfoMovil();
            return Ok(convertJson.convertXMLToJson(result));
        }

        /// <summary>
        /// get_PagaduriaBusquedaV2 takes the code first and the identifier second. The result is
        /// converted without a check.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getPagaduria/{idLorrinix}/{codPagaduria}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getPagaduria(string idLorrinix,string codPagaduria)
        {
            FRNLorrinix negocio;
            
            ConvertJson convertJson = new ConvertJson();
            XmlDocument result = new XmlDocument();
            negocio = new FRNLorrinix(idLorrinix);
            result = negocio.get_PagaduriaBusquedaV2(codPagaduria,idLorrinix);
            return Ok(convertJson.convertXMLToJson(result));
        }

        /// <summary>
        /// Answers with a fixed success document converted to JSON. It builds no business object
        /// and reads no request values.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("fenvalioSpeedTest")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult fenvalioSpeedTest()
        {
            ConvertJson convertJson = new ConvertJson();
            XmlDocument expectedJson = new XmlDocument();
            expectedJson.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
            return Ok(convertJson.convertXMLToJson(expectedJson));
        }
        
        /// <summary>
        /// Renders a report to a PDF file under pathBase/TEMP from the body's json data and mrt
        /// template, using RNStimulsoft. On success the client receives that file path in
        /// DESCRIPCION instead of the business response. Any other ERROR value gives a bare 400.
        /// </summary>
        [System.Web.Http.HttpPost]
        [Route("generateReportFromSources/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult generateReportFromSources([FromUri]string idLorrinix, [FromBody]JObject jParams)
        {
            RNStimulsoft rNStimulsoft;
            XmlDocument result;
            Random aleatorio = new Random();
            // Next(0, 1000) returns a value from 0 to 999 inclusive.
            int random = aleatorio.Next(0, 1000);
            string json = jParams["json"].ToString();
            string mrt = jParams["mrt"].ToString();
            // With random 42 the name is pathBase + "/TEMP/reporte42_" + 32 hex digits + ".pdf".
            // The "N" format GUID has no hyphens, so names stay distinct even when the random
            // number repeats.
            string nameFile = ConfigurationManager.AppSettings["pathBase"] + "/TEMP/reporte" + random + "_" + Guid.NewGuid().ToString("N") + ".pdf";
            ConvertJson convertJson = new ConvertJson();
            rNStimulsoft = new RNStimulsoft(idLorrinix);
            result = rNStimulsoft.generateReportFromSources(json,mrt,nameFile, true);
            // ERROR has to be present in the render response, otherwise reading InnerText on a
            // null node throws.
            if(result.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                result = new XmlDocument();
                result.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>" + nameFile + "</DESCRIPCION></RESPUESTA>");
                return Ok(convertJson.convertXMLToJson(result));
            } else
            {
                return BadRequest();
            }

        }

        /// <summary>
        /// Returns the server's local date in yyyy-MM-dd form inside a RESPUESTA envelope with
        /// ERROR 0. Parsing to a JObject makes the body a JSON object, not a quoted string.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getCurrentServerDate")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getCurrentServerDate()
        {
            ConvertJson convertJson = new ConvertJson();
            XmlDocument result = new XmlDocument();
            result.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>" + DateTime.Now.ToString("yyyy-MM-dd") + "</DESCRIPCION></RESPUESTA>");
            return Ok(JObject.Parse(convertJson.convertXMLToJson(result)));
        }

        /// <summary>
        /// The content of RESPUESTA is treated as JSON text and parsed into a JObject. An ERROR
        /// node or an empty RESPUESTA gives a bare 400, and content that is not JSON makes
        /// JObject.Parse throw.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getPlantillasHtml/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getPlantillasHtml([FromUri]string idLorrinix)
        {
            RNGral negocio = new RNGral(idLorrinix);
            ConvertJson convertJson = new ConvertJson();
            XmlDocument result = negocio.getPlantillasHtml();
            if (result.SelectSingleNode("RESPUESTA/ERROR") == null && result.SelectSingleNode("RESPUESTA").InnerXml != "")
            {
                JObject jResult = JObject.Parse(result.SelectSingleNode("RESPUESTA").InnerXml);
                return Ok(jResult);
            }
            else
            {
                return BadRequest();
            }
        }

        /// <summary>
        /// Passes the whole body to RNStimulsoft.getHtmlFromStimulsofServer and returns the
        /// HtmlStimulsoft object for the formatter to serialize. There is no failure branch.
        /// </summary>
        [System.Web.Http.HttpPost]
        [Route("getHtmlFromStimulsofServer/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getHtmlFromStimulsofServer([FromUri]string idLorrinix,[FromBody]JObject jParams)
        {
            RNStimulsoft rNStimulsoft = new RNStimulsoft(idLorrinix);
            HtmlStimulsoft htmlStimulsoft = rNStimulsoft.getHtmlFromStimulsofServer(jParams);
            return Ok(htmlStimulsoft);
        }

        /// <summary>
        /// A null list gives a 400. An empty list still returns 200 with an empty JSON array.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getListaFondeadores/{idLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getListaFondeadores([FromUri]string idLorrinix)
        {
            FRNLorrinix frnLorrinix;
            List<Fondeador> lstFondeadores = new List<Fondeador>();
            frnLorrinix = new FRNLorrinix(idLorrinix);
            lstFondeadores = frnLorrinix.get_Fondeadores();

            if(lstFondeadores != null)
            {
                return Ok(lstFondeadores);
            } else
            {
                return BadRequest();
            }
        }

        /// <summary>
        /// Only the exact string "1" maps to true: "true", "0" or "01" all give false. Success
        /// requires a TBLParametros node under RESPUESTA, and the converted JSON is returned as an
        /// object.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("get_Parametros/{idLorrinix}/{grupo}/{isAplicacion}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult get_Parametros([FromUri]string idLorrinix, [FromUri]string grupo, string isAplicacion = "1")
        {
            FRNLorrinix negocio;
            XmlDocument result = new XmlDocument();
            JObject resultJson;
            ConvertJson json = new ConvertJson();
           
            negocio = new FRNLorrinix(idLorrinix);

            bool bIsAplicacion;
            if (isAplicacion == "1")
            {
                bIsAplicacion = true;
            }
            else {
                bIsAplicacion = false;
            }

            // The third argument is fixed at false.
            result = negocio.get_Parametros(grupo, bIsAplicacion, false);

            if (result.SelectSingleNode("RESPUESTA/TBLParametros") != null && result.SelectSingleNode("RESPUESTA").InnerXml != "")
            {
                resultJson = JObject.Parse(json.convertXMLToJson(result));
                return Ok(resultJson);
            }
            else
            {
                return BadRequest();
            }
        }

        /// <summary>
        /// Maps isAplicacion the same way as get_Parametros but calls RNGral.getParametros, which
        /// answers with a JObject. An Error key turns into BadRequest with its text.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getParametros/{idLorrinix}/{grupo}/{isAplicacion}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getParametros(string idLorrinix, string grupo, string isAplicacion = "1")
        {
            JObject jResp = new JObject();
            RNGral negocio = new RNGral(idLorrinix);
            bool bIsAplicacion = isAplicacion == "1" ? true : false;

            jResp = negocio.getParametros(grupo,bIsAplicacion);
            if (jResp["Error"] != null)
                return BadRequest(jResp["Error"].ToString());
            else
                return Ok(jResp);
        }

        /// <summary>
        /// idControl and valorBuscado go through without ToString, so a missing value reaches
        /// getControlBusqueda as null instead of throwing here.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getControlBusqueda/{idLorrinix}")]
        public IHttpActionResult getControlBusqueda(string idLorrinix)
        {
            JObject jResp = new JObject();
            RNGral negocio = new RNGral(idLorrinix);
            HttpRequest request = HttpContext.Current.Request;

            jResp = negocio.getControlBusqueda(request.Params["idControl"], request.Params["valorBuscado"]);
            if (jResp["Error"] != null)
                return BadRequest(jResp["Error"].ToString());
            else
                return Ok(jResp);
        }

        /// <summary>
        /// Returns only the data property of getLorrinixAsociada's JObject, or BadRequest with the
        /// Error text.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getLorrinixAsociada/{idLorrinix}")]
        public IHttpActionResult getLorrinixAsociada(string idLorrinix)
        {
            JObject jResp = new JObject();
            RNGral negocio = new RNGral(idLorrinix);

            jResp = negocio.getLorrinixAsociada();
            if (jResp["Error"] != null)
            {
                return BadRequest(jResp["Error"].ToString());
            }
            else
                return Ok(jResp["data"]);
        }

        /// <summary>
        /// Uses the same Error/data contract as getLorrinixAsociada, here for
        /// RNGral.getProcValidacion.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("getProcValidacion/{idLorrinix}")]
        public IHttpActionResult getProcValidacion(string idLorrinix)
        {
            JObject jResp = new JObject();
            RNGral negocio = new RNGral(idLorrinix);

            jResp = negocio.getProcValidacion();
            if (jResp["Error"] != null)
            {
                return BadRequest(jResp["Error"].ToString());
            }
            else
                return Ok(jResp["data"]);
        }
        /// <summary>
        /// sTipo must parse as an Int16, meaning -32768 to 32767. "5" works; "abc" or "70000"
        /// throws before the business call. Failure replaces the business message with a fixed
        /// text.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("perfiles/{idLorrinix}/{sTipo}")]
        public IHttpActionResult getPerfiles(string idLorrinix, string sTipo)
        {
            RNGral negocio = new RNGral(idLorrinix);
            JObject jResp = negocio.getPerfiles(Int16.Parse(sTipo));
            if (jResp["Error"] == null)
                return Ok(jResp);
            else
                return BadRequest("Error no controlado.");
        }

        /// <summary>
        /// Needs TDoc, NDoc and ID in the request. RNGeneral marks failure with a lowercase error
        /// key, and JObject lookups are case-sensitive, so an "Error" key would not be caught here.
        /// </summary>
        [System.Web.Http.HttpGet]
        [Route("detRol/{sIdLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult detRol(string sIdLorrinix)
        {
            HttpRequest req = HttpContext.Current.Request;
            string tdoc = req.Params["TDoc"].ToString();
            string ndoc = req.Params["NDoc"].ToString();
            string id = req.Params["ID"].ToString();

            JObject jr = new JObject();

            RNGeneral negocio = new RNGeneral(sIdLorrinix);

            jr = negocio.roleDetail(tdoc, ndoc, id);

            if (jr["error"] != null)
            {
                return BadRequest(jr["error"].ToString());
            }
            else
            {
                return Ok(jr);
            }
        }
        
         /// <summary>
         /// Reads ID from the request, gets freight data from RNGeneral.fleteDet and builds a new
         /// object from its data.FLETE flag. false produces a PROMOFLETE table, true produces fixed
         /// fValue and maxFlete numbers, and a missing flag produces an empty object.
         /// </summary>
         [System.Web.Http.HttpGet]
         [Route("conFlete/{sIdLorrinix}")]
		 [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult conFlete(string sIdLorrinix)
        {
            HttpRequest req = HttpContext.Current.Request;
            string id = req.Params["ID"].ToString();

            JObject jr = new JObject();
            JObject res = new JObject();

            RNGeneral negocio = new RNGeneral(sIdLorrinix);

            jr = negocio.fleteDet(id);

            if (jr["error"] != null)
            {
                return BadRequest(jr["error"].ToString());
            }
            else
            {
                // data has to exist, because indexing FLETE on a missing data dereferences null.
                // The Boolean cast throws when FLETE holds a value that cannot convert to bool.
                if (jr["data"]["FLETE"] != null && (Boolean)(jr["data"]["FLETE"]) == false)
                {
                    JArray arr = new JArray();

                    // This builds nine entries, for quantities 2 to 10, with DTO = (i - 1) * 0.5.
                    // For example, i = 2 gives CANTIDAD "2" and DTO 0.5, and i = 10 gives CANTIDAD
                    // "10" and DTO 4.5.
                    for(int i = 2; i <= 10; i++)
                    {
                        JObject j = new JObject();

                        j["CANTIDAD"] = i.ToString();
                        j["DTO"] = (i - 1) * 0.5;

                        arr.Add(j);
                    }

                    res["PROMOFLETE"] = arr;

                }
                else if (jr["data"]["FLETE"] != null && (Boolean)(jr["data"]["FLETE"]) == true)
                {
                    res["fValue"] = 12000;
                    res["maxFlete"] = 200000;
                }
                else
                {
                    // Covers a missing FLETE, so the client gets {}.
                    res = new JObject();
                }

                // The built object is serialized to text and parsed again, so Ok receives a fresh
                // JObject with the same content.
                String a = res.ToString();
                return Ok(JObject.Parse(a));
            }
        }

        /// <summary>
        /// Expects a body whose data property is a JSON array, which is converted with
        /// ToObject&lt;JArray&gt; and passed to ADDMODLP. Failure is marked by a lowercase error
        /// key, as in detRol.
        /// </summary>
        [System.Web.Http.HttpPost]
        [Route("updateLP/{sIdLorrinix}")]
		[System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult updateLP([FromUri]string sIdLorrinix, [FromBody] JObject jdata)
        {
            JObject jr = new JObject();

            RNGeneral negocio = new RNGeneral(sIdLorrinix);

            // A missing data property makes the indexer return null, and calling ToObject on it
            // throws.
            jr = negocio.ADDMODLP(jdata["data"].ToObject<JArray>());

            if (jr["error"] != null)
            {
                return BadRequest(jr["error"].ToString());
            }

            return Ok(jr);
        }
    }
}
