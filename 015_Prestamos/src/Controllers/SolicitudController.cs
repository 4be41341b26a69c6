/*
 * Exposes HTTP endpoints under the SOLICITUD route prefix for loan requests, each handing its work
 * to an RNSolicitud built from the identifier in the route. Read endpoints take the XmlDocument
 * returned by the business layer and return it as a JSON string through ConvertJson.
 * adicionarSolicitud rebuilds several JSON body parts as XML fragments on a PrisaDex.Solicitud
 * before an add or modify call. The mail endpoint turns the XML ERROR code into an HTTP status. No
 * state is kept between requests.
 */
using Newtonsoft.Json.Linq;
using Prestamos.Negocio;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Xml;
using WE8Generales;
namespace Prestamos.Controllers
{
    [RoutePrefix("SOLICITUD")]
    public class SolicitudController : ApiController
    {
        [HttpGet]
        [Route("FindSolicitud/{idLorrinix}/{palabra}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public  string FindSolicitud(string idLorrinix, string palabra)
        {
            RNSolicitud rn;
            XmlDocument xmlData;

            ConvertJson convertir = new ConvertJson();

            rn =  new RNSolicitud(idLorrinix);
            xmlData = rn.findSolicitud(palabra);

            // This endpoint uses convertToJson, whereas the other XML-returning endpoints use
            // convertXMLToJson.
            return convertir.convertToJson(xmlData);

        }

        [HttpPost]
        [Route("adicionarSolicitud/{sIdkatios}/{usuarioActivo}/{sAddoMod}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string adicionarSolicitud([FromUri] string  sIdkatios,[FromUri] string  usuarioActivo, [FromUri] string sAddoMod, [FromBody] JObject jParams)
        {
            XmlDocument xmlDoc = new XmlDocument();
            ConvertJson oClaseConvert = new ConvertJson();
            // Every body key read here must exist: a missing key gives null from the indexer, and
            // calling ToObject or ToString on it throws NullReferenceException.
            PrisaDex.Solicitud oSol = jParams["oSol"].ToObject<PrisaDex.Solicitud>();
            string sAdicionales  = jParams["sAdicionales"].ToString();  
            string sSolidarios = jParams["sSolidarios"].ToString();
            string sGrupoADC = jParams["sGrupoADC"].ToString();
            List<PrisaDex.PrestamosCargos> olCargos = jParams["olCargos"].ToObject<List<PrisaDex.PrestamosCargos>>();
            List<PrisaDex.InstruccionGiroDetalleBD> InstruccionGiroDetalle  = jParams["oInstruccionGiro"].ToObject<List<PrisaDex.InstruccionGiroDetalleBD>>();

            RNSolicitud oRNSolicitud = new RNSolicitud(sIdkatios);

            // Solidarios, Adicionales and Cargos are stored on oSol as serialized XML strings,
            // while InstruccionGiro is kept as a typed list.
            XmlDocument noolidarios = oClaseConvert.converJsonToXMLSolidarios(sSolidarios);
            oSol.Solidarios = noolidarios.OuterXml;
            XmlDocument xAdiconales = oClaseConvert.convertJsonToXmlAdicionales(sAdicionales);
            // The groups are merged into xAdiconales by ref before OuterXml is read on the next
            // line, so they end up in oSol.Adicionales.
            oClaseConvert.adicionarGruposAAdicionales(ref xAdiconales, sGrupoADC);
            oSol.Adicionales = xAdiconales.OuterXml;
            XmlDocument noCargos = oRNSolicitud.convertCargoToXMLSolicitud(olCargos, null, null);
            oSol.Cargos = noCargos.OuterXml;
            oSol.InstruccionGiro = InstruccionGiroDetalle;

            // Only exact, case-sensitive "ADD" or "MOD" reach the business layer; any other value
            // yields an error-99 XML reply that is still returned as JSON.
            if (sAddoMod == "ADD")
            {
                // usuarioActivo is split on '-', and its first and second parts are passed
                // separately, e.g. "12-34" gives "12" and "34". A value without a hyphen throws
                // IndexOutOfRangeException.
                xmlDoc = oRNSolicitud.addSolicitudWE8(oSol, usuarioActivo.Split('-')[0], usuarioActivo.Split('-')[1]);
            }
            else if (sAddoMod == "MOD")
            {
                xmlDoc = oRNSolicitud.modificarSolicitudWE8(oSol, usuarioActivo.Split('-')[0],  usuarioActivo.Split('-')[1], null);                
            }
            else
            {
                xmlDoc.LoadXml("<RESPUESTA><ERROR>99</ERROR><DESCRIPCION>NO SE ENCONTRO OPCION</DESCRIPCION></RESPUESTA>");
            }

            return oClaseConvert.convertXMLToJson(xmlDoc);

        }

        [HttpGet]
        [Route("TienePrestamoSolicitud/{sIDLorrinix}/{sIDSol}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string TienePrestamoSolicitud(string  sIDLorrinix, string sIDSol)
        {
            RNSolicitud rn =  new RNSolicitud(sIDLorrinix);
            // The business-layer string is returned unchanged, with no XML-to-JSON conversion.
            return rn.TienePrestamoSolicitud(sIDSol);

        }

        [HttpGet]
        [Route("getSolicitud/{sIdkatios}/{usuarioActivo}/{sIDSolicitud}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public string getSolicitud(string sIdkatios, string usuarioActivo, string sIDSolicitud)
        {
            RNSolicitud rn;
            XmlDocument xmlData;

            ConvertJson convertir = new ConvertJson();

            rn =  new RNSolicitud(sIdkatios);
            // Only the part after the first hyphen of usuarioActivo is used here, and sIdkatios
            // goes both to the constructor and to the call.
            xmlData = rn.getXmlSolicitudCompleta(sIDSolicitud, sIdkatios, usuarioActivo.Split('-')[1], "");

            return convertir.convertXMLToJson(xmlData);

        }

        [HttpPost]
        [Route("enviar_correos_solicitud_credito/{sIdkatios}")]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public IHttpActionResult enviar_correos_solicitud_credito([FromUri] string  sIdkatios, [FromBody] JObject jParams)
        {
            System.Xml.XmlDocument xmlResult = new System.Xml.XmlDocument();
            ConvertJson oClaseConvert = new ConvertJson();

            // Each value is turned back into text and reparsed, so Solicitud and Persona must be
            // JSON objects or Parse throws.
            Newtonsoft.Json.Linq.JObject xsolicitud = Newtonsoft.Json.Linq.JObject.Parse(jParams["Solicitud"].ToString());
            Newtonsoft.Json.Linq.JObject xpersona = Newtonsoft.Json.Linq.JObject.Parse(jParams["Persona"].ToString());

            RNSolicitud rn = new RNSolicitud(sIdkatios);
            xmlResult = rn.enviar_correos_solicitud_credito(xpersona, xsolicitud);

            // Only an ERROR of "0" gives 200 with no body; any other code gives 400 carrying
            // DESCRIPCION. A reply without these nodes makes InnerText throw.
            if (xmlResult.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else
            {
                return BadRequest(xmlResult.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
            }
        }


    }


}
