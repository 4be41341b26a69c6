/*
 * Exposes HTTP endpoints under the Personas prefix for saving, looking up and deleting persons and
 * their contact entries, addresses, accounts, references, locations and passwords. Every action
 * builds a fresh RNPersona from an identifier in the route, query string or body, makes one or a
 * few calls on it and turns the answer into a result. The controller keeps no fields, so nothing
 * passes between requests. Answers come back as an XmlDocument with RESPUESTA/ERROR and
 * RESPUESTA/DESCRIPCION, as a JObject carrying an Error key on failure, or as a model or string.
 * Most actions that check the answer treat an ERROR of 0, or a missing Error key, as success and
 * send DESCRIPCION or the Error text with BadRequest.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Security.Policy;
using System.Web.Http;
using System.Web.Script.Serialization;
using System.Xml;
using System.Web;
using System.Web.Http.Description;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Data.SqlClient;

using WE8Generales;
using Personas.Negocio;
using Personas.Models;
using Personas.Models.Registro;

namespace Personas.Controllers
{
    /// <summary>
    /// Every route template below is relative to Personas, so for example CRU_PERSONAS answers at
    /// Personas/CRU_PERSONAS. Two actions share the name getBusquedaPersona, and GetPNGeneralSimple
    /// and getPNGeneralSimple differ only in case. Their different segment counts keep those routes
    /// apart.
    /// </summary>
    [RoutePrefix("Personas")]
    public class PersonasController : ApiController
    {
        #region CRU_PERSONAS
        /// <summary>
        /// Creates or updates one person from a JSON body with IdLorrinix, TDOC and oPersona, and
        /// answers with the person's NoDoc on success. IdLorrinix chooses the business layer. The
        /// separate TDOC field, not oPersona's own TipoDoc, chooses the concrete person type.
        /// Whether Clave has text chooses the password flag.
        /// </summary>
        [HttpPost]
        [Route("CRU_PERSONAS")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult CRU_PERSONAS([FromBody] JObject jParams)
        {
            RNPersona mRN = new RNPersona(jParams["IdLorrinix"].ToString());
            XmlDocument xmlRes;
            Personas.Models.Persona p;
            bool actualizarPassword = false;
            // TDOC must be present, because a missing field casts to null and ToString then
            // throws. Only the exact text "3" picks PJuridica; "03" or " 3" fall to PNatural.
            if (((string)jParams["TDOC"]).ToString() != "3")
            {
                p = new PNatural();
                p = jParams["oPersona"].ToObject<PNatural>();
            }
            else
            {
                p = jParams["oPersona"].ToObject<PJuridica>();
            }
            // A password update is requested only when Clave has non-blank text, so "  " trims to
            // empty and leaves the stored password alone. A null Clave throws here. The two null
            // arguments go to empresa_AddPersonaFondo as they stand.
            if(p.Clave.Trim() != string.Empty)
                actualizarPassword = true;

            Trace.we7Trace.GetInstance.escribir(1, "CRU_PERSONAS", "Entro: " + p.NoDoc);
            xmlRes = mRN.empresa_AddPersonaFondo(p, null, null, actualizarPassword);
            // int.Parse reads the ERROR text as a number, so "0", "00" and " 0" all count as
            // success, whereas most actions further down compare the text to "0" exactly. A
            // missing RESPUESTA/ERROR node or non-numeric text throws instead of producing
            // BadRequest.
            if (int.Parse(xmlRes.SelectSingleNode("RESPUESTA/ERROR").InnerText) == 0)
            {
                return Ok(p.NoDoc);
            }
            return BadRequest(xmlRes.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
        }
        #endregion

        #region Personas
        /// <summary>
        /// Saves a batch of persons listed in PETICION, all under the business layer chosen by
        /// EMPRESA, handling each element like CRU_PERSONAS. Processing stops at the first element
        /// whose answer has a non-zero ERROR and returns its DESCRIPCION. Elements before it have
        /// already gone through empresa_AddPersonaFondo, and nothing here undoes them. An empty
        /// PETICION array skips the loop and still returns the success message.
        /// </summary>
        [HttpPost]
        [Route("Personas")]
        public IHttpActionResult Personas([FromBody] JObject jaPersonas)
        {
            HttpRequest request = HttpContext.Current.Request;
            bool actualizarPassword = false;
            
            Trace.we7Trace.GetInstance.escribir(1, "Personas", "Entro: " + (string)jaPersonas["EMPRESA"]);
            foreach (JToken jPersona in jaPersonas["PETICION"])
            {
                // A new RNPersona is built for each element from the same EMPRESA value, so no
                // business-layer object is shared between iterations.
                RNPersona mRN = new RNPersona(jaPersonas["EMPRESA"].ToString());
                XmlDocument xmlRes;
                Personas.Models.Persona p;
                if (((string)jPersona["TDOC"]).ToString() != "3")
                {
                    p = new PNatural();
                    p = jPersona["oPersona"].ToObject<PNatural>();
                }
                else
                {
                    p = jPersona["oPersona"].ToObject<PJuridica>();
                }

                // The flag is recomputed for every element, so one person's password choice does
                // not carry into the next.
                actualizarPassword = p.Clave.Trim() != string.Empty;
                xmlRes = mRN.empresa_AddPersonaFondo(p, null, null, actualizarPassword);
                if (int.Parse(xmlRes.SelectSingleNode("RESPUESTA/ERROR").InnerText) != 0)
                {
                    return BadRequest(xmlRes.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
                }
            }
            return Ok("Personas creadas satisfactoriamente");
        }
        #endregion

        #region CLIENTES/SC/INF
        /// <summary>
        /// Registers a PNatural through addPersonaESK using the PERFIL value from the body. The
        /// person is passed by ref, so the NoDoc returned on success is read after the business
        /// call and reflects any change that call made to the object.
        /// </summary>
        [HttpPost]
        [Route("AddPersonaESK")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult AddPersonaESK([FromBody] JObject jParams)
        {
            RNPersona mRN = new RNPersona(((string)jParams["IdLorrinix"]).ToString());
            XmlDocument xmlRes;
            PNatural pNatural = (jParams["oPersona"]).ToObject<PNatural>();

            xmlRes = mRN.addPersonaESK(ref pNatural, ((string)jParams["PERFIL"]).ToString());
            if (int.Parse(xmlRes.SelectSingleNode("RESPUESTA/ERROR").InnerText) == 0)
            {
                return Ok(pNatural.NoDoc);
            }
            return BadRequest(xmlRes.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
        }
        #endregion

        #region Invitar Persona
        /// <summary>
        /// Passes the whole body to invitarPersona. On success the Ok body is the ERROR text
        /// itself, which has passed the numeric zero check, so it is "0" or another spelling of
        /// zero.
        /// </summary>
        [HttpPost]
        [Route("invitarPersona")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult invitarPersona([FromBody] JObject jParams)
        {
            RNPersona mRN = new RNPersona(((string)jParams["IdLorrinix"]).ToString());
            XmlDocument xmlRes = mRN.invitarPersona(jParams);

            if (int.Parse(xmlRes.SelectSingleNode("RESPUESTA/ERROR").InnerText) == 0)
            {
                return Ok(xmlRes.SelectSingleNode("RESPUESTA/ERROR").InnerText);
            }
            return BadRequest(xmlRes.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
        }
        #endregion

        #region getPersonasCoincidenciaNombre
        /// <summary>
        /// Returns the persons found for sBusqueda as JSON text converted from the business XML.
        /// idLorrinix and sBusqueda come from HttpRequest.Params, which merges query string, form,
        /// cookies and server variables; if either is missing, ToString throws. The XML is
        /// converted as returned, with no error check.
        /// </summary>
        [HttpGet]
        [Route("getPersonasCoincidenciaNombre")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getPersonasCoincidenciaNombre()
        {
            XmlDocument xmlDoc;
            RNPersona mRN;
            ConvertJson mConvert = new ConvertJson();
            HttpRequest request = HttpContext.Current.Request;
            string idLorrinix = request.Params["idLorrinix"].ToString();
            string sBusqueda = request.Params["sBusqueda"].ToString();

            mRN = new RNPersona(idLorrinix);
            xmlDoc = mRN.getPersonasCoincidenciaNombre(sBusqueda);            
            return mConvert.convertXMLToJson(xmlDoc);
        }
        #endregion

        #region getPersonasExactoNombre
        /// <summary>
        /// Handles the request exactly like getPersonasCoincidenciaNombre but calls
        /// getPersonasExactoNombre for the search text.
        /// </summary>
        [HttpGet]
        [Route("getPersonasExactoNombre")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getPersonasExactoNombre()
        {
            XmlDocument xmlDoc;
            RNPersona mRN;
            ConvertJson mConvert = new ConvertJson();
            HttpRequest request = HttpContext.Current.Request;
            string idLorrinix = request.Params["idLorrinix"].ToString();
            string sBusqueda = request.Params["sBusqueda"].ToString();

            mRN = new RNPersona(idLorrinix);
            xmlDoc = mRN.getPersonasExactoNombre(sBusqueda);
            return mConvert.convertXMLToJson(xmlDoc);
        }
        #endregion

        #region getBusquedaPersona

        /// <summary>
        /// Searches persons with getPersonasCTA. It passes idLorrinix both to the constructor and
        /// as the second argument, an empty third argument, and a flag built from
        /// sAplicaUsuarioSistema.
        /// </summary>
        [HttpGet]
        [Route("getBusquedaPersona")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getBusquedaPersona()
        {
            XmlDocument xDoc;
            RNPersona mRN;
            HttpRequest request = HttpContext.Current.Request;
            string idLorrinix = request.Params["idLorrinix"].ToString();
            string sBusqueda = request.Params["sBusqueda"].ToString();
            string sAplicaUsuarioSistema = request.Params["sAplicaUsuarioSistema"].ToString();
            ConvertJson mConvert = new ConvertJson();
            mRN = new RNPersona(idLorrinix);
            // The flag text is parsed as a 16-bit integer, and any non-zero value becomes true:
            // "1" gives true, "0" gives false and "2" gives true. The text "true" or an empty
            // value throws FormatException.
            xDoc = mRN.getPersonasCTA(sBusqueda, idLorrinix, "", Convert.ToBoolean(Convert.ToInt16(sAplicaUsuarioSistema)));
            return mConvert.convertXMLToJson(xDoc);
        }
        #endregion

        #region getPersonas
        /// <summary>
        /// Looks up persons for the busqueda request parameter. The business call answers with a
        /// JObject; an Error key in it turns the result into BadRequest with that key's text, and
        /// otherwise the whole object is returned.
        /// </summary>
        [HttpGet]
        [Route("getPersonas/{idLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getPersonas(string idLorrinix)
        {
            RNPersona mRN = new RNPersona(idLorrinix);
            JObject jResultado = new JObject();
            HttpRequest request = HttpContext.Current.Request;
            string busqueda = request.Params["busqueda"].ToString();

            jResultado = mRN.getPersonas(busqueda);

            if (jResultado["Error"] != null)
                return BadRequest(jResultado["Error"].ToString());

            return Ok(jResultado);
        }
        #endregion

        #region getPerTipoDefByNdoc
        /// <summary>
        /// Reads data for one document number nDoc. The check xmlRes["Error"] looks for a root
        /// element named Error in the returned document. When there is none, the XML goes through
        /// convertXMLToJson and the resulting text is returned in Ok.
        /// </summary>
        [HttpGet]
        [Route("getPerTipoDefByNdoc/{idLorrinix}/{nDoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getPerTipoDefByNdoc(string idLorrinix, string nDoc)
        {
            RNPersona mRN = new RNPersona(idLorrinix);
            XmlDocument xmlRes = new XmlDocument();
            ConvertJson mConvert = new ConvertJson();

            xmlRes = mRN.getPerTipoDefByNdoc(nDoc);

            if (xmlRes["Error"] != null)
                return BadRequest(xmlRes["Error"].ToString());

            return Ok(mConvert.convertXMLToJson(xmlRes));
        }
        #endregion

        #region getPersonaExist
        /// <summary>
        /// Looks up a person by document type and number and, when one is found, attaches the
        /// matching system user before serializing. A null from getPersonaExist makes the action
        /// return null instead of an error result.
        /// </summary>
        [HttpGet]
        [Route("getPersonaExist/{sIdLorrinix}/{sTDoc}/{sNDoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getPersonaExist(string sIdLorrinix, string sTDoc, string sNDoc )
        {
            Personas.Models.Persona p;
            RNPersona mRN;
            RNGeneral mRNG;
            XmlDocument xDoc = new XmlDocument();

            Trace.we7Trace.GetInstance.escribir(0, "getPersonaExist", "Entró: sIdLorrinix:" + sIdLorrinix + " sTDoc: " + sTDoc + " sNDoc: " + sNDoc);

            mRN = new RNPersona(sIdLorrinix);
            mRNG = new RNGeneral(sIdLorrinix);
            p = mRN.getPersonaExist(sTDoc, sNDoc);

            if (p == null)
            {
                return null;
            }
            else
            {
                // The system user is fetched with the TipoDoc and NoDoc returned by the lookup,
                // not with the route values. Only when the answer contains RESPUESTA/USU is the
                // inner XML of its root turned into a UsuarioSistema through serializarClase with
                // "USUA". Otherwise UsuarioSistema keeps whatever the lookup set.
                xDoc = mRNG.usuariosSistema_getUsuario(p.TipoDoc, p.NoDoc);
                if(xDoc.SelectSingleNode("RESPUESTA/USU") != null)
                    p.UsuarioSistema = (UsuarioSistema)mRNG.serializarClase(xDoc.DocumentElement.InnerXml, "USUA");
                // JavaScriptSerializer writes the person's runtime type, so a PJuridica result
                // keeps its own properties, and the JSON text is returned as a string.
                var serializer = new JavaScriptSerializer();
                var json = serializer.Serialize(p);

                Trace.we7Trace.GetInstance.escribir(0, "getPersonaExist", "Salio: " + p.NoDoc);
                return json;
            }
        }
        #endregion

        #region getPersona
        /// <summary>
        /// Returns the person for a route with only three segments after the prefix. The business
        /// call takes the number before the type, the reverse of the route order. A null result
        /// becomes the fixed message "Error no controlado.".
        /// </summary>
        [HttpGet]
        [Route("{sIdLorrinix}/{sTDoc}/{sNDoc}")]
        public IHttpActionResult getPersona(string sIdLorrinix, string sTDoc, string sNDoc)
        {
            RNPersona mRN;
            Persona p;
            mRN = new RNPersona(sIdLorrinix);
            p = mRN.getPersona(sNDoc, sTDoc);
            if (p == null)
                return BadRequest("Error no controlado.");
            return Ok(p);
        }
        #endregion

        #region getPContacto
        /// <summary>
        /// Returns one person's contact entries as JSON text. It passes number before type to the
        /// business layer and converts the XML without looking for an error node.
        /// </summary>
        [HttpGet]
        [Route("getPContacto/{sIdLorrinix}/{sTDoc}/{sNDoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getPContacto(string sIdLorrinix, string sTDoc, string sNDoc)
        {
            XmlDocument xDoc;
            RNPersona mRN;
            ConvertJson mConvert = new ConvertJson();

            mRN = new RNPersona(sIdLorrinix);
            xDoc = mRN.getPContacto(sNDoc, sTDoc);
            return mConvert.convertXMLToJson(xDoc);
        }
        #endregion
        #region getPContactoByTipo
        /// <summary>
        /// Returns contact entries of the TIPO given in the request for the person in NDOC and
        /// TDOC. Success here means the answer has no RESPUESTA/ERROR node at all, not an ERROR
        /// equal to 0. An error without DESCRIPCION falls back to a fixed message.
        /// </summary>
        [HttpGet]
        [Route("getPContactoByTipo/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getPContactoByTipo(string sIdLorrinix)
        {
            XmlDocument xDoc;
            RNPersona mRN;
            ConvertJson mConvert = new ConvertJson();
            ListPContacto lPConracto = new ListPContacto();

            HttpRequest request = HttpContext.Current.Request;
            string NDOC = request.Params["NDOC"].ToString();
            string TDOC = request.Params["TDOC"].ToString();
            string TIPO = request.Params["TIPO"].ToString();

            mRN = new RNPersona(sIdLorrinix);
            xDoc = mRN.getPContactoByTipo(NDOC, TDOC, TIPO);

            if (xDoc.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                // cargarDesdeXML returns the loaded list, which replaces the empty instance
                // created above; only its PContacto collection is sent back.
                lPConracto = lPConracto.cargarDesdeXML(xDoc);
                return Ok(lPConracto.PContacto);
            }
            else
            {
                if (xDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error no especifico.");
                }
            }
        }
        #endregion

        #region getPDirecciones
        /// <summary>
        /// Follows the same flow as getPContactoByTipo without the TIPO filter. A missing ERROR
        /// node means success, and the loaded ListPDirecciones answers with its PContacto property.
        /// </summary>
        [HttpGet]
        [Route("getPDirecciones/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getPDirecciones(string sIdLorrinix)
        { 
            XmlDocument xDoc;
            RNPersona mRN;
            ConvertJson mConvert = new ConvertJson();
            ListPDirecciones lPDirecciones = new ListPDirecciones();

            HttpRequest request = HttpContext.Current.Request;
            string NDOC = request.Params["NDOC"].ToString();
            string TDOC = request.Params["TDOC"].ToString();

            mRN = new RNPersona(sIdLorrinix);
            xDoc = mRN.getPDirecciones(NDOC, TDOC);

            if (xDoc.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                lPDirecciones = lPDirecciones.cargarDesdeXML(xDoc);
                return Ok(lPDirecciones.PContacto);
            }
            else
            {                
                if (xDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                {
                    return BadRequest(xDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                else
                {
                    return BadRequest("Error no especifico.");
                }
            }
        }
        #endregion

        #region getCuentasxTNDoc
        /// <summary>
        /// Returns the accounts for a person and sTipo as JSON text, using convertToJson instead of
        /// convertXMLToJson. Arguments reach the business layer as number, then type, then sTipo.
        /// </summary>
        [HttpGet]
        [Route("getCuentasxTNDoc/{sIdLorrinix}/{sTDoc}/{sNDoc}/{sTipo}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getCuentasxTNDoc(string sIdLorrinix, string sTDoc, string sNDoc, string sTipo)
        {
            XmlDocument xDoc;
            RNPersona mRN;
            ConvertJson mConvert = new ConvertJson();

            mRN = new RNPersona(sIdLorrinix);
            xDoc = mRN.getCuentasxTNDoc(sNDoc, sTDoc, sTipo);
            return mConvert.convertToJson(xDoc);
        }
        #endregion

        #region verificarPContacto/verificarCorreo
        /// <summary>
        /// Checks the sIdKey code for a person's contact entry. The business call answers with a
        /// string, and only the exact value "1" counts as a match. Any other text, including "01"
        /// or "true", becomes the mismatch message.
        /// </summary>
        [HttpPost]
        [Route("verificarPContacto/{sIdLorrinix}/{sIdKey}/{nDoc}/{tDoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult verificarPContacto([FromUri] string sIdLorrinix,[FromUri] string sIdKey, [FromUri] string nDoc, [FromUri] string tDoc)
        {
            RNPersona mRN;

            mRN = new RNPersona(sIdLorrinix);
            string res = mRN.verificarPContacto(sIdKey, nDoc, tDoc);
            
            if (res == "1")
            {
                return Ok("Validacion Exitosa!");
            }          
            return BadRequest("Error en validación, el codigo no corresponde");
        }

        /// <summary>
        /// Returns the business answer as JSON text only when it has a RESPUESTA/PCCel node that
        /// carries all three attributes Verificacion, IdKey and Celular. In every other case,
        /// including a missing node, the response is an empty string with no error status.
        /// </summary>
        [HttpGet]
        [Route("verificarCorreo/{sIdLorrinix}/{sIdKey}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string verificarCorreo(string sIdLorrinix, string sIdKey)
        {
            RNPersona mRN;
            XmlDocument xDoc;
            string ret = "";
                        
            mRN = new RNPersona(sIdLorrinix);
            xDoc = mRN.verificarCorreo(sIdKey);

            if (xDoc.SelectSingleNode("RESPUESTA/PCCel")!= null)
            {
                if (xDoc.SelectSingleNode("RESPUESTA/PCCel").Attributes["Verificacion"] != null &&
                    xDoc.SelectSingleNode("RESPUESTA/PCCel").Attributes["IdKey"] != null &&
                    xDoc.SelectSingleNode("RESPUESTA/PCCel").Attributes["Celular"] != null )
                {
                    // SerializeXmlNode writes the whole document with its root, so callers get the
                    // RESPUESTA wrapper, and Json.NET writes the attributes as properties prefixed
                    // with @.
                    ret = JsonConvert.SerializeXmlNode(xDoc);
                }                
            }            
            return ret;
        }

        /// <summary>
        /// Keeps the same contract as verificarPContacto, with "1" meaning the code matched, but
        /// runs the check through verificaCelularUsuariosSistema.
        /// </summary>
        [HttpPost]
        [Route("verificarCelular/{sIdLorrinix}/{sIdKey}/{nDoc}/{tDoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult verificarCelular([FromUri] string sIdLorrinix, [FromUri] string sIdKey, [FromUri] string nDoc, [FromUri] string tDoc)
        {
            RNPersona mRN;

            mRN = new RNPersona(sIdLorrinix);
            string res = mRN.verificaCelularUsuariosSistema(sIdKey, nDoc, tDoc);

            if (res == "1")
            {
                return Ok("Validacion Exitosa!");
            }
            return BadRequest("Error en validación, el codigo no corresponde");
        }

        #endregion
        #region addComercial

        /// <summary>
        /// Web API binds the body directly to a Comercial model. The business answer is a JObject
        /// whose Error key, when present, becomes the BadRequest text.
        /// </summary>
        [HttpPost]
        [Route("addComercial/{idkatios}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult addComercial([FromUri] string idkatios, [FromBody] Personas.Models.Comercial jParams)
        {
            RNPersona mRN = new RNPersona(idkatios);
            JObject jret = new JObject();
            jret = mRN.addComercial(jParams);

            if (jret["Error"] != null)
            {
                return BadRequest(jret["Error"].ToString());                
            }
            return Ok(jret);
        }

        #endregion

        #region registrarPersona
        /// <summary>
        /// Registers a person and returns whatever string registrarPersona produces, with no status
        /// mapping. sAccion and sUrl pass through unchanged. sUrl must be present, or the cast and
        /// ToString throw.
        /// </summary>
        [HttpPost]
        [Route("registrarPersona/{idkatios}/{sAccion}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string registrarPersona([FromUri] string idkatios, [FromUri] string sAccion, [FromBody] JObject jParams)
        {
            RNPersona mRN;

            // The body is read as PNatural first only to learn TipoDoc. When TipoDoc is "3", the
            // same token is read again as PJuridica so the juridical fields are kept. Unlike
            // CRU_PERSONAS, the type comes from oPersona itself, not from a separate TDOC field.
            Personas.Models.Persona p = jParams["oPersona"].ToObject<PNatural>();
            if (p.TipoDoc == "3") {
                 p = jParams["oPersona"].ToObject<PJuridica>();
            }


            string url = ((string)jParams["sUrl"]).ToString();            
            mRN = new RNPersona(idkatios);

            return mRN.registrarPersona(sAccion, p, url);
        }

        #endregion

        #region registrarPersonaTCI
        /// <summary>
        /// Registers a person together with a catalog list. Here olCatalogos is required, because
        /// calling ToObject on a missing token throws, while upd_MiPerfil treats the same field as
        /// optional. Success means ERROR text equal to exactly "0".
        /// </summary>
        [HttpPost]
        [Route("registrarPersonaTCI/{idkatios}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult registrarPersonaTCI([FromUri] string idkatios, [FromBody] JObject jParams)
        {
            RNPersona mRN;
            Personas.Models.Persona p = jParams["oPersona"].ToObject<PNatural>();
            if (p.TipoDoc == "3")
            {
                p = jParams["oPersona"].ToObject<PJuridica>();
            }


            string url = ((string)jParams["sUrl"]).ToString();
            XmlDocument xmlResponse;
            List<Personas.Models.TCI.Catalogos> olCatalogos = jParams["olCatalogos"].ToObject<List<Personas.Models.TCI.Catalogos>>();
            mRN = new RNPersona(idkatios);
            xmlResponse = mRN.registrarPersonaTCI(p, olCatalogos, url);
            if (xmlResponse.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else
            {
                return BadRequest("Error en peticion para registrar usuario usuario: " + xmlResponse.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }

        /// <summary>
        /// Updates a person through the same empresa_AddPersonaFondo call as CRU_PERSONAS, but
        /// takes the password flag from changePass instead of Clave. When changePass is absent the
        /// flag stays true, so a body without it asks for the password update.
        /// </summary>
        [HttpPost]
        [Route("actualizacionPersona/{idkatios}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult actualizacionPersona([FromUri] string idkatios, [FromBody] JObject jParams)
        {
            RNPersona mRN;
            Personas.Models.Persona p;
            XmlDocument xmlResponse;
            bool actualizarPass = true;

            if(jParams["changePass"] != null)
            {
                actualizarPass = (bool)jParams["changePass"];
            }

            p = jParams["oPersona"].ToObject<Personas.Models.PNatural>();
            if (p.TipoDoc == "3")
            {
                p = jParams["oPersona"].ToObject<Personas.Models.PJuridica>();
            }          
            
            mRN = new RNPersona(idkatios);

            Trace.we7Trace.GetInstance.escribir(1, "actualizacionPersona", "Entro: " + p.NoDoc);
            xmlResponse = mRN.empresa_AddPersonaFondo(p, null, null, actualizarPass);

            if (xmlResponse.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else
            {
                return BadRequest("Error en peticion para registrar usuario usuario: " + xmlResponse.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }

        /// <summary>
        /// Saves a person with the CLIENTE profile and then records uso_CFDI through au_PFacturaE.
        /// The second call runs only after the first answered ERROR "0". If the second call fails,
        /// BadRequest reports it, but this action does nothing to reverse the first save.
        /// </summary>
        [HttpPost]
        [Route("add_persona_valmebex/{idkatios}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult add_persona_valmebex([FromUri] string idkatios, [FromBody] JObject jParams)
        {
            RNPersona mRN;
            Personas.Models.Persona p;
            // TipoDoc is read straight from the JSON token before deserializing, so only one
            // deserialization happens. The PNatural branch turns the token back into text and
            // parses it with DeserializeObject.
            if (jParams["oPersona"]["TipoDoc"].ToString() == "3")
            {
                p = jParams["oPersona"].ToObject<PJuridica>();
            }
            else
            {
                p = Newtonsoft.Json.JsonConvert.DeserializeObject<PNatural>(jParams["oPersona"].ToString());
            }
                
            
            mRN = new RNPersona(idkatios);
            XmlDocument xmlResponse;
            // uso_CFDI is required, and a missing field throws before anything is saved. Setting
            // NOMBREPERFIL needs p.UsuarioSistema to be non-null after deserialization.
            String uso_CFDI = jParams["uso_CFDI"].ToString();
            p.UsuarioSistema.NOMBREPERFIL = "CLIENTE";
            Trace.we7Trace.GetInstance.escribir(1, "add_persona_valmebex", "Entro: " + p.NoDoc);
            xmlResponse = mRN.empresa_AddPersonaFondo(p, null, null, true);

            if (xmlResponse.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                xmlResponse = mRN.au_PFacturaE(p, uso_CFDI);
                if (xmlResponse.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                {
                    return Ok();
                } else
                {
                    return BadRequest("Error en peticion para registrar usuario: " + xmlResponse.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                }
                
            }
            else
            {
                return BadRequest("Error en peticion para registrar usuario: " + xmlResponse.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }



        /// <summary>
        /// Updates the profile of a natural person. The body is always read as PNatural, whatever
        /// its TipoDoc. olCatalogos is optional and falls back to an empty list, while sUrl is
        /// required.
        /// </summary>
        [HttpPost]
        [Route("upd_MiPerfil/{idkatios}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult upd_MiPerfil([FromUri] string idkatios, [FromBody] JObject jParams)
        {
            RNPersona mRN;
            PNatural p;
            string url;
            XmlDocument xmlResponse;
            List<Personas.Models.TCI.Catalogos> olCatalogos = new List<Personas.Models.TCI.Catalogos>();
            
            p = jParams["oPersona"].ToObject<PNatural>();
            url = ((string)jParams["sUrl"]).ToString();
            if (jParams["olCatalogos"] != null)
                olCatalogos = jParams["olCatalogos"].ToObject<List<Personas.Models.TCI.Catalogos>>();


            mRN = new RNPersona(idkatios);
            xmlResponse = mRN.upd_MiPerfil(p, olCatalogos, url);

            if (xmlResponse.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else
            {
                return BadRequest("Error en peticion para registrar usuario usuario: " + xmlResponse.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }

        #endregion
        #region registrarCuenta
        /// <summary>
        /// Adds an account bound from the body and returns the PCuenta from addCuenta as JSON text.
        /// No success check is made, so the caller must inspect the returned object.
        /// </summary>
        [HttpPost]
        [Route("registrarCuenta/{idkatios}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string registrarCuenta([FromUri] string idkatios, [FromBody] PCuenta oCuenta)
        {
            RNPersona mRN = new RNPersona(idkatios);

            PCuenta oPCuenta = mRN.addCuenta(oCuenta);

            var serializer = new JavaScriptSerializer();
            return serializer.Serialize(oPCuenta);
        }

        /// <summary>
        /// Reads the account from the pCuenta field, and a non-null PCIdCuenta on the returned
        /// object marks success. On success the JavaScriptSerializer text is parsed back into a
        /// JObject so Ok writes a JSON object. On failure the same text is sent as the BadRequest
        /// message.
        /// </summary>
        [HttpPost]
        [Route("registrarCuentaV2/{idkatios}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult registrarCuentaV2([FromUri] string idkatios, [FromBody] JObject oCuenta)
        {
            RNPersona mRN = new RNPersona(idkatios);

            PCuenta oPCuenta = mRN.addCuenta(oCuenta["pCuenta"].ToObject<Personas.Models.PCuenta>());

            var serializer = new JavaScriptSerializer();
            var json = serializer.Serialize(oPCuenta);
            if (oPCuenta.PCIdCuenta != null)
                return Ok(JObject.Parse(json));
            return BadRequest(json);
        }
        #endregion
        #region delPCuenta
        /// <summary>
        /// Deletes the accounts listed in pCuentas, which must be a JSON array or the cast throws.
        /// On failure the whole returned JObject, not just its Error value, is written as the
        /// message text.
        /// </summary>
        [HttpPost]
        [Route("delCuenta/{sIdkatios}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult delPCuentas([FromUri] string sIdkatios, [FromBody] JObject jCuentas)
        {
            RNPersona mRN = new RNPersona(sIdkatios);
            JObject jPCuenta = mRN.delPCuenta((JArray)jCuentas["pCuentas"]);
            if (jPCuenta["Error"] == null)
                return Ok(jPCuenta);
            return BadRequest(jPCuenta.ToString());
        }
        #endregion

        #region addPContacto
        /// <summary>
        /// Adds or updates a contact entry and returns the business XML serialized with
        /// JsonConvert. delPContacto calls the same auPContacto with true as the second argument,
        /// so that flag is what separates the two routes.
        /// </summary>
        [HttpPost]
        [Route("addPContacto/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string addPContacto([FromUri] string sIdLorrinix, [FromBody] PContacto oPContacto)
        {
            RNPersona mRN;
            XmlDocument xRes = new XmlDocument();
            
            mRN = new RNPersona(sIdLorrinix);            
            xRes = mRN.auPContacto(oPContacto, false);

            return JsonConvert.SerializeXmlNode(xRes);
            
        }
        #endregion
        #region addPContactoEmail
        /// <summary>
        /// Passes the raw body to addPContactoEmail and returns the XML answer as JSON text, with
        /// no error mapping.
        /// </summary>
        [HttpPost]
        [Route("addPContactoEmail/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string addPContactoEmail([FromUri] string sIdLorrinix, [FromBody] JObject data)
        {
            RNPersona mRN;
            XmlDocument xRes = new XmlDocument();

            mRN = new RNPersona(sIdLorrinix);
            xRes = mRN.addPContactoEmail(data);

            return JsonConvert.SerializeXmlNode(xRes);

        }
        #endregion
        #region addPDirecciones
        /// <summary>
        /// Adds an address bound from the body and returns the business XML as JSON text. Any error
        /// reaches the caller only inside that text.
        /// </summary>
        [HttpPost]
        [Route("addPDirecciones/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string addPDirecciones([FromUri] string sIdLorrinix, [FromBody] PDirecciones pDirecciones)
        {
            RNPersona mRN;
            XmlDocument xRes = new XmlDocument();

            mRN = new RNPersona(sIdLorrinix);            
            xRes = mRN.addPDirecciones(pDirecciones);            
            return JsonConvert.SerializeXmlNode(xRes);
            
        }
        #endregion
        #region delPContacto
        /// <summary>
        /// Takes the same body and returns the same response shape as addPContacto; the only
        /// difference in the call is the true flag.
        /// </summary>
        [HttpPost]
        [Route("delPContacto/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string delPContacto([FromUri] string sIdLorrinix, [FromBody] PContacto oPContacto)
        {
            RNPersona mRN;
            XmlDocument xRes = new XmlDocument();
            
            mRN = new RNPersona(sIdLorrinix);
            
            xRes = mRN.auPContacto(oPContacto, true);

            return JsonConvert.SerializeXmlNode(xRes);
        }
        #endregion
        #region delPDireccion
        /// <summary>
        /// sIdLorrinix has no FromUri attribute, but Web API still binds it from the URI because it
        /// is a simple type named in the route template. An Error key in the returned JObject
        /// becomes BadRequest.
        /// </summary>
        [HttpPost]
        [Route("delPDireccion/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult delPDireccion(string sIdLorrinix, [FromBody] PDirecciones pDireccion)
        {
            RNPersona mRN = new RNPersona(sIdLorrinix);
            JObject jret = new JObject();
            jret = mRN.delPDireccion(pDireccion);

            if (jret["Error"] != null)
            {
                return BadRequest(jret["Error"].ToString());
            }
            return Ok(jret);
        }
        #endregion
        #region GetPNGeneralSimple

        /// <summary>
        /// Returns the natural person for the route's type and number; the business call takes
        /// number, then type. A null result is returned as is, with no error mapping, unlike
        /// getPNGeneralSimple below.
        /// </summary>
        [HttpGet]
        [Route("GetPNGeneralSimple/{IdLorrinix}/{TDoc}/{NDoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public PNatural GetPNGeneralSimple(string IdLorrinix, string TDoc, string NDoc)
        {
            RNPersona mRN = new RNPersona(IdLorrinix);
            return mRN.GetPNGeneralSimple(NDoc, TDoc);
        }

        /// <summary>
        /// Works like GetPNGeneralSimple, but TDoc and NDoc come from request parameters, and a
        /// null person becomes an empty BadRequest. Route matching ignores case, so this route and
        /// GetPNGeneralSimple are told apart by their segment count.
        /// </summary>
        [HttpGet]
        [Route("getPNGeneralSimple/{IdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getPNGeneralSimple(string IdLorrinix)
        {
            RNPersona mRN = new RNPersona(IdLorrinix);
            HttpRequest request = HttpContext.Current.Request;
            string TDoc = request.Params["TDoc"].ToString();
            string NDoc = request.Params["NDoc"].ToString();
            PNatural p = mRN.GetPNGeneralSimple(NDoc, TDoc);
            if (p == null)
            {
                return BadRequest();
            }
            return Ok(p);
        }

        #endregion

        #region busquedaPersonaByIdTerceo
        /// <summary>
        /// Finds a person by the idTercero request parameter; a null result becomes an empty
        /// BadRequest.
        /// </summary>
        [HttpGet]
        [Route("busquedaPersonaByIdTerceo/{IdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult busquedaPersonaByIdTerceo(string IdLorrinix)
        {
            RNPersona mRN = new RNPersona(IdLorrinix);
            HttpRequest request = HttpContext.Current.Request;
            string idTercero = request.Params["idTercero"].ToString();
            Persona p = mRN.busquedaPersonaByIdTerceo(idTercero);
            if (p == null)
            {
                return BadRequest();
            }
            return Ok(p);
        }
        #endregion

        #region Referencias

        #region getPerReferencias
        /// <summary>
        /// Returns one person's references filtered by sBusqueda as JSON text via convertToJson.
        /// Here the business call takes type before number, the same order as the route.
        /// </summary>
        [HttpGet]
        [Route("getPerReferencias/{sIdLorrinix}/{sTdoc}/{sNDoc}/{sBusqueda}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getPerReferencias(string sIdLorrinix, string sTdoc, string sNDoc, string sBusqueda)
        {
            RNPersona mRN;
            XmlDocument xDoc = new XmlDocument();
            ConvertJson mConvert = new ConvertJson();

            mRN = new RNPersona(sIdLorrinix);
            xDoc = mRN.getPerReferencias(sTdoc, sNDoc, sBusqueda);
            return mConvert.convertToJson(xDoc);
        }
        #endregion

        #region UpdPNGeneral
        /// <summary>
        /// Updates the general data of a natural person and always returns an empty string, so the
        /// response does not report how the update went.
        /// </summary>
        [HttpPost]
        [Route("UpdPNGeneral/{idkatios}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string UpdPNGeneral([FromUri] string idkatios, [FromBody] PNatural data)
        {
            RNPersona mRN = new RNPersona(idkatios);
            mRN.UpdPNGeneral(data);
            return "";
        }
        #endregion

        #region auReferencia
        /// <summary>
        /// Saves a reference with false as the second argument and returns the Referencia produced
        /// by auReferencia.
        /// </summary>
        [HttpPost]
        [Route("auReferencia/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public Referencia auReferencia([FromUri] string sIdLorrinix, [FromBody] Referencia oReferencia)
        {
            RNPersona mRN;
            Referencia oRef = new Referencia();
            XmlDocument xRes = new XmlDocument();

            mRN = new RNPersona(sIdLorrinix);
            oRef = mRN.auReferencia(oReferencia, false);

            return oRef;
        }
        #endregion
        #endregion


        #region Personas Juridicas

        /// <summary>
        /// Returns the juridical person for the route values. GetPJGeneral_Simple takes type before
        /// number, the reverse of GetPNGeneralSimple.
        /// </summary>
        [HttpGet]
        [Route("PJuridica/{idLorrinix}/{tDoc}/{nDoc}")]
        public PJuridica Get_PJGeneralSimple([FromUri]string idLorrinix, [FromUri]string tDoc, [FromUri]string nDoc)
        {
            RNPersona mRN = new RNPersona(idLorrinix);

            return mRN.GetPJGeneral_Simple(tDoc, nDoc);
        }

        /// <summary>
        /// Works like Get_PJGeneralSimple but reads TDoc and NDoc from request parameters and maps
        /// a null result to an empty BadRequest.
        /// </summary>
        [HttpGet]
        [Route("getPJuridicaSimple/{IdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getPJuridicaSimple(string IdLorrinix)
        {
            RNPersona mRN = new RNPersona(IdLorrinix);
            HttpRequest request = HttpContext.Current.Request;
            string TDoc = request.Params["TDoc"].ToString();
            string NDoc = request.Params["NDoc"].ToString();
            PJuridica p = mRN.GetPJGeneral_Simple(TDoc, NDoc);
            if (p == null)
            {
                return BadRequest();
            }
            return Ok(p);
        }

        /// <summary>
        /// Updates a juridical person. The business layer is chosen by the IdKatios inside the
        /// body, not by the URL. A false result gives an empty BadRequest. Any exception, including
        /// one caused by a missing body, is returned as its message.
        /// </summary>
        [HttpPut]
        [Route("PJuridica")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult Put_UpdatePJuridica([FromBody]PJuridica p)
        {
            try
            {
                RNPersona mRN = new RNPersona(p.IdKatios);
                bool ret = mRN.UpdatePJGeneral_Simple(p);
                if (ret)
                {
                    return Ok();
                }
                return BadRequest();
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        #endregion

        #region Plantillas
        /// <summary>
        /// Resends notifications for the one contact in oPContacto or, when that field is absent,
        /// for the list in olPContactos; sNombre is required. The business call answers with a
        /// string: "0" means success, and any other text becomes the BadRequest message.
        /// </summary>
        [HttpPost]
        [Route("reenviarNotificacion/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult reenviarNotificacion([FromUri] string sIdLorrinix, [FromBody] JObject jParams)
        {
            RNPersona mRN;
            string sRes = "";
            string nombre = "";

            mRN = new RNPersona(sIdLorrinix);
            nombre = ((string)jParams["sNombre"]).ToString();
            if (jParams["oPContacto"] != null)
            {
                PContacto pContacto = jParams["oPContacto"].ToObject<PContacto>();
                sRes = mRN.reenviarNotificacion(pContacto, nombre);
            }
            else
            {
                List<PContacto> lPContactos = jParams["olPContactos"].ToObject<List<PContacto>>();
                sRes = mRN.reenviarNotificacion(lPContactos, nombre);
            }
            if (sRes == "0")
            {
                return Ok();
            }
            else
            {
                return BadRequest(sRes);
            }
        }
        #endregion
        #region validarCamposPersonas
        /// <summary>
        /// Validates a list of field checks bound from the body, passing the literal text
        /// "IdLorrinix" as the second argument. A failure message joins ERROR and DESCRIPCION with
        /// "{" between them, so ERROR "5" and DESCRIPCION "x" give "5{x".
        /// </summary>
        [HttpPost]
        [Route("validarCamposPersonas/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult validarCamposPersonas([FromUri] string sIdLorrinix, [FromBody] List<Personas.Models.Registro.CMPVRFPersona> oCMPVRFPersonaList)
        {
            RNPersona mRN;
            XmlDocument xRes;
            string errorCode = "";

            mRN = new RNPersona(sIdLorrinix);
            xRes = mRN.validarCamposPersonas(oCMPVRFPersonaList, "IdLorrinix", ref errorCode);

            if (xRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else
            {
                return BadRequest(xRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText + "{" + xRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }


        }
        #endregion

        #region asignarRol
        /// <summary>
        /// Assigns role IdRol to the person given by Ndoc and Tdoc; all three are read from the
        /// body and required. Errors use the same ERROR{DESCRIPCION message form as
        /// validarCamposPersonas.
        /// </summary>
        [HttpPost]
        [Route("asignarRol/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult asignarRol([FromUri] string sIdLorrinix, [FromBody] JObject json)
        {
            RNPersona mRN;
            XmlDocument xRes;
            string Ndoc = ((string)json["Ndoc"]).ToString();
            string Tdoc = ((string)json["Tdoc"]).ToString();
            string IdRol = ((string)json["IdRol"]).ToString();

            mRN = new RNPersona(sIdLorrinix);
            xRes = mRN.asignarRol(Ndoc, Tdoc, IdRol);

            if (xRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else
            {
                return BadRequest(xRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText + "{" + xRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }


        }

        #endregion

        #region Ubicaciones

        /// <summary>
        /// Returns the detail JObject for location idUbicacion, or BadRequest with its Error value.
        /// </summary>
        [HttpGet]
        [Route("getCompanyDetail/{sIdLorrinix}/{idUbicacion}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getCompanyDetail([FromUri] string sIdLorrinix, [FromUri] string idUbicacion)
        {
            RNPersona mRN = new RNPersona(sIdLorrinix);
            JObject jret = mRN.CompanyDetail(idUbicacion);

            if (jret["Error"] == null)
            {
                return Ok(jret);
            }
            else
            {
                return BadRequest(jret["Error"].ToString());
            }
        }

        /// <summary>
        /// Lists the locations for the NDoc request parameter and maps an Error key in the JObject
        /// to BadRequest.
        /// </summary>
        [HttpGet]
        [Route("getUbicsByNdoc/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult getUbicsByNdoc([FromUri] string sIdLorrinix)
        {
            RNPersona mRN;
            JObject jret;

            HttpRequest request = HttpContext.Current.Request;
            string NDoc = request.Params["NDoc"].ToString();
            
            mRN = new RNPersona(sIdLorrinix);
            jret = mRN.getUbicByNdoc(NDoc);

            if (jret["Error"] == null)
            {
                return Ok(jret);
            }
            else
            {
                return BadRequest(jret["Error"].ToString());
            }
        }

        #endregion
        /// <summary>
        /// Creates a company as a PJuridica with document type "3", city and address contact
        /// entries and the CLIENTE profile, then rebuilds its locations. The steps run in order,
        /// and a failure at any step returns at once. First the company is saved, then deleteUbics
        /// runs for its number. Finally one location is added per element of Datos_Punto_de_Venta,
        /// or a single default location when that array is empty. Work done by earlier steps stays
        /// in place when a later step fails.
        /// </summary>
        [HttpPost]
        [Route("crearEmpresa/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult crearEmpresaYUbicsHijas([FromUri] string sIdLorrinix, [FromBody] JObject jParams)
        {
            RNPersona mRN;
            Personas.Models.Persona p;
            XmlDocument xmlResponse;
            Ubicacion objUbic;

            // The city and address entries share these fixed values and differ only in the Tipo,
            // Nombre and Valor1 set further down. Both use IdEmpresa as NDoc.
            PContacto obj_ciudad = new PContacto();
            PContacto obj_direccion = new PContacto();
            int idUbic = 0;

            obj_ciudad.Principal = "1";
            obj_ciudad.TDoc = "3";
            obj_ciudad.NDoc = ((string)jParams["IdEmpresa"]).ToString();
            obj_ciudad.Pais = "CO";
            obj_ciudad.CodArea = "0";
            obj_ciudad.IdContacto = 1;
            obj_ciudad.Verificacion = "0";

            obj_direccion.Principal = "1";
            obj_direccion.TDoc = "3";
            obj_direccion.NDoc = ((string)jParams["IdEmpresa"]).ToString();
            obj_direccion.Pais = "CO";
            obj_direccion.CodArea = "0";
            obj_direccion.IdContacto = 1;
            obj_direccion.Verificacion = "0";

            // The constructor receives "3", IdEmpresa, RazonSocial, Contacto_Celular,
            // Contacto_Mail and two empty strings. Each of those body fields must exist, since
            // ToString on a missing token throws.
            p = new PJuridica("3", jParams["IdEmpresa"].ToString(), jParams["RazonSocial"].ToString(), jParams["Contacto_Celular"].ToString(),
                    jParams["Contacto_Mail"].ToString(), "", "");

            mRN = new RNPersona(sIdLorrinix);            
            // Setting NOMBREPERFIL needs the new PJuridica to have a non-null UsuarioSistema right
            // after construction.
            p.UsuarioSistema.NOMBREPERFIL = "CLIENTE";
            obj_ciudad.Tipo = "CIUDAD";
            obj_ciudad.Nombre = "Ciudad";
            obj_ciudad.Valor1 = jParams["Ciudad"].ToString();
            p.PContactoList.Add(obj_ciudad);
            obj_direccion.Tipo = "DIRECCION";
            obj_direccion.Nombre = "Direccion";
            obj_direccion.Valor1 = jParams["Direccion"].ToString();
            p.PContactoList.Add(obj_direccion);
            // KeyMail carries the Cupo_Total value into empresa_AddPersonaFondo, and the save also
            // asks for a password update.
            p.KeyMail = jParams["Cupo_Total"].ToString();
            xmlResponse = mRN.empresa_AddPersonaFondo(p, null, null, true);

            if (xmlResponse.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                // deleteUbics runs for the company number before any location is added. Only a
                // return value of 0 lets the location step run; any other value aborts with a
                // fixed message.
                long delResponse = mRN.deleteUbics(obj_ciudad.NDoc);
                if (delResponse == 0)
                {
                    // Datos_Punto_de_Venta must be present, since Count on a missing token fails.
                    // An empty array takes the single default location branch.
                    if (jParams["Datos_Punto_de_Venta"].Count() > 0)
                    {
                        foreach (JToken location in jParams["Datos_Punto_de_Venta"])
                        {
                            // A new id is requested from getMaxIdUbicacion for each location. That
                            // id is then used for the Ubicacion and its three additional entries,
                            // so the call must come before those objects are built.
                            idUbic = mRN.getMaxIdUbicacion();
                            objUbic = new Ubicacion(sIdLorrinix, idUbic.ToString(), ((string)location["Nombre_Punto"]).ToString(), "1", "3", jParams["IdEmpresa"].ToString(), "1", jParams["IdEmpresa"].ToString());
                            // The configuration is JSON text built by concatenation, so a
                            // Cupo_parcial of "500" produces { "CupoParcial" : "500" }.
                            objUbic.GsJConfiguracion = "{ \"CupoParcial\" : \"" + ((string)location["Cupo_parcial"]).ToString() + "\" }";
                            objUbic.UbiAdicionalesList.Add(new UbiAdicionales(sIdLorrinix, idUbic.ToString(), "Dirección", ((string)location["Direccion"]).ToString()));
                            objUbic.UbiAdicionalesList.Add(new UbiAdicionales(sIdLorrinix, idUbic.ToString(), "Ciudad", ((string)location["Ciudad"]).ToString()));
                            objUbic.UbiAdicionalesList.Add(new UbiAdicionales(sIdLorrinix, idUbic.ToString(), "Celular", ((string)location["Celular"]).ToString()));

                            xmlResponse = mRN.AddUbicacionCompleta(objUbic);

                            // The first location whose save does not answer "0" stops the loop,
                            // and locations saved before it remain.
                            if (xmlResponse.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                            {
                                return BadRequest("Error en peticion para registrar empresa: " + xmlResponse.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                            }
                        }
                    }
                    else
                    {
                        idUbic = mRN.getMaxIdUbicacion();
                        objUbic = new Ubicacion(sIdLorrinix, idUbic.ToString(), "Ubicacion Principal", "1", "3", jParams["IdEmpresa"].ToString(), "1", jParams["IdEmpresa"].ToString());
                        // With no points of sale, the location is named Ubicacion Principal and
                        // its CupoParcial is the literal text " 0 ", spaces included.
                        objUbic.GsJConfiguracion = "{ \"CupoParcial\" : \" 0 \" }";
                        objUbic.UbiAdicionalesList.Add(new UbiAdicionales(sIdLorrinix, idUbic.ToString(), "Dirección", ((string)jParams["Direccion"]).ToString()));
                        objUbic.UbiAdicionalesList.Add(new UbiAdicionales(sIdLorrinix, idUbic.ToString(), "Ciudad", ((string)jParams["Ciudad"]).ToString()));
                        // Celular is optional at the top level. When it is absent, the ?? falls
                        // back to Contacto_Celular, the number already given to the company.
                        objUbic.UbiAdicionalesList.Add(new UbiAdicionales(sIdLorrinix, idUbic.ToString(), "Celular", ((string)jParams["Celular"] ?? (string)jParams["Contacto_Celular"]).ToString()));

                        xmlResponse = mRN.AddUbicacionCompleta(objUbic);                        
                        if (xmlResponse.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                        {
                            return BadRequest("Error en peticion para registrar empresa: " + xmlResponse.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                        }
                    }
                    // Both branches return BadRequest on any failed save, so this check reads the
                    // response of the last location saved.
                    if (xmlResponse.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                    {
                        return Ok();
                    } else
                    {
                        return BadRequest("Error en peticion para registrar empresa: " + xmlResponse.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                    }
                }
                else
                {
                    return BadRequest("Error en peticion para registrar empresa: Fallo eliminar ubicaciones");
                }
            }
            else
            {
                return BadRequest("Error en peticion para registrar empresa: " + xmlResponse.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }
        #region personas_RecuperarContrasenaGeneracion
        /// <summary>
        /// Starts password recovery for sEmail. apl_celular is optional, and the send-by-phone flag
        /// defaults to true. The DESCRIPCION text is returned on success and on failure alike.
        /// </summary>
        [HttpPost]
        [Route("personas_RecuperarContrasenaGeneracion/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult personas_RecuperarContrasenaGeneracion([FromUri]string sIdLorrinix, [FromBody] JObject oDataSend)
        {
            RNPersona mRN;
            XmlDocument xRes;
            string sRes = "";

            string sEmail = ((string)oDataSend["sEmail"]).ToString();
            bool enviarPorCelular = true;
            if (oDataSend["apl_celular"] != null)
            {
                // bool.TryParse sets the flag to false when the text is not a boolean. So "true"
                // keeps true, "False" gives false, and "1" also gives false.
                bool.TryParse(((string)oDataSend["apl_celular"]).ToString(), out enviarPorCelular);
            }
            mRN = new RNPersona(sIdLorrinix);
            xRes = mRN.personas_RecuperarContrasenaGeneracion(sEmail, enviarPorCelular);

            if (xRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok(xRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return BadRequest(xRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }

        }
        #endregion
        #region personas_RecuperarContrasenaValidacion
        /// <summary>
        /// Checks a recovery code for sEmail, with the code taken from the route and the email from
        /// the body.
        /// </summary>
        [HttpPost]
        [Route("personas_RecuperarContrasenaValidacion/{sIdLorrinix}/{sCodigo}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult personas_RecuperarContrasenaValidacion([FromUri]string sIdLorrinix, [FromUri]string sCodigo, [FromBody] JObject oDataSend)
        {
            RNPersona mRN;
            XmlDocument xRes;
            string sRes = "";

            string sEmail = ((string)oDataSend["sEmail"]).ToString();
            // The code is padded to at least four digits: "42" becomes "0042", "0042" stays
            // "0042", and "12345" stays "12345" because the format pads but never cuts.
            // Non-numeric text throws FormatException before the business layer is called.
            sCodigo = Convert.ToInt32(sCodigo).ToString("0000");

            mRN = new RNPersona(sIdLorrinix);
            xRes = mRN.personas_RecuperarContrasenaValidacion(sEmail, sCodigo);

            if (xRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok(xRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return BadRequest(xRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }

        }
        #endregion
        #region personas_RCCambiarContraseña
        /// <summary>
        /// Sets the new key sNewKey after recovery, using the email and code sent in the body.
        /// </summary>
        [HttpPost]
        [Route("personas_RCCambiarContraseña/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult personas_RCCambiarContraseña([FromUri]string sIdLorrinix, [FromBody] JObject oDataSend)
        {
            RNPersona mRN;
            XmlDocument xRes;
            string sRes = "";

            string sEmail = ((string)oDataSend["sEmail"]).ToString();
            string sNewKey = ((string)oDataSend["sNewKey"]).ToString();
            // The code token goes through Convert.ToInt32, so a JSON number 42 and a string "42"
            // both become "0042". A missing sCodigo gives a null token, which Convert.ToInt32
            // turns into 0 and so "0000".
            string sCodigo = Convert.ToInt32(oDataSend["sCodigo"]).ToString("0000");

            mRN = new RNPersona(sIdLorrinix);
            xRes = mRN.personas_RCCambiarContraseña(sNewKey, sEmail, sCodigo);

            if (xRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok(xRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return BadRequest(xRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }
        #endregion
        #region cambiarContrasena
        /// <summary>
        /// Changes a password given the current one. TDoc, NDoc, Pass and NewPass must all be in
        /// the body, and they go to cambiarContrasena in that order.
        /// </summary>
        [HttpPost]
        [Route("cambiarContrasena/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult cambiarContrasena([FromUri]string sIdLorrinix, [FromBody] JObject jParams)
        {
            RNPersona mRN;
            XmlDocument xRes;

            string TDoc = ((string)jParams["TDoc"]).ToString();
            string NDoc = ((string)jParams["NDoc"]).ToString();
            string Pass = ((string)jParams["Pass"]).ToString();
            string NewPass = ((string)jParams["NewPass"]).ToString();

            mRN = new RNPersona(sIdLorrinix);
            xRes = mRN.cambiarContrasena(TDoc, NDoc, Pass, NewPass);

            if (xRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok(xRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return BadRequest(xRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }
        #endregion
        #region addReferenciasDesdeContactos

        /// <summary>
        /// Creates references for the person in the route from a list of mobile contacts bound from
        /// the body. Trace entries are written on entry and on each exit path, and the error trace
        /// includes DESCRIPCION.
        /// </summary>
        [HttpPost]
        [Route("addReferenciasDesdeContactos/{sIdLorrinix}/{sTDoc}/{sNDoc}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult addReferenciasDesdeContactos([FromUri] string sIdLorrinix, [FromUri] string sTDoc, [FromUri] string sNDoc, [FromBody] List<ContactoMobile> olContactoMobile)
        {
            RNPersona mRN = new RNPersona(sIdLorrinix);
            Trace.we7Trace.GetInstance.escribir(1, "addReferenciasDesdeContactos", "Entró");
            XmlDocument xRes = mRN.addReferenciasDesdeContactos(olContactoMobile, sTDoc, sNDoc);
            
            if (xRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                Trace.we7Trace.GetInstance.escribir(1, "addReferenciasDesdeContactos", "Salió OK");
                return Ok();
            }

            Trace.we7Trace.GetInstance.escribir(1, "addReferenciasDesdeContactos", "Salió Error: " + xRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            return BadRequest(xRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
        }


        #endregion

        #region Busqueda Personas

        /// <summary>
        /// Takes the search text and identifier from the route, with the search text first, and
        /// fixes the getPersonasCTA flag to false. A null document gives an empty BadRequest.
        /// Otherwise the text from convertToJson goes inside Ok, so the client receives it as a
        /// JSON string.
        /// </summary>
        [HttpGet]
        [Route("getBusquedaPersona/{sBusqueda}/{idLorrinix}")]
        public IHttpActionResult getBusquedaPersona([FromUri] string sBusqueda, [FromUri] string idLorrinix)
        {
            RNPersona mRN = new RNPersona(idLorrinix);
            XmlDocument xDoc;
            ConvertJson mConvert = new ConvertJson();

            xDoc = mRN.getPersonasCTA(sBusqueda, idLorrinix, "", false);
            if (xDoc != null)
            {
                string json = mConvert.convertToJson(xDoc);

                return Ok(json);
            }
            else
            {
                return BadRequest();
            }
        }
        #endregion

        /// <summary>
        /// Returns the name found for the RFC request parameter, or an empty BadRequest when the
        /// business call returns null.
        /// </summary>
        [HttpGet]
        [Route("get_nombre_persona_RFC/{IdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult get_nombre_persona_RFC(string IdLorrinix)
        {
            RNPersona mRN = new RNPersona(IdLorrinix);
            HttpRequest request = HttpContext.Current.Request;
            string RFC = request.Params["RFC"].ToString();
           
            string res = mRN.get_nombre_persona_RFC(RFC);
            if (res == null)
            {
                return BadRequest();
            }
            return Ok(res);
        }

        #region registrarColonia
        /// <summary>
        /// Registers sColonia with sCodPostal, both required in the body, and answers with
        /// DESCRIPCION on success and on failure alike.
        /// </summary>
        [HttpPost]
        [Route("registrarColonia/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult registrarColonia([FromUri]string sIdLorrinix, [FromBody] JObject oDataSend)
        {
            RNPersona mRN;
            XmlDocument xRes;
            string sRes = "";
            string sColonia = ((string)oDataSend["sColonia"]).ToString();
            string sCodPostal = ((string)oDataSend["sCodPostal"]).ToString();

            mRN = new RNPersona(sIdLorrinix);
            xRes = mRN.registrarColonia(sColonia, sCodPostal);

            if (xRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok(xRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return BadRequest(xRes.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }
        #endregion

        #region usuario
        /// <summary>
        /// Saves the person in the persona field, always read as PNatural, through AUPersona. An
        /// Error key in the answer becomes BadRequest; otherwise the whole JObject is returned.
        /// </summary>
        [HttpPost]
        [Route("usuario/{sIdLorrinix}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult setUsuarioSistema([FromUri] string sIdLorrinix, [FromBody] JObject jData)
        {
            PNatural p = jData["persona"].ToObject<PNatural>();
            RNPersona mRN = new RNPersona(sIdLorrinix);
            JObject jret = new JObject();
            jret = mRN.AUPersona(p);

            if (jret["Error"] == null)
                return Ok(jret);
            return BadRequest(jret["Error"].ToString());            
        }
        #endregion
    }
}
