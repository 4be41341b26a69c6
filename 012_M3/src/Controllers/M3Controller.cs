/*
 * Exposes an ASP.NET Web API surface under the "M3" route prefix. A typical action takes a tenant
 * id from the route or query, builds a business object for that tenant, calls one method on it,
 * and turns the returned XmlDocument or JObject into an HTTP result. XML replies carry
 * /RESPUESTA/ERROR and /RESPUESTA/DESCRIPCION: some actions treat ERROR "0" as success, others
 * treat the mere absence of ERROR as success, and DESCRIPCION becomes the BadRequest text. JObject
 * replies signal failure through an "Error" property. The payment-notification actions serialize
 * on two static locks and log their exceptions through the trace writer.
 */
namespace M3.Controllers
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Net;
    using System.Net.Http;
    using System.Web.Http;
    using System.Xml;
    using System.Web;
    using M3.Negocio;
    using M3.Models.Registro;
    using System.Web.Script.Services;
    using WE8Generales;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using System.Threading;
    using M3.Negocio.Acciones.Fidelizacion;
    using M3.Models.Acciones.Fidelizacion;
    using System.Data.SqlClient;
    using M3.Negocio.Acciones.Cupones;
    using M3.Models.Cupones;
    using M3.Negocio.FE;
    using M3.Negocio.Integraciones;
    using System.Net.Http.Headers;
    using IntegracionLantelio.Negocio;
    using IMIT;


    [RoutePrefix("M3")]
    public class M3Controller : ApiController
    {
        /// <summary>
        /// Process-wide lock shared by every request. ValidacionPagoMP holds it for its whole
        /// lookup-and-process body, so within one worker process only one such notification is
        /// handled at a time.
        /// </summary>
        public static readonly object LockObject = new object();
        /// <summary>
        /// Second process-wide lock, shared by ValidacionPagoT2 and procesarPagoCompletado. Those
        /// two serialize with each other, which keeps the read-then-rewrite of the per-payment XML
        /// file consistent. They do not serialize with ValidacionPagoMP, which locks LockObject
        /// instead.
        /// </summary>
        public static readonly object LockObjectPayPal = new object();

        /// <summary>
        /// Requires an idProceso query parameter in addition to the tenant id in the route, because
        /// the ToString call needs a non-null value. The business reply is inspected for a PRESTAMO
        /// node before any error handling.
        /// </summary>
        [HttpGet]
        [Route("getM3ProcesosPorCredito/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getM3ProcesosPorCredito([FromUri] string sIdLorrinix)
        {
            RNM3 _rnM3 = new RNM3(sIdLorrinix, "", "");
            XmlDocument xr;
            ConvertJson _convert = new ConvertJson();

            HttpRequest oRequest = HttpContext.Current.Request;
            string idProceso = oRequest.Params["idProceso"].ToString();
            xr = _rnM3.getM3ProcesosPorCredito(idProceso);

            // Failure is chosen only when the reply lacks a PRESTAMO node and has an ERROR node. A
            // reply with both nodes, or with neither, falls through to the success branch.
            if (object.Equals(null, xr.SelectSingleNode("/RESPUESTA/PRESTAMO")) && xr.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                if ((xr.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null))
                    return BadRequest(xr.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error sin especficar.");
            }
            else
            {
                // ConvertJson returns a string, so the client receives a JSON-encoded string
                // containing the converted document rather than a structured object. get_Registros
                // is the action that parses it into a JObject first.
                return Ok(_convert.convertXMLToJson(xr));

            }
        }

        /// <summary>
        /// Both ids come from the route. The XML reply is mapped onto an M3Procesos model instead
        /// of being returned as converted JSON.
        /// </summary>
        [HttpGet]
        [Route("getM3ProcesoByIdPrestamo/{sIdLorrinix}/{idPrestamo}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getM3ProcesoByIdPrestamo([FromUri] string sIdLorrinix, [FromUri] string idPrestamo)
        {
            RNM3 _rnM3 = new RNM3(sIdLorrinix, "", "");
            XmlDocument xr;

            M3Procesos m3Proceso = new M3Procesos();
            xr = _rnM3.getM3ProcesoByIdPrestamo(idPrestamo);
            // Success needs no ERROR node and at least one /M3P/M3ENC header. An empty M3P
            // document with no error therefore goes to the else branch.
            if (xr.SelectSingleNode("/RESPUESTA/ERROR") == null && xr.SelectNodes("/M3P/M3ENC").Count > 0)
            {
                // cargarDesdeXML returns the populated instance, and that instance replaces the
                // empty one created above.
                m3Proceso = m3Proceso.cargarDesdeXML(xr);
                return Ok(m3Proceso);
            }
            else
            {
                // A lookup that finds nothing and carries no DESCRIPCION still answers 200 with
                // the plain text "Consulta sin registro.". Clients must tell that string apart
                // from a model object.
                if (xr.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                    return BadRequest(xr.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return Ok("Consulta sin registro.");
            }
        }

        /// <summary>
        /// Registers an event for one process. The route puts the user document number before its
        /// type, but RNM3 takes the type first, so the two route values are swapped when passed to
        /// it.
        /// </summary>
        [HttpPost]
        [Route("RegistroEventoM3/{sIdLorrinix}/{sNdocUsuario}/{sTdocUsuario}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult RegistroEventoM3([FromUri] string sIdLorrinix, [FromUri] string sNdocUsuario, [FromUri] string sTdocUsuario, [FromBody] M3Procesos oM3Procesos)
        {
            RNM3 _rnM3 = new RNM3(sIdLorrinix, sTdocUsuario, sNdocUsuario);
            XmlDocument xmlResult;
            ConvertJson _convert = new ConvertJson();
            // Trace lines bracket the business call, so a missing "Salio" entry for an IdM3 shows
            // that RegistroEventoM3 did not return.
            Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3Controller", "Entre " + sIdLorrinix + " " + oM3Procesos.IdM3);
            // Only the body model is supplied here. The remaining arguments are passed as null,
            // false, 0 and an empty string.
            xmlResult = _rnM3.RegistroEventoM3(oM3Procesos, null, false, 0, "");
            Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3Controller", "Salio metodo " + sIdLorrinix + " " + oM3Procesos.IdM3);

            // Unlike the lookup actions, success here means an ERROR node whose text is exactly
            // "0". The ERROR node must exist for InnerText to be read.
            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok(_convert.convertXMLToJson(xmlResult));

            }
            else
            {
                if ((xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null))
                    return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error sin especficar.");
            }


        }

        /// <summary>
        /// idLorrinix has no [FromUri], but Web API binds simple string parameters from the route
        /// by default. The body is bound to M3Procesos and handed to M3_AUListDinamicas with null
        /// for its two other arguments.
        /// </summary>
        [HttpPost]
        [Route("addDinamicas/{idLorrinix}")]
        public IHttpActionResult addDinamicas(string idLorrinix, [FromBody] M3Procesos m3Proceso)
        {
            RNM3 _rnM3 = new RNM3(idLorrinix, "", "");
            XmlDocument xmlResult = new XmlDocument();
            xmlResult = _rnM3.M3_AUListDinamicas(m3Proceso, null, null);



            // On success the XmlDocument itself goes to Ok, so its wire shape depends on the
            // configured formatter. This differs from the actions that run ConvertJson first.
            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                return Ok(xmlResult);
            else
            {
                if ((xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null))
                    return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error sin especficar.");
            }

        }


        /// <summary>
        /// Accepts a whole list of processes in one body and registers them in a single business
        /// call. A success answers 200 with no content.
        /// </summary>
        [HttpPost]
        [Route("RegistroEventoM3OffLine/{sIdLorrinix}/{sNdocUsuario}/{sTdocUsuario}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult RegistroEventoM3OffLine([FromUri] string sIdLorrinix, [FromUri] string sNdocUsuario, [FromUri] string sTdocUsuario, [FromBody] List<M3Procesos> oM3Procesos)
        {
            RNM3 _rnM3 = new RNM3(sIdLorrinix, sTdocUsuario, sNdocUsuario);
            XmlDocument xmlResult = _rnM3.RegistroEventoM3OffLine(oM3Procesos);

            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();

            }
            else
            {
                if ((xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null))
                    return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error sin especficar.");
            }
        }

        /// <summary>
        /// The presence of an ERROR node counts as failure whatever its text, so the business layer
        /// must omit ERROR on success for this action to answer 200.
        /// </summary>
        [HttpGet]
        [Route("get_RegistrosEnProceso/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult get_RegistrosEnProceso([FromUri] string sIdLorrinix)
        {
            RNM3 _rnM3 = new RNM3(sIdLorrinix, "", "");
            XmlDocument xr;
            ConvertJson _convert = new ConvertJson();

            HttpRequest oRequest = HttpContext.Current.Request;
            string idProceso = oRequest.Params["idProceso"].ToString();
            xr = _rnM3.get_RegistrosEnProceso(idProceso);
            if (xr.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                if ((xr.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null))
                    return BadRequest(xr.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error sin especficar.");
            }
            else
            {
                return Ok(_convert.convertXMLToJson(xr));

            }
        }

        /// <summary>
        /// idProceso and estado are read without ToString, so either may be null and is passed to
        /// getM3Procesos as such. The JObject reply is returned unchanged unless it carries an
        /// "Error" property.
        /// </summary>
        [HttpGet]
        [Route("getM3Procesos/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getM3Procesos(string sIdLorrinix)
        {
            RNM3 _rnM3 = new RNM3(sIdLorrinix, "", "");
            JObject oResult = new JObject();
            HttpRequest oRequest = HttpContext.Current.Request;
            string idProceso = oRequest.Params["idProceso"];
            string estado = oRequest.Params["estado"];
            oResult = _rnM3.getM3Procesos(idProceso, estado);

            // JObject replies report failure through an "Error" property, and its value becomes
            // the BadRequest text.
            if (oResult["Error"] != null)
                return BadRequest(oResult["Error"].ToString());

            return Ok(oResult);


        }

        /// <summary>
        /// Same flow as get_RegistrosEnProceso, with idProceso required in the query.
        /// </summary>
        [HttpGet]
        [Route("get_Registros/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult get_Registros([FromUri] string sIdLorrinix)
        {
            RNM3 _rnM3 = new RNM3(sIdLorrinix, "", "");
            XmlDocument xr;
            ConvertJson _convert = new ConvertJson();
            HttpRequest oRequest = HttpContext.Current.Request;
            string idProceso = oRequest.Params["idProceso"].ToString();

            xr = _rnM3.get_Registros(idProceso);

            if (xr.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                if ((xr.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null))
                    return BadRequest(xr.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error sin especficar.");
            }
            else
            {
                // Parses the converted JSON string back into a JObject, so this action returns a
                // structured JSON object instead of a quoted string.
                return Ok(JObject.Parse(_convert.convertXMLToJson(xr)));

            }
        }

        /// <summary>
        /// Has no route parameters. The tenant id, idProceso and Fecha all come from the query
        /// string and are all required. Fecha is passed to the business layer as the raw string.
        /// </summary>
        [HttpGet]
        [Route("getCierresxEmpresa")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getCierresxEmpresa()
        {
            XmlDocument xr;
            ConvertJson _convert = new ConvertJson();

            HttpRequest oRequest = HttpContext.Current.Request;
            string sIdLorrinix = oRequest.Params["idLorrinix"].ToString();
            string idProceso = oRequest.Params["idProceso"].ToString();
            string Fecha = oRequest.Params["Fecha"].ToString();

            RNM3 rnM3 = new RNM3(sIdLorrinix, "", "");

            xr = rnM3.getCierresxEmpresa(idProceso, Fecha);

            if (xr.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                if ((xr.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null))
                    return BadRequest(xr.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error sin especficar.");
            }
            else
            {
                return Ok(_convert.convertXMLToJson(xr));

            }
        }

        /// <summary>
        /// Like getCierresxEmpresa, but filtered by a location. All four query values (idLorrinix,
        /// ubicacion, idProceso, Fecha) are required.
        /// </summary>
        [HttpGet]
        [Route("getCierresxUbicacion")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getCierresxUbicacion()
        {
            XmlDocument xr;
            ConvertJson _convert = new ConvertJson();

            HttpRequest oRequest = HttpContext.Current.Request;
            string idLorrinix = oRequest.Params["idLorrinix"].ToString();
            string ubicacion = oRequest.Params["ubicacion"].ToString();
            string idProceso = oRequest.Params["idProceso"].ToString();
            string Fecha = oRequest.Params["Fecha"].ToString();

            RNM3 _rnM3 = new RNM3(idLorrinix, "", "");

            xr = _rnM3.getCierresxUbicacion(ubicacion, idProceso, Fecha);

            if (xr.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                if ((xr.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null))
                    return BadRequest(xr.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error sin especficar.");
            }
            else
            {
                return Ok(_convert.convertXMLToJson(xr));

            }
        }

        /// <summary>
        /// Needs six query values: the tenant id, location, hub, user and a FechaI/FechaF range.
        /// They are passed as strings, so their format is whatever getTotalesCierreCaja expects.
        /// </summary>
        [HttpGet]
        [Route("getTotalesCierreCaja")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getTotalesCierreCaja()
        {
            XmlDocument xr;
            ConvertJson _convert = new ConvertJson();

            HttpRequest oRequest = HttpContext.Current.Request;
            string idLorrinix = oRequest.Params["idLorrinix"].ToString();
            string ubicacion = oRequest.Params["ubicacion"].ToString();
            string hub = oRequest.Params["hub"].ToString();
            string usuario = oRequest.Params["usuario"].ToString();
            string fechaI = oRequest.Params["FechaI"].ToString();
            string fechaF = oRequest.Params["FechaF"].ToString();

            RNM3 _rnM3 = new RNM3(idLorrinix, "", "");

            xr = _rnM3.getTotalesCierreCaja(ubicacion, hub, usuario, fechaI, fechaF);

            if (xr.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                if ((xr.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null))
                    return BadRequest(xr.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error sin especficar.");
            }
            else
            {
                return Ok(_convert.convertXMLToJson(xr));

            }
        }

        /// <summary>
        /// Business result is a JObject, so this action uses the "Error" property convention
        /// instead of the XML nodes.
        /// </summary>
        [HttpGet]
        [Route("getTotalesCierreOperativo")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getTotalesCierreOperativo()
        {
            JObject xr;
            ConvertJson _convert = new ConvertJson();

            HttpRequest oRequest = HttpContext.Current.Request;
            string idLorrinix = oRequest.Params["idLorrinix"].ToString();
            string ubicacion = oRequest.Params["ubicacion"].ToString();
            string fecha = oRequest.Params["fecha"].ToString();

            RNM3 _rnM3 = new RNM3(idLorrinix, "", "");

            xr = _rnM3.getTotalesCierreOperativo(ubicacion, fecha);

            if (xr["Error"] != null)
            {
                return BadRequest(xr["Error"].ToString());
            }
            else
            {
                return Ok(xr);

            }
        }


        /// <summary>
        /// Same query contract and JObject error convention as getTotalesCierreOperativo, but
        /// totals are grouped by hub.
        /// </summary>
        [HttpGet]
        [Route("getTotalesCierreXHub")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getTotalesCierreXHub()
        {
            JObject xr;
            ConvertJson _convert = new ConvertJson();

            HttpRequest oRequest = HttpContext.Current.Request;
            string idLorrinix = oRequest.Params["idLorrinix"].ToString();
            string ubicacion = oRequest.Params["ubicacion"].ToString();
            string fecha = oRequest.Params["fecha"].ToString();

            RNM3 _rnM3 = new RNM3(idLorrinix, "", "");

            xr = _rnM3.getTotalesCierreXHub(ubicacion, fecha);

            if (xr["Error"] != null)
            {
                return BadRequest(xr["Error"].ToString());
            }
            else
            {
                return Ok(xr);

            }
        }

        /// <summary>
        /// Uses RNM3Maestro, which is built from the tenant id alone, instead of RNM3.
        /// </summary>
        [HttpGet]
        [Route("GetConfigLP/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult GetConfigLP([FromUri] string sIdLorrinix)
        {
            RNM3Maestro _rnM3 = new RNM3Maestro(sIdLorrinix);
            XmlDocument xr;
            ConvertJson _convert = new ConvertJson();

            xr = _rnM3.GetConfigLP();
            if (xr.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                if ((xr.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null))
                    return BadRequest(xr.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error sin especficar.");
            }
            else
            {
                return Ok(_convert.convertXMLToJson(xr));

            }
        }


        /// <summary>
        /// All three values come from the JSON body and are required. On failure the whole
        /// converted reply, not just DESCRIPCION, is returned as the BadRequest body.
        /// </summary>
        [HttpPost]
        [Route("GenerarAutorizacionCuentas")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult GenerarAutorizacionCuentas([FromBody] JObject jParams)
        {
            string idLorrinix = jParams["idLorrinix"].ToString();
            string documento = jParams["Documento"].ToString();
            string tipoCuenta = jParams["TipoCuenta"].ToString();

            ConvertJson _convert = new ConvertJson();

            M3FidelizacionRN fidelizacion = new M3FidelizacionRN(null, idLorrinix);
            XmlDocument xr = fidelizacion.generacionAutorizacionM3Cuentas(documento, tipoCuenta);

            // Any ERROR node counts as failure, so the generation call must leave ERROR out of a
            // successful reply.
            if (xr.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                return BadRequest(_convert.convertXMLToJson(xr));
            }
            else
            {
                return Ok(_convert.convertXMLToJson(xr));
            }
        }

        /// <summary>
        /// Checks a code produced by GenerarAutorizacionCuentas for the same document and account
        /// type. Here the reply must contain ERROR, and only the text "0" passes. A success answers
        /// 200 with no body.
        /// </summary>
        [HttpPost]
        [Route("validacionAutorizacionM3Cuentas")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult validacionAutorizacionM3Cuentas([FromBody] JObject jParams)
        {

            string idLorrinix = jParams["idLorrinix"].ToString();
            string documento = jParams["Documento"].ToString();
            string tipoCuenta = jParams["TipoCuenta"].ToString();
            string codigoAutorizacion = jParams["codigoAutorizacion"].ToString();

            ConvertJson _convert = new ConvertJson();

            M3FidelizacionRN fidelizacion = new M3FidelizacionRN(null, idLorrinix);
            XmlDocument xr = fidelizacion.validacionAutorizacionM3Cuentas(documento, tipoCuenta, codigoAutorizacion);
            if (xr.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
            {
                return BadRequest(_convert.convertXMLToJson(xr));
            }
            else
            {
                return Ok();
            }
        }

        /// <summary>
        /// Validates a loyalty document against an account name, both taken from the query string.
        /// </summary>
        [HttpGet]
        [Route("validate_doc_fidelizacion/{idkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult validate_doc_fidelizacion([FromUri] string idkatios)
        {
            M3FidelizacionRN rn_fidelizacion = new M3FidelizacionRN(null, idkatios);
            XmlDocument xmlResult;
            ConvertJson _convert = new ConvertJson();

            HttpRequest oRequest = HttpContext.Current.Request;
            string documento = oRequest.Params["documento"].ToString();
            string nom_cuenta = oRequest.Params["nom_cuenta"].ToString();


            xmlResult = rn_fidelizacion.validate_doc_fidelizacion(documento, nom_cuenta);
            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                // The backend message is not forwarded. A non-empty DESCRIPCION becomes "Error al
                // validar", and an empty one becomes "Documento inválido". DESCRIPCION is read
                // whenever ERROR exists.
                if (xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText != "")
                    return BadRequest("Error al validar");
                else
                    return BadRequest("Documento inválido");
            }
            else
            {
                return Ok(_convert.convertXMLToJson(xmlResult));

            }
        }

        /// <summary>
        /// Read-only loyalty queries build M3FidelizacionRN with null as the RNM3 argument, while
        /// the balance-changing actions below pass an RNM3 for the same tenant. NDoc, TDoc and
        /// NomCuenta are all required query values.
        /// </summary>
        [HttpGet]
        [Route("getSaldosByNdocAndNomCuenta/{idLorrinix}")]
        public IHttpActionResult getSaldosByNdocAndNomCuenta(string idLorrinix)
        {

            HttpRequest oRequest = HttpContext.Current.Request;
            M3FidelizacionRN fidelizacion = new M3FidelizacionRN(null, idLorrinix);
            JObject saldos = new JObject();
            string NDoc = oRequest.Params["NDoc"].ToString();
            string TDoc = oRequest.Params["TDoc"].ToString();
            string NomCuenta = oRequest.Params["NomCuenta"].ToString();
            saldos = fidelizacion.getSaldosByNdocAndNomCuenta(NDoc, TDoc, NomCuenta);

            if (saldos["Error"] != null)
                return BadRequest(saldos["Error"].ToString());

            return Ok(saldos);

        }

        /// <summary>
        /// Returns the consolidated balance for one account name. It uses the same JObject "Error"
        /// convention.
        /// </summary>
        [HttpGet]
        [Route("getSaldoConsolidadoByTercero/{idLorrinix}")]
        public IHttpActionResult getSaldoConsolidadoByTercero(string idLorrinix)
        {

            HttpRequest oRequest = HttpContext.Current.Request;
            M3FidelizacionRN fidelizacion = new M3FidelizacionRN(null, idLorrinix);
            JObject saldos = new JObject();
            string NomCuenta = oRequest.Params["NomCuenta"].ToString();
            saldos = fidelizacion.getSaldoConsolidadoByTercero(NomCuenta);

            if (saldos["Error"] != null)
                return BadRequest(saldos["Error"].ToString());

            return Ok(saldos);

        }

        /// <summary>
        /// Maps errors the same way as validate_doc_fidelizacion, except that a non-empty
        /// DESCRIPCION yields "Error al consultar".
        /// </summary>
        [HttpGet]
        [Route("m3_get_movimientos_fidelizacion/{idkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult m3_get_movimientos_fidelizacion([FromUri] string idkatios)
        {
            M3FidelizacionRN rn_fidelizacion = new M3FidelizacionRN(null, idkatios);
            XmlDocument xmlResult;
            ConvertJson _convert = new ConvertJson();

            HttpRequest oRequest = HttpContext.Current.Request;
            string documento = oRequest.Params["documento"].ToString();
            string NomCuenta = oRequest.Params["NomCuenta"].ToString();



            xmlResult = rn_fidelizacion.m3_get_movimientos_fidelizacion(documento, NomCuenta);
            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                if (xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText != "")
                    return BadRequest("Error al consultar");
                else
                    return BadRequest("Documento inválido");
            }
            else
            {
                return Ok(_convert.convertXMLToJson(xmlResult));

            }
        }

        /// <summary>
        /// Body must hold valor_movimiento, documento, nombre_cuenta and a nested proceso object.
        /// The proceso object is deserialized into M3Procesos with Json.NET's ToObject.
        /// </summary>
        [HttpPost]
        [Route("actualizar_saldo_fidelizacion/{idkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult actualizar_saldo_fidelizacion([FromUri] string idkatios, [FromBody] JObject data)
        {
            RNM3 _rn_m3 = new RNM3(idkatios, "", "");
            M3FidelizacionRN rn_fidelizacion = new M3FidelizacionRN(_rn_m3, idkatios);
            XmlDocument xmlResult;
            double valor_movimiento = Convert.ToDouble(data["valor_movimiento"].ToString());
            string documento = data["documento"].ToString();
            string nombre_cuenta = data["nombre_cuenta"].ToString();
            M3Procesos oM3Proceso = data["proceso"].ToObject<M3Procesos>();

            xmlResult = rn_fidelizacion.actualizar_saldo_fidelizacion(documento, nombre_cuenta, valor_movimiento, oM3Proceso, null, null);

            // DESCRIPCION is returned on both branches: as the error text on failure, and as the
            // 200 body on success.
            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
            {
                return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return Ok(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }

        /// <summary>
        /// Passes the whole request body to actualizarSaldosFidelizacion without reading any field
        /// here. The business method decides which properties it needs.
        /// </summary>
        [HttpPost]
        [Route("actualizarSaldosFidelizacion/{idLorrinix}")]
        public IHttpActionResult actualizarSaldosFidelizacion(string idLorrinix, [FromBody] JObject jparams)
        {
            RNM3 _rn_m3 = new RNM3(idLorrinix, "", "");
            M3FidelizacionRN fidelizacion = new M3FidelizacionRN(_rn_m3, idLorrinix);
            JObject respuesta = new JObject();

            respuesta = fidelizacion.actualizarSaldosFidelizacion(jparams);
            if (respuesta["Error"] != null)
                return BadRequest(respuesta["Error"].ToString());

            return Ok(respuesta);
        }

        /// <summary>
        /// Uses M3RNConsultas rather than RNM3. SKU, Ubicacion, Concepto and Valor are required
        /// body fields, and Valor is forwarded as text with no numeric parsing.
        /// </summary>
        [HttpPost]
        [Route("M3_actualizarConceptoSIU/{idkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult M3_actualizarConceptoSIU([FromUri] string idkatios, [FromBody] JObject data)
        {
            M3RNConsultas rn_m3 = new M3RNConsultas(idkatios, "", "");
            XmlDocument xmlResult;
            string SKU = data["SKU"].ToString();
            string ubicacion = data["Ubicacion"].ToString();
            string concepto = data["Concepto"].ToString();
            string valor = data["Valor"].ToString();

            xmlResult = rn_m3.M3_actualizarConceptoSIU(SKU, ubicacion, concepto, valor);

            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
            {
                return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return Ok(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }

        /// <summary>
        /// The route segment is m3InsertSaldoXCuenta while the method is named
        /// m3InsertSaldosXCuenta, and clients must call the route name. A success answers 200 with
        /// no body.
        /// </summary>
        [HttpPost]
        [Route("m3InsertSaldoXCuenta/{idkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult m3InsertSaldosXCuenta([FromUri] string idkatios, [FromBody] M3SaldosXCuenta saldo_cuenta)
        {
            RNM3 _rn_m3 = new RNM3(idkatios, "", "");
            M3FidelizacionRN rn_fidelizacion = new M3FidelizacionRN(_rn_m3, idkatios);
            XmlDocument xmlResult = rn_fidelizacion.m3InsertSaldoXCuenta(saldo_cuenta);

            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
            {
                return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return Ok();
            }
        }

        /// <summary>
        /// valor and proceso are required. documento and nomCuenta are optional and default to
        /// empty strings when missing from the body.
        /// </summary>
        [HttpPost]
        [Route("m3_generar_bono_devolucion/{idkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult m3_generar_bono_devolucion([FromUri] string idkatios, [FromBody] JObject data)
        {
            RNM3 _rn_m3 = new RNM3(idkatios, "", "");
            M3FidelizacionRN rn_fidelizacion = new M3FidelizacionRN(_rn_m3, idkatios);
            XmlDocument xml;
            string doc_nombre = "";
            string nombre_cuenta = "";
            double valor = Convert.ToDouble(data["valor"].ToString());
            M3Procesos proceso = data["proceso"].ToObject<M3Procesos>();

            if (data["documento"] != null)
                doc_nombre = data["documento"].ToString();
            if (data["nomCuenta"] != null)
                nombre_cuenta = data["nomCuenta"].ToString();

            xml = rn_fidelizacion.m3_generar_bono_devolucion(proceso, valor, doc_nombre, nombre_cuenta);

            if (xml.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
            {
                return BadRequest(xml.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                // On success the XmlDocument is handed to Ok directly, so the client sees the
                // formatter's serialization of it.
                return Ok(xml);
            }
        }

        /// <summary>
        /// Both outcomes return the whole reply converted to JSON, so clients get the same shape on
        /// 200 and 400.
        /// </summary>
        [HttpPost]
        [Route("m3_generar_M3SXC_aleatorio/{idkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult m3_generar_M3SXC_aleatorio([FromUri] string idkatios, [FromBody] JObject data)
        {
            RNM3 _rn_m3 = new RNM3(idkatios, "", "");
            M3FidelizacionRN rn_fidelizacion = new M3FidelizacionRN(_rn_m3, idkatios);
            XmlDocument xml;
            ConvertJson _convert = new ConvertJson();
            string nombreDoc = data["nombreDoc"].ToString();
            double valor = Convert.ToDouble(data["valor"].ToString());
            M3Procesos proceso = data["proceso"].ToObject<M3Procesos>();

            xml = rn_fidelizacion.m3_generar_M3SXC_aleatorio(proceso, nombreDoc, valor);

            // The XPath has no leading slash, but it is evaluated from the document node, so it
            // selects the same root RESPUESTA element as "/RESPUESTA/ERROR".
            if (xml.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok(_convert.convertXMLToJson(xml));
            }
            else
            {
                return BadRequest(_convert.convertXMLToJson(xml));
            }
        }

        /// <summary>
        /// M3CuponesRN is built with an empty first argument and no RNM3. id_m3 and id_proceso are
        /// required query values and are passed in that order.
        /// </summary>
        [HttpGet]
        [Route("m3_get_cupones_generados_by_proceso/{idkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult m3_get_cupones_generados_by_proceso([FromUri] string idkatios)
        {
            M3CuponesRN rn_cupones = new M3CuponesRN("", idkatios, null);
            XmlDocument xmlResult;
            ConvertJson _convert = new ConvertJson();


            HttpRequest oRequest = HttpContext.Current.Request;
            string id_m3 = oRequest.Params["id_m3"].ToString();
            string id_proceso = oRequest.Params["id_proceso"].ToString();
            xmlResult = rn_cupones.m3_get_cupones_generados_by_proceso(id_m3, id_proceso);

            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return Ok(_convert.convertXMLToJson(xmlResult));

            }
        }

        /// <summary>
        /// Unlike the coupon listing, this coupon service gets an RNM3 for the same tenant. A null
        /// result means no coupon was returned and yields a bare 400 with no message.
        /// </summary>
        [HttpGet]
        [Route("getCuponByIdDet/{idkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getCuponByIdDet([FromUri] string idkatios)
        {
            M3CuponesRN _rn_cupones = new M3CuponesRN("", idkatios, new RNM3(idkatios, "", ""));
            M3EncCupon cupon;
            HttpRequest oRequest = HttpContext.Current.Request;
            string id_DetCupon = oRequest.Params["idDetCupon"].ToString();
            cupon = _rn_cupones.getCuponByIdDet(id_DetCupon);

            if (cupon == null)
            {
                return BadRequest();
            }
            else
            {
                return Ok(cupon);

            }
        }

        /// <summary>
        /// The business call takes the process id first and the M3 id second, the reverse of the
        /// coupon lookup above.
        /// </summary>
        [HttpGet]
        [Route("m3_detalleProcesoByProceso/{idkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult m3_detalleProcesoByProceso([FromUri] string idkatios)
        {
            RNM3 _rnm3_ = new RNM3(idkatios, "", "");
            XmlDocument xmlResult;
            ConvertJson _convert = new ConvertJson();


            HttpRequest oRequest = HttpContext.Current.Request;
            string id_m3 = oRequest.Params["id_m3"].ToString();
            string id_proceso = oRequest.Params["id_proceso"].ToString();
            xmlResult = _rnm3_.m3_detalleProcesoByProceso(id_proceso, id_m3);

            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return Ok(_convert.convertXMLToJson(xmlResult));

            }
        }

        /// <summary>
        /// Any exception inside, including a missing query value, becomes a 400 carrying the
        /// exception message.
        /// </summary>
        [HttpGet]
        [Route("GetConceptoM3SaldosItemUb/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult GetConceptoM3SaldosItemUb([FromUri] string sIdLorrinix)
        {
            try
            {
                RNM3 _rnM3 = new RNM3(sIdLorrinix, "", "");
                string oResult;
                ConvertJson _convert = new ConvertJson();

                HttpRequest oRequest = HttpContext.Current.Request;
                string ubicacion = oRequest.Params["ubicacion"].ToString();
                string sku = oRequest.Params["sku"].ToString();
                string lote = oRequest.Params["lote"].ToString();
                string concepto = oRequest.Params["concepto"].ToString();
                oResult = _rnM3.GetConceptoM3SaldosItemUb(ubicacion, sku, lote, concepto);
                // An empty business result is reported as "0". For example, a lookup that returns
                // "" for a given location, SKU, lot and concept answers 200 with "0".
                if (oResult == "")
                {
                    oResult = "0";
                }

                return Ok(oResult);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }

        /// <summary>
        /// idM3 and idProceso are required query values. An ERROR node means the check failed, and
        /// its DESCRIPCION is returned.
        /// </summary>
        [HttpGet]
        [Route("validarExistenciaProceso/{idkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult validarExistenciaProceso([FromUri] string idkatios)
        {
            RNM3 _rnM3 = new RNM3(idkatios, "", "");
            XmlDocument xr;
            ConvertJson _convert = new ConvertJson();

            HttpRequest oRequest = HttpContext.Current.Request;
            string idM3 = oRequest.Params["idM3"].ToString();
            string idProceso = oRequest.Params["idProceso"].ToString();


            xr = _rnM3.validarExistenciaProceso(idM3, idProceso);
            if (xr.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                return BadRequest(xr.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return Ok(_convert.convertXMLToJson(xr));

            }
        }

        /// <summary>
        /// tipoGeneracion comes from the route. IdDiario, IdTrx and IdSeguimiento are required
        /// query values, and they are passed as transaction, journal, tracking.
        /// </summary>
        [HttpGet]
        [Route("getPathFEFromDiario/{sIdLorrinix}/{tipoGeneracion}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getPathFEFromDiario([FromUri] string sIdLorrinix, [FromUri] string tipoGeneracion)
        {
            RNM3 _rnM3 = new RNM3(sIdLorrinix, "", "");
            XmlDocument xr;
            ConvertJson _convert = new ConvertJson();

            HttpRequest oRequest = HttpContext.Current.Request;
            string IdDiario = oRequest.Params["IdDiario"].ToString();
            string IdTrx = oRequest.Params["IdTrx"].ToString();
            string IdSeguimiento = oRequest.Params["IdSeguimiento"].ToString();


            xr = _rnM3.getPathFEFromDiario(IdTrx, IdDiario, IdSeguimiento, tipoGeneracion);
            string rst = xr.SelectSingleNode("/RESPUESTA/ERROR").InnerText;
            // Two ERROR codes count as success here: "0" and "1". Any other code returns the full
            // converted reply as a 400.
            if (rst == "0" || rst == "1")
            {
                return Ok(_convert.convertXMLToJson(xr));
            }
            else
            {
                return BadRequest(_convert.convertXMLToJson(xr));
            }
        }

        /// <summary>
        /// Returns the business string as-is with no error check. The last argument is fixed to
        /// true.
        /// </summary>
        [HttpGet]
        [Route("GetCtivoBYProceso/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult GetCtivoBYProceso([FromUri] string sIdLorrinix)
        {
            RNM3 _rnM3 = new RNM3(sIdLorrinix, "", "");

            HttpRequest oRequest = HttpContext.Current.Request;
            string idProceso = oRequest.Params["idproceso"].ToString();
            string ubicacion = oRequest.Params["ubicacion"].ToString();
            string hub = oRequest.Params["hub"].ToString();

            string sRetornoCtivos = _rnM3.GetCtivoBYProceso(idProceso, ubicacion, hub, true);

            return Ok(sRetornoCtivos);

        }


        /// <summary>
        /// Converts the JSON body to XML under a "Respuesta" root before validation. Whatever the
        /// validation outcome, the response is 200 with the reply XML, so callers must read
        /// /RESPUESTA/ERROR from the body.
        /// </summary>
        [HttpPost]
        [Route("ValidarCtivosVSLocal/{sIdLorrinix}/{ubicacion}/{hub}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult ValidarCtivosVSLocal([FromUri] string sIdLorrinix, [FromUri] string ubicacion,[FromUri]string hub,[FromBody] JObject infProceso)
        {
            ConvertJson _convert = new ConvertJson();
            RNM3 _rnM3 = new RNM3(sIdLorrinix, "", "");
            HttpRequest oRequest = HttpContext.Current.Request;
            XmlDocument xmlProceso = new XmlDocument();


            xmlProceso = _convert.convertJsonToXML(infProceso.ToString(), "Respuesta");

            XmlDocument xml = _rnM3.ValidarCtivosVSLocal(ubicacion, hub, xmlProceso);

            if(xml.SelectSingleNode("/RESPUESTA/ERROR")!=null && xml.SelectSingleNode("/RESPUESTA/ERROR").InnerText=="0")
            {
                return Ok(xml);
            }
            else
            {
                return Ok(xml);

            }

        }

        /// <summary>
        /// Handles a payment confirmation sent as an encrypted strResponse parameter.
        /// MITIntegracion.descifrarMensaje turns it into a CENTEROFPAYMENTS document, and
        /// ProcesarPagoConfirmadoMIT processes it with sub-state "Entrega". Every outcome,
        /// including exceptions, answers 200 with the result or error text.
        /// </summary>
        [HttpPost]
        [Route("ValidacionPagoIntegracion")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult ValidacionPagoIntegracion()
        {
            string Result = "";
            try
            {
                HttpRequest oRequest = HttpContext.Current.Request;
                string reponse = oRequest.Params["strResponse"].ToString();

                IMIT.MITIntegracion r = new IMIT.MITIntegracion();
                XmlDocument xmlRespnose = r.descifrarMensaje(reponse);
                Trace.we7Trace.GetInstance.escribir(1, "ValidacionPagoIntegracion", "Termino descifrar");

                // The tenant id is the value of the datos_adicionales entry whose label is
                // 'IDKATIOS'.
                if (xmlRespnose.SelectSingleNode("/CENTEROFPAYMENTS/datos_adicionales/data[label = 'IDKATIOS']/value")!=null)
                {
                    string sIdLorrinix = xmlRespnose.SelectSingleNode("/CENTEROFPAYMENTS/datos_adicionales/data[label = 'IDKATIOS']/value").InnerText;
                    // Payment paths build RNM3 with "-1" and "PagoEnLinea" as the user document
                    // pair, and these values are later passed to the business layer.
                    RNM3 _rnM3 = new RNM3(sIdLorrinix, "-1", "PagoEnLinea");
                    PagoIntegraciones _rnIntegracion = new PagoIntegraciones(_rnM3, sIdLorrinix);
                    Result = _rnIntegracion.ProcesarPagoConfirmadoMIT(xmlRespnose, "Entrega");
                }
                else
                {
                    Result = "No encontro idkatios";
                    // With no tenant entry in the message, processing continues under the fixed
                    // tenant id "SM".
                    string sIdLorrinix = "SM";
                    RNM3 _rnM3 = new RNM3(sIdLorrinix, "-1", "PagoEnLinea");
                    PagoIntegraciones _rnIntegracion = new PagoIntegraciones(_rnM3, sIdLorrinix);
                    Result = _rnIntegracion.ProcesarPagoConfirmadoMIT(xmlRespnose, "Entrega");
                }
            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(1, "ValidacionPagoIntegracion Error", e.Message);
                Result = e.Message;
                return Ok(Result);
            }

            return Ok(Result);
        }

        /// <summary>
        /// Builds a sample confirmation document with getXMLTest from the route ids. It then runs
        /// that document through the same ProcesarPagoConfirmadoMIT call as the live notification,
        /// so it performs real processing for that process.
        /// </summary>
        [HttpGet]
        [Route("ValidacionPagoIntegracionTest/{sIdkatios}/{sIdM3}/{sIdProceso}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult ValidacionPagoIntegracionTest([FromUri] string sIdkatios, [FromUri] string sIdM3, [FromUri] string sIdProceso)
        {
            RNM3 _rnM3 = new RNM3(sIdkatios, "-1", "PagoEnLinea");

            string Result;
            XmlDocument xmltest;
            IMIT.MITIntegracion r = new IMIT.MITIntegracion();
            PagoIntegraciones _rnIntegracion = new PagoIntegraciones(_rnM3, sIdkatios);
            xmltest = r.getXMLTest(sIdkatios, sIdM3, sIdProceso);
            Result = _rnIntegracion.ProcesarPagoConfirmadoMIT(xmltest, "Entrega");

            return Ok(Result);
        }

        /// <summary>
        /// Returns the holiday JObject with no "Error" check.
        /// </summary>
        [HttpGet]
        [Route("DiasFestivos/{sIdkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult DiasFestivos([FromUri] string sIdkatios)
        {
            RNM3 _rnM3 = new RNM3(sIdkatios, "", "");
            JObject oResult = new JObject();

            oResult = _rnM3.getDiasFestivos();

            return Ok(oResult);
        }

        /// <summary>
        /// The body carries a template under "json" and a sample document under "xml". The sample
        /// is loaded and run through ProcesaArchivoJsonConPlantilla with the fixed user values "5"
        /// and "usuario_prueba".
        /// </summary>
        [HttpPost]
        [Route("testEngine/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult testEngine([FromUri] string sIdLorrinix, [FromBody] JToken jParams)
        {
            JToken jsonPlantilla = jParams["json"];
            // In the "xml" string, quotes must be written as the token "&quote". Each occurrence
            // is turned back into a double quote before parsing, so &quote1&quote becomes "1".
            string sXML = jParams["xml"].ToString().Replace("&quote", "\"");
            XmlDocument xmlArchivoPrueba = new XmlDocument();
            xmlArchivoPrueba.LoadXml(sXML);

            XmlDocument xmlRetorno;
            RNM3 _rn_m3 = new RNM3(sIdLorrinix, "5", "usuario_prueba");

            xmlRetorno = _rn_m3.ProcesaArchivoJsonConPlantilla(xmlArchivoPrueba, jsonPlantilla);

            return Ok(xmlRetorno);
        }


        /// <summary>
        /// idRep comes from the route, and the raw body token goes to cambioDeEstadoExterno. A
        /// success answers 200 with no content.
        /// </summary>
        [HttpPost]
        [Route("cambioDeEstadoExterno/{sIdLorrinix}/{idRep}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult cambioDeEstadoExterno([FromUri] string sIdLorrinix, [FromUri] string idRep, [FromBody] JToken jParams)
        {
            RNM3 _rn_m3 = new RNM3(sIdLorrinix, "", "");
            XmlDocument xml = _rn_m3.cambioDeEstadoExterno(idRep, jParams);

            if (xml.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else
            {
                return BadRequest(xml.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
            }
        }

        /// <summary>
        /// Handles a payment notification that carries only a payment id and a user_id. The action
        /// fetches the payment from the provider API with the key configured for that user,
        /// rebuilds a CENTEROFPAYMENTS document from it, and processes that document the same way
        /// as ValidacionPagoIntegracion. The method always returns an empty string, and failures
        /// only appear in the trace log.
        /// </summary>
        [HttpPost]
        [Route("ValidacionPagoMP")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string ValidacionPagoMP([FromBody] JObject jParams)
        {
            string sWalletStatus = "";
            string sWalletTransID = "";
            string idLorrinix = "";
            string idM3 = "";
            string mpOrder = "";
            string token = "";
            string idProceso = "";
            string strXML = "";
            XmlDocument xmlResponseWallet;
            string strResponseT1 = "";
            string strResponseT1Test = "";
            string IdPay = "";
            string sUserId = "";
            string llaveMp = "";

            Trace.we7Trace.GetInstance.escribir(0, "MP", "Entro v2 jparms:" + jParams.ToString());

            
            lock (LockObject)
            {
                Trace.we7Trace.GetInstance.escribir(0, "MP", "Entro a Procesar:" + jParams.ToString());
                try
                {
                    XmlDocument xmlLlaves = new XmlDocument();
                    // The key file at PathLlavesMP holds /LLAVES/sUserId nodes. Each node's text
                    // is a user id, and its "llave" attribute is that user's access key.
                    xmlLlaves.Load(System.Configuration.ConfigurationManager.AppSettings["PathLlavesMP"]);
                    IdPay = jParams["data"]["id"].ToString();
                    sUserId = jParams["user_id"].ToString();
                    XmlNode nodoLlave = null;
                    // Takes the first node whose text equals the notification's user_id. If none
                    // matches, nodoLlave stays null, and the attribute read below throws into the
                    // catch.
                    foreach (XmlNode nodoUsuario in xmlLlaves.SelectNodes("/LLAVES/sUserId"))
                    {
                        if (nodoUsuario.InnerText == sUserId)
                        {
                            nodoLlave = nodoUsuario;
                            break;
                        }
                    }
                    llaveMp = nodoLlave.Attributes["llave"].Value;

                    String finalUrl = System.Configuration.ConfigurationManager.AppSettings["URLMercadoPago"] + "/v1/payments/" + IdPay + "?access_token=" + llaveMp;
                    // Only the part before '?' is traced, so the access_token query value does not
                    // reach the log.
                    Trace.we7Trace.GetInstance.escribir(1, "MP", finalUrl.Split('?')[0]);
                    var client = new RestSharp.RestClient(finalUrl);
                    // ServicePointManager.SecurityProtocol is process-wide, so this assignment
                    // also affects every other outgoing connection from the application.
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                    client.Timeout = -1;
                    var request = new RestSharp.RestRequest(RestSharp.Method.GET);
                    request.AddHeader("cache-control", "max-age=0");
                    request.AddHeader("content-type", "application/json;charset=UTF-8");
                    RestSharp.IRestResponse responseMp = client.Execute(request);

                    Trace.we7Trace.GetInstance.escribir(1, "MP", "html:"+ responseMp.Content);
                    JObject joResponse = new JObject();
                    joResponse = JObject.Parse(responseMp.Content);
                    sWalletStatus = joResponse["status"].ToString();
                    sWalletTransID = joResponse["id"].ToString();
                    mpOrder = joResponse["external_reference"].ToString();
                    // external_reference is split on '-' into tenant id, M3 id and token. For
                    // example, "T1-100-abc" gives idLorrinix "T1", idM3 "100" and token "abc". A
                    // reference with fewer than three segments makes GetValue throw, and the catch
                    // logs it.
                    idLorrinix = mpOrder.Split('-').GetValue(0).ToString();
                    idM3 = mpOrder.Split('-').GetValue(1).ToString();
                    token = mpOrder.Split('-').GetValue(2).ToString();
                    // Builds the same shape the decrypted integration message has: the token as
                    // reference, the provider status as response, the payment id as auth, and the
                    // M3 id under the IDPROCESO label. ProcesarPagoConfirmadoMIT can then handle
                    // both sources.
                    strXML = "<CENTEROFPAYMENTS>";
                    strXML += "<reference>" + System.Security.SecurityElement.Escape(token) + "</reference>";
                    strXML += "<response>" + sWalletStatus + "</response>";
                    strXML += "<auth>" + System.Security.SecurityElement.Escape(sWalletTransID) + "</auth>";
                    strXML += "<datos_adicionales>";
                    strXML += "<data><label>IDPROCESO</label><value>" + System.Security.SecurityElement.Escape(idM3) + "</value></data>";
                    strXML += "</datos_adicionales>";
                    strXML += "</CENTEROFPAYMENTS>";
                    xmlResponseWallet = new XmlDocument();
                    xmlResponseWallet.LoadXml(strXML);
                    Trace.we7Trace.GetInstance.escribir(1, "MP", xmlResponseWallet.OuterXml);

                    RNM3 _rn_m3 = new RNM3(idLorrinix, "-1", "PagoEnLinea");
                    PagoIntegraciones rnPago = new PagoIntegraciones(_rn_m3, idLorrinix);
                    strResponseT1 = rnPago.ProcesarPagoConfirmadoMIT(xmlResponseWallet, "Entrega");
                    Trace.we7Trace.GetInstance.escribir(1, "MP", strResponseT1);

                }

                catch (Exception ex)
                {
                    // Exceptions are only traced, and the notifier still gets the empty response.
                    Trace.we7Trace.GetInstance.escribir(1, "MP ERROR CATCH", ex.Message);
                }
            }
            Trace.we7Trace.GetInstance.escribir(0, "MP", "Salio:" + mpOrder);
            return "";

        }





        /// <summary>
        /// Handles three independent event types. The ifs are not chained, so each event_type is
        /// compared against all three. Approval and capture events for one order can arrive in
        /// either order, so they meet through a file named {order id}.xml under PathXmls.
        /// Processing runs only once both have been seen.
        /// </summary>
        [HttpPost]
        [Route("ValidacionPagoT2")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string ValidacionPagoT2([FromBody] JObject jParams)
        {
            string IdPay = "";
            string Ref = "";
            XmlDocument xmlRequest = new XmlDocument();



            lock (LockObjectPayPal)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ValidacionPagoT2", "Entro A Procesar:" + jParams.ToString());
                try
                {
                    JObject joResponse = new JObject();
                    joResponse = jParams;
                    // On approval, first checks whether a capture already left a COMPLETED file
                    // for this order. The file is then overwritten with the M3 reference, taken
                    // from the first purchase unit's description, and STATUS APPROVED.
                    if (joResponse["event_type"].ToString().ToUpper() == "CHECKOUT.ORDER.APPROVED")
                    {
                        IdPay = joResponse["resource"]["id"].ToString();
                        bool oResult = false;
                        if (System.IO.File.Exists(System.Configuration.ConfigurationManager.AppSettings["PathXmls"] + IdPay + ".xml"))
                        {
                            xmlRequest.Load(System.Configuration.ConfigurationManager.AppSettings["PathXmls"] + IdPay + ".xml");
                            if (xmlRequest.SelectSingleNode("RESPUESTA/STATUS").InnerText.Equals("COMPLETED"))
                                oResult = true;
                        }
                        xmlRequest.LoadXml("<RESPUESTA><IDM3>" + joResponse["resource"]["purchase_units"][0]["description"].ToString() + "</IDM3><STATUS>APPROVED</STATUS></RESPUESTA>");
                        xmlRequest.Save(System.Configuration.ConfigurationManager.AppSettings["PathXmls"] + IdPay + ".xml");
                        // Processes only if the capture came first. For example, capture first
                        // leaves {ID, COMPLETED}, and this approval then sees COMPLETED and
                        // completes the payment. If the approval comes first, the later capture
                        // finds the APPROVED file instead.
                        if (oResult)
                        {
                            // The tenant id is the first '-' segment of the stored M3 reference,
                            // and the whole reference is passed on as the external reference.
                            Ref = xmlRequest.SelectSingleNode("RESPUESTA/IDM3").InnerText.Split('-').GetValue(0).ToString();
                            RNM3 _rnM3 = new RNM3(Ref, "-1", "PagoEnLinea");
                            _rnM3.procesarPagoCompletado(IdPay, xmlRequest.SelectSingleNode("RESPUESTA/IDM3").InnerText, "Entrega");
                        }
                    }
                    if (joResponse["event_type"].ToString().ToUpper() == "PAYMENT.CAPTURE.COMPLETED" && joResponse["resource"]["status"].ToString().ToLower() == "completed")
                    {
                        // The order id is the last path segment of the first resource link whose
                        // href contains "orders". It names the same file that the approval event
                        // writes.
                        foreach (JToken link in joResponse["resource"]["links"])
                        {
                            if (link["href"].ToString().Contains("orders"))
                            {
                                var temp = (link["href"].ToString()).Split('/');
                                IdPay = temp[temp.Length - 1].ToString();
                                break;
                            }
                        }


                        if (System.IO.File.Exists(System.Configuration.ConfigurationManager.AppSettings["PathXmls"] + IdPay + ".xml"))
                        {
                            xmlRequest.Load(System.Configuration.ConfigurationManager.AppSettings["PathXmls"] + IdPay + ".xml");
                            Ref = xmlRequest.SelectSingleNode("RESPUESTA/IDM3").InnerText.Split('-').GetValue(0).ToString();
                            RNM3 _rnM3 = new RNM3(Ref, "-1", "PagoEnLinea");
                            _rnM3.procesarPagoCompletado(IdPay, xmlRequest.SelectSingleNode("RESPUESTA/IDM3").InnerText, "Entrega");
                        }
                        else
                        {
                            xmlRequest.LoadXml("<RESPUESTA><ID>" + IdPay + "</ID><STATUS>COMPLETED</STATUS></RESPUESTA>");
                            xmlRequest.Save(System.Configuration.ConfigurationManager.AppSettings["PathXmls"] + IdPay + ".xml");
                            Trace.we7Trace.GetInstance.escribir(1, "ValidacionPagoT2", "Error: No se encontro el XML perteneciente a la autorizacion " + IdPay + " pero se guardo el payment");

                        }
                    }
                    if (joResponse["event_type"].ToString().ToUpper() == "PAYMENT.BANORTE.COMPLETED")
                    {
                        // This event carries everything inline. The tenant is the first '-'
                        // segment of description, and resource.id is the authorization, so no file
                        // is used.
                        Ref = joResponse["description"].ToString().Split('-').GetValue(0).ToString();
                        RNM3 _rnM3 = new RNM3(Ref, "-1", "PagoEnLinea");
                        _rnM3.procesarPagoCompletado(joResponse["resource"]["id"].ToString(), joResponse["description"].ToString(), "Entrega");
                    }
                }
                catch (Exception e)
                {
                    // Errors are only traced, and the caller receives an empty string in every
                    // case.
                    Trace.we7Trace.GetInstance.escribir(1, "ValidacionPagoT2 RTE", e.Message);
                }
            }
            Trace.we7Trace.GetInstance.escribir(0, "ValidacionPagoT2", "SalioOK");
            return "";

        }

        /// <summary>
        /// Lets a caller complete a payment directly with idLorrinix, sAutorizacion and
        /// externalReference from the body. subEstado is optional and defaults to "Entrega". It
        /// takes the same lock as ValidacionPagoT2, so a manual completion cannot interleave with a
        /// webhook one.
        /// </summary>
        [HttpPost]
        [Route("procesarPagoCompletado")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult procesarPagoCompletado([FromBody] JObject jParams)
        {
            string subEstado = "Entrega";
            lock (LockObjectPayPal)
            {
                Trace.we7Trace.GetInstance.escribir(0, "procesarPagoCompletado", "Entro A Procesar:" + jParams.ToString());
                try
                {
                    RNM3 _rnM3 = new RNM3(jParams["idLorrinix"].ToString(), "-1", "PagoEnLinea");
                    subEstado = jParams["subEstado"] != null ? jParams["subEstado"].ToString() : subEstado;
                    _rnM3.procesarPagoCompletado(jParams["sAutorizacion"].ToString(), jParams["externalReference"].ToString(), subEstado);
                }
                catch (Exception e)
                {
                    Trace.we7Trace.GetInstance.escribir(1, "procesarPagoCompletado RTE", e.Message);
                    // Unlike the webhook handlers, a failure here is reported to the caller as a
                    // 400 with the exception message.
                    return BadRequest(e.Message);
                }
            }
            Trace.we7Trace.GetInstance.escribir(0, "procesarPagoCompletado", "SalioOK");
            return Ok();
        }


        /// <summary>
        /// Cancels an electronic invoice through RNFacturaElectronica, using the body and the route
        /// option sOpcion. The route again lists the document number before the type, while the
        /// constructor takes the type first.
        /// </summary>
        [HttpPost]
        [Route("CancelarFE/{sIdLorrinix}/{sNdocUsuario}/{sTdocUsuario}/{sOpcion}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult CancelarFE([FromUri] string sIdLorrinix, [FromUri] string sNdocUsuario, [FromUri] string sTdocUsuario, [FromUri] string sOpcion, [FromBody] JObject jParams)
        {
            Trace.we7Trace.GetInstance.escribir(0, "CancelarFE", "Entro controller");
            RNFacturaElectronica _rnFE = new RNFacturaElectronica(sIdLorrinix, sTdocUsuario, sNdocUsuario);
            XmlDocument xmlResult;
            ConvertJson _convert = new ConvertJson();

            xmlResult = _rnFE.cancelarFE(jParams, sOpcion);
            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
            {
                if ((xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null))
                    return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error sin especficar.");
            }
            else
            {
                return Ok(_convert.convertXMLToJson(xmlResult));

            }
        }

        /// <summary>
        /// Idkatios and idKey come from the query. The card-payment check needs the tenant's
        /// integration settings, stored as JSON under integration "13", field "TramaEntrada".
        /// </summary>
        [HttpGet]
        [Route("VerificarPagoTarjetaBBVA")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult VerificarPagoTarjetaBBVA()
        {
            HttpRequest oRequest = HttpContext.Current.Request;
            string sIdLorrinix = oRequest.Params["Idkatios"].ToString();
            string idKey = oRequest.Params["idKey"].ToString();
            string sParamText;
            Boolean bProduccion = false;
            XmlDocument xmlParam;
            ConvertJson _convert = new ConvertJson();
            RNM3 _rnM3 = new RNM3(sIdLorrinix, "", "");

            sParamText = _rnM3.traerInformacionIntegracion("13", "TramaEntrada");

            // Blank settings stop the check with a 400 before any ApiKey or MerchantId is read.
            if (sParamText.Trim() != string.Empty)
            {
                xmlParam = _convert.convertJsonToXML(sParamText, "Respuesta");
            }
            else
            {
                return BadRequest("FALTA CONFIGURACION INTEGRACION PAGO ProcesarPagoOnLine");
            }
            string strApiKey = xmlParam.DocumentElement.SelectSingleNode("ApiKey").InnerText.Trim();
            string strMerchantId = xmlParam.DocumentElement.SelectSingleNode("MerchantId").InnerText.Trim();
            // Only a Produccion value of exactly "1", after trimming, selects production. Any
            // other value leaves bProduccion false.
            if (xmlParam.DocumentElement.SelectSingleNode("Produccion").InnerText.Trim() == "1")
                bProduccion = true;
            XmlDocument xmlResult;
            Bbva.BbvaIntegracion _rnBbva = new Bbva.BbvaIntegracion(sIdLorrinix);
            xmlResult = _rnBbva.VerificarPagoTarjeta(idKey, strApiKey, strMerchantId, bProduccion);

            // The verification reply is returned as XML with no ERROR check here, so callers
            // interpret its status.
            return Ok(xmlResult);
        }

        /// <summary>
        /// idProducto and ubicacion are required. ERROR "0" answers an empty 200, and anything else
        /// returns the converted reply as a 400.
        /// </summary>
        [HttpGet]
        [Route("validarInventarioNegativoProducto/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult validarInventarioNegativoProducto(string idLorrinix)
        {
            XmlDocument xmlResult;
            ConvertJson _convert;
            HttpRequest oRequest = HttpContext.Current.Request;
            string idProducto = oRequest.Params["idProducto"].ToString();
            string ubicacion = oRequest.Params["ubicacion"].ToString();

            RNM3 _rnM3 = new RNM3(idLorrinix, "", "");

            xmlResult = _rnM3.validarInventarioNegativoProducto(idProducto, ubicacion);
            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
            {
                _convert = new ConvertJson();
                return BadRequest(_convert.convertXMLToJson(xmlResult));
            }
            else
            {
                return Ok();
            }
        }

        /// <summary>
        /// The route is named getPrdsGeneralFromM3Proceso although the method is
        /// getPrdsGrpFromM3Proceso.
        /// </summary>
        [HttpGet]
        [Route("getPrdsGeneralFromM3Proceso/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getPrdsGrpFromM3Proceso(string idLorrinix)
        {
            XmlDocument xmlResult = new XmlDocument();
            ConvertJson _convert;
            M3.Models.Maestro.Listm3PrdGeneral listPrdsxProceso;

            HttpRequest oRequest = HttpContext.Current.Request;
            string idM3 = oRequest.Params["idM3"].ToString();
            string idProceso = oRequest.Params["idProceso"].ToString();

            RNM3 _rnM3 = new RNM3(idLorrinix, "", "");

            // xmlResult is passed by ref, so it must be assigned first. The business method
            // returns the product list and reports its status through that document, and the
            // status is checked before the list is returned.
            listPrdsxProceso = _rnM3.getPrdsGeneralFromM3Proceso(idM3, idProceso, ref xmlResult);
            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
            {
                _convert = new ConvertJson();
                return BadRequest(_convert.convertXMLToJson(xmlResult));
            }
            else
            {
                return Ok(listPrdsxProceso);
            }
        }

        [HttpGet]
        [Route("getDetalleBySKUFromM3Proceso/{idLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getDetalleBySKUFromM3Proceso(string idLorrinix)
        {
            XmlDocument xmlResult = new XmlDocument();
            ConvertJson _convert;
            M3.Models.Procesamiento.ListM3ProcEnc detalleBySku;

            HttpRequest oRequest = HttpContext.Current.Request;
            string idM3 = oRequest.Params["idM3"].ToString();
            string idProceso = oRequest.Params["idProceso"].ToString();


            RNM3 _rnM3 = new RNM3(idLorrinix, "", "");

            // Same ref-status pattern as the product listing: detalleBySku is returned only when
            // the filled status document has ERROR "0".
            detalleBySku = _rnM3.getDetalleBySKUFromM3Proceso(idM3, idProceso, ref xmlResult);
            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
            {
                _convert = new ConvertJson();
                return BadRequest(_convert.convertXMLToJson(xmlResult));
            }
            else
            {
                return Ok(detalleBySku);
            }
        }

        /// <summary>
        /// Reads "xT2RQ_{sIdTrx}.xml" straight from the PathXmls folder with no business object.
        /// The id from the route becomes part of the file name.
        /// </summary>
        [HttpGet]
        [Route("getTrx/{sIdTrx}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getTrx([FromUri] string sIdTrx)
        {
            XmlDocument xr = new XmlDocument();
            ConvertJson _convert = new ConvertJson();

            HttpRequest oRequest = HttpContext.Current.Request;

            xr.Load(System.Configuration.ConfigurationManager.AppSettings["PathXmls"] + "xT2RQ_" + sIdTrx + ".xml");

            if (xr.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                if ((xr.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null))
                    return BadRequest(xr.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error sin especficar.");
            }
            else
            {
                return Ok(_convert.convertXMLToJson(xr));

            }
        }

        [HttpGet]
        [Route("getAccionesM3Pendientes/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult getAccionesM3Pendientes([FromUri] string sIdLorrinix)
        {
            RNM3 _rnM3 = new RNM3(sIdLorrinix, "", "");
            XmlDocument xmlResult;
            ConvertJson _convert = new ConvertJson();


            HttpRequest oRequest = HttpContext.Current.Request;
            string idProceso = "";
            string idM3 = "";
            string estado = "";
            string accion = "";

            // All four filters are optional and default to empty strings when absent from the
            // query.
            if (oRequest.Params["idProceso"] != null)
                idProceso = oRequest.Params["idProceso"].ToString();
            if (oRequest.Params["idM3"] != null)
                idM3 = oRequest.Params["idM3"].ToString();
            if (oRequest.Params["estado"] != null)
                estado = oRequest.Params["estado"].ToString();
            if (oRequest.Params["accion"] != null)
                accion = oRequest.Params["accion"].ToString();

            xmlResult = _rnM3.getAccionesM3Pendientes(idM3, idProceso, estado, accion);

            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                if ((xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null))
                    return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error sin especficar.");
            }
            else
            {
                return Ok(_convert.convertXMLToJson(xmlResult));

            }
        }

        /// <summary>
        /// Although it is a GET, this runs a pending action. idProceso, idM3 and accion are
        /// optional query values that default to empty strings, and a success returns the reply
        /// XmlDocument.
        /// </summary>
        [HttpGet]
        [Route("procesarAccionM3Pendiente/{sIdLorrinix}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult procesarAccionM3Pendiente([FromUri] string sIdLorrinix)
        {
            RNM3 _rnM3 = new RNM3(sIdLorrinix, "", "");
            XmlDocument xmlResult;
            ConvertJson _convert = new ConvertJson();


            HttpRequest oRequest = HttpContext.Current.Request;
            string idProceso = "";
            string idM3 = "";
            string accion = "";

            if (oRequest.Params["idProceso"] != null)
                idProceso = oRequest.Params["idProceso"].ToString();
            if (oRequest.Params["idM3"] != null)
                idM3 = oRequest.Params["idM3"].ToString();
            if (oRequest.Params["accion"] != null)
                accion = oRequest.Params["accion"].ToString();

            xmlResult = _rnM3.procesarAccionM3Pendiente(idM3, idProceso, accion);

            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
            {
                if ((xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null))
                    return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error sin especficar.");
            }
            else
            {
                return Ok(xmlResult);

            }
        }

        /// <summary>
        /// Se encarga de intentar el proceso de enviar la informacion del proceso que se envia a la integracion de lantelio
        /// </summary>
        [HttpPost]
        [Route("procesarAccionLantelio/{idLorrinix}")]
        public IHttpActionResult procesarAccionLantelio([FromUri] string idLorrinix, [FromBody] JObject jParams)
        {
            XmlDocument xmlResult;

            // Uses RNWebHooks even though the variable is named _rnM3. idM3, idProceso and accion
            // are required body fields, and the last two arguments are passed as null. The
            // fallback message is worded differently from the other actions.
            RNWebHooks _rnM3 = new RNWebHooks(idLorrinix);

            string idM3 = jParams["idM3"].ToString();
            string idProceso = jParams["idProceso"].ToString();
            string accion = jParams["accion"].ToString();

            xmlResult = _rnM3.procesarAccionLantelio(idM3, idProceso, accion, null, null);

            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();

            }
            else
            {
                if ((xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null))
                    return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error no controlado. Por favor verificar información enviada.");
            }

        }

        /// <summary>
        /// Same success test and model mapping as getM3ProcesoByIdPrestamo, but the process is
        /// looked up by process id and M3 id, with false as the third argument. Any failure is
        /// reported as "Proceso no encontrado".
        /// </summary>
        [HttpGet]
        [Route("getProceso/{idLorrinix}/{idProceso}/{idM3}")]
        public IHttpActionResult getProceso(string idLorrinix, string idProceso, string idM3)
        {
            M3Procesos procesoM3 = new M3Procesos();
            XmlDocument xmlResult = new XmlDocument();
            RNM3 rnM3 = new RNM3(idLorrinix, "", "");
            xmlResult = rnM3.GetProcesoM3ByIdM3(idM3, idProceso, false);
            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlResult.SelectNodes("/M3P/M3ENC").Count > 0)
            {
                procesoM3 = procesoM3.cargarDesdeXML(xmlResult);
                return Ok(procesoM3);
            }
            else
                return BadRequest("Proceso no encontrado");
        }

        /// <summary>
        /// Changes a process's state by loading it, editing it and registering it again through
        /// RegistroEventoM3, the same call the RegistroEventoM3 action makes. The user's TDoc and
        /// NDoc come from the body.
        /// </summary>
        [HttpPost]
        [Route("cambioEstado/{idLorrinix}")]
        public IHttpActionResult cambioEstado(string idLorrinix, [FromBody] JObject jparams)
        {
            XmlDocument xmlResult = new XmlDocument();
            RNM3 r = new RNM3(idLorrinix, jparams["TDoc"].ToString(), jparams["NDoc"].ToString());
            M3Procesos p = new M3Procesos();
            p = p.cargarDesdeXML(r.GetProcesoM3ByIdM3(jparams["idM3"].ToString(), jparams["idProceso"].ToString(), false));
            // The event is registered at the hub and location stored in the "Pre" fields, which
            // replace the current IdHub and IdUbic before registration.
            p.M3FTrabajo.IdHub = p.M3FTrabajo.IdHubPre;
            p.M3FTrabajo.IdUbic = p.M3FTrabajo.IdUbicPre;
            // EstadoDes and SubEstadoDes are required body values and set the target state of the
            // new event.
            p.EstadoDes = jparams["EstadoDes"].ToString();
            p.SubEstadoDes = jparams["SubEstadoDes"].ToString();
            xmlResult = r.RegistroEventoM3(p, null, false, 0, "");
            if (xmlResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
            {
                if ((xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null))
                    return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error sin especficar.");
            }
            else
                return Ok(xmlResult);
        }

        /// <summary>
        /// Runs location-closing processing for one location and process. IDUbicacion, IdProceso,
        /// TDoc and NDoc are required body fields. Both outcomes return the DESCRIPCION text, as a
        /// 400 or a 200.
        /// </summary>
        [HttpPost]
        [Route("procesoAlCierreUbic/{idkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult procesoAlCierreUbic([FromUri] string idkatios, [FromBody] JObject data)
        {
            XmlDocument xml;
            string idUbic = data["IDUbicacion"].ToString();
            string idProceso = data["IdProceso"].ToString();

            string tdoc = data["TDoc"].ToString();
            string ndoc = data["NDoc"].ToString();

            RNM3 rnM3 = new RNM3(idkatios,tdoc, ndoc);

            xml = rnM3.procesoAlCierreUbic(idUbic, idProceso);

            if (xml.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
            {
                return BadRequest(xml.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
            else
            {
                return Ok(xml.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }


    }

}
