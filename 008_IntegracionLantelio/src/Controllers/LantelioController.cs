/*
 * Exposes HTTP POST endpoints under the LANTELIO prefix that start invoice, credit note,
 * pending-process, person-migration and single-action jobs in the business layer. Each action
 * builds a fresh RNWebHooks for the idLorrinix taken from the URL, passes it values read from the
 * route and the JSON body, and gets back an XmlDocument. The HTTP result comes only from that
 * document: an ERROR node whose text is exactly "0" gives 200 with no body. Any other ERROR text
 * gives 400 carrying the DESCRIPCION text, or a fixed Spanish message when DESCRIPCION is absent.
 * No state is kept between requests.
 */
using System;
using System.Web;
using System.Web.Http;
using IntegracionLantelio.Negocio;
using Newtonsoft.Json.Linq;
using System.Xml;
using System.Xml.Xsl;
using System.Xml.Serialization;

namespace IntegracionLantelio.Controllers
{
    /// <summary>
    /// Every route below is reached as LANTELIO/&lt;route&gt;, for example POST
    /// LANTELIO/generarInvoiceByFechas/ABC.
    /// </summary>
    [RoutePrefix("LANTELIO")]
    public class LantelioController : ApiController
    {
        /// <summary>
        /// Generates invoices for a date range by calling the shared invoice/credit-note routine
        /// with the "FEGENERADA" marker; generarCreditNotesByFechas calls the same routine with
        /// "NCGENERADA".
        /// </summary>
        [HttpPost]
        [Route("generarInvoiceByFechas/{idLorrinix}")]
        public IHttpActionResult generarInvoiceByFechas([FromUri]string idLorrinix, [FromBody]JObject jParams)
        {
            // A new business object per request, bound to the idLorrinix from the URL, so nothing
            // carries over between calls.
            RNWebHooks o = new RNWebHooks(idLorrinix);
            XmlDocument resp;
            // The dates are passed on as raw text with no parsing or range check; a body without
            // FechaInicio or FechaFin makes the indexer return null and the ToString call throws
            // before any business code runs.
            string fechaInicio = jParams["FechaInicio"].ToString();
            string fechaFin = jParams["FechaFin"].ToString();
            resp = o.generarInvoiceoCNByFechas(fechaInicio, fechaFin, "FEGENERADA");
            // Success is the exact string "0"; text such as " 0" or "00" falls into the error
            // branch. A response without an ERROR node makes SelectSingleNode return null and the
            // InnerText access throws.
            if (resp.SelectSingleNode("/RESPUESTA/ERROR").InnerText.Equals("0"))
                return Ok();
            else
            {
                // Falls back to a fixed message so a failure with no description still returns 400
                // instead of an empty error.
                if (resp.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                    return BadRequest(resp.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error no controlado. Por favor verificar información enviada.");
            }
        }

        /// <summary>
        /// Same flow as generarInvoiceByFechas but routed to the generic invoice generator, which
        /// also receives the "FEGENERADA" marker.
        /// </summary>
        [HttpPost]
        [Route("generarInvoiceGenericoByFechas/{idLorrinix}")]
        public IHttpActionResult generarInvoiceGenericoByFechas([FromUri]string idLorrinix, [FromBody]JObject jParams)
        {
            RNWebHooks o = new RNWebHooks(idLorrinix);
            XmlDocument resp;
            string fechaInicio = jParams["FechaInicio"].ToString();
            string fechaFin = jParams["FechaFin"].ToString();
            resp = o.generarInvoiceGenericoByFechas(fechaInicio, fechaFin, "FEGENERADA");
            if (resp.SelectSingleNode("/RESPUESTA/ERROR").InnerText.Equals("0"))
                return Ok();
            else
            {
                if (resp.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                    return BadRequest(resp.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error no controlado. Por favor verificar información enviada.");
            }
        }

       /// <summary>
       /// Differs from generarInvoiceByFechas only in the marker, so both document kinds travel
       /// through one business method.
       /// </summary>
       [HttpPost]
        [Route("generarCreditNotesByFechas/{idLorrinix}")]
        public IHttpActionResult generarCreditNotesByFechas([FromUri]string idLorrinix, [FromBody]JObject jParams)
        {
            RNWebHooks o = new RNWebHooks(idLorrinix);
            XmlDocument resp;
            string fechaInicio = jParams["FechaInicio"].ToString();
            string fechaFin = jParams["FechaFin"].ToString();
            resp = o.generarInvoiceoCNByFechas(fechaInicio, fechaFin, "NCGENERADA");
            if (resp.SelectSingleNode("/RESPUESTA/ERROR").InnerText.Equals("0"))
                return Ok();
            else
            {
                if (resp.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                    return BadRequest(resp.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error no controlado. Por favor verificar información enviada.");
            }
        }

        /// <summary>
        /// Unlike the generators, the process identifier comes from the URL rather than the body,
        /// while the date range still comes from the body.
        /// </summary>
        [HttpPost]
        [Route("enviarProcesosFaltantes/{idLorrinix}/{idProceso}")]
        public IHttpActionResult enviarProcesosFaltantes([FromUri]string idLorrinix,[FromUri]string idProceso, [FromBody]JObject jParams)
        {
            RNWebHooks o = new RNWebHooks(idLorrinix);
            XmlDocument resp;
            string fechaInicio = jParams["FechaInicio"].ToString();
            string fechaFin = jParams["FechaFin"].ToString();
            resp = o.enviarProcesosFaltantes(fechaInicio, fechaFin, idProceso);
            if (resp.SelectSingleNode("/RESPUESTA/ERROR").InnerText.Equals("0"))
                return Ok();
            else
            {
                if (resp.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                    return BadRequest(resp.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error no controlado. Por favor verificar información enviada.");
            }
        }

        /// <summary>
        /// Same contract as enviarProcesosFaltantes but dispatched to the transfer variant of the
        /// business method.
        /// </summary>
        [HttpPost]
        [Route("enviarProcesosFaltantesTransfer/{idLorrinix}/{idProceso}")]
        public IHttpActionResult enviarProcesosFaltantesTransfer([FromUri]string idLorrinix, [FromUri]string idProceso, [FromBody]JObject jParams)
        {
            RNWebHooks o = new RNWebHooks(idLorrinix);
            XmlDocument resp;
            string fechaInicio = jParams["FechaInicio"].ToString();
            string fechaFin = jParams["FechaFin"].ToString();
            resp = o.enviarProcesosFaltantesTransfer(fechaInicio, fechaFin, idProceso);
            if (resp.SelectSingleNode("/RESPUESTA/ERROR").InnerText.Equals("0"))
                return Ok();
            else
            {
                if (resp.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                    return BadRequest(resp.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error no controlado. Por favor verificar información enviada.");
            }
        }

        /// <summary>
        /// Takes no body; the business layer chooses which persons to migrate, using only the
        /// idLorrinix.
        /// </summary>
        [HttpPost]
        [Route("migrarPersonas/{idLorrinix}")]
        public IHttpActionResult migrarPersonas([FromUri]string idLorrinix)
        {
            RNWebHooks o = new RNWebHooks(idLorrinix);
            XmlDocument resp;
            resp = o.migrarPersonas();
            if (resp.SelectSingleNode("/RESPUESTA/ERROR").InnerText.Equals("0"))
                return Ok();
            else
            {
                if (resp.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                    return BadRequest(resp.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error no controlado. Por favor verificar información enviada.");
            }
        }

        /// <summary>
        /// The body must carry idM3, idProceso and accion; any missing key throws at its ToString
        /// call.
        /// </summary>
        [HttpPost]
        [Route("procesarAccionLantelio/{idLorrinix}")]
        public IHttpActionResult procesarAccionLantelio([FromUri]string idLorrinix, [FromBody]JObject jParams)
        {
            RNWebHooks o = new RNWebHooks(idLorrinix);
            XmlDocument resp;
            string idM3 = jParams["idM3"].ToString();
            string idProceso = jParams["idProceso"].ToString();
            string accion = jParams["accion"].ToString();
            // The last two arguments are passed as null, so this endpoint depends on the business
            // method accepting nulls there.
            resp = o.procesarAccionLantelio(idM3, idProceso, accion,null,null);
            if (resp.SelectSingleNode("/RESPUESTA/ERROR").InnerText.Equals("0"))
                return Ok();
            else
            {
                if (resp.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                    return BadRequest(resp.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                else
                    return BadRequest("Error no controlado. Por favor verificar información enviada.");
            }
        }
    }
}
