/*
 * Exposes three POST endpoints that take a company id and a carrier name from the URL and a JSON
 * object from the body, and answer with whatever JSON the carrier classes build. Quoting and label
 * requests go through RNLogistica, which picks RNFedex or RNEstafeta, while tracking picks the
 * carrier class here directly. Each request builds its own objects, so nothing is shared between
 * calls. Every outcome, including an unknown carrier, is sent with HTTP 200.
 */
using System;
using Newtonsoft.Json.Linq;
using System.Net.Http;
using System.Web.Http;
using System.Web.Script.Services;
using System.Data.SqlClient;
using RenveRex;
using Logistica.Negocio;

namespace Logistica.Controllers
{
    [RoutePrefix("Logistica")]
    public class LogisticaController : ApiController
    {
        [HttpPost]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [Route("Cotizar/{sIdkatios}/{sOperador}")]
        public IHttpActionResult Cotizar([FromUri] string sIdkatios, [FromUri] string sOperador, [FromBody] JObject jParams)
        {
            RNLogistica objLogistica = new RNLogistica(sIdkatios);

            JObject jRespuesta = new JObject();

            jRespuesta = objLogistica.Cotizar(sOperador, jParams);

            return Ok(jRespuesta);
        }

        [HttpPost]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [Route("ObtenerGuia/{sIdkatios}/{sOperador}")]
        public IHttpActionResult ObtenerGuia([FromUri] string sIdkatios, [FromUri] string sOperador, [FromBody] JObject jParams)
        {
            RNLogistica objLogistica = new RNLogistica(sIdkatios);

            JObject jRespuesta = new JObject();

            jRespuesta = objLogistica.ObtenerGuia(sOperador, jParams);

            return Ok(jRespuesta);
        }

        [HttpPost]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [Route("Rastreo/{sIdkatios}/{sOperador}")]
        public IHttpActionResult Rastreo([FromUri] string sIdkatios, [FromUri] string sOperador, [FromBody] JObject jParams)
        {
            JObject jRespuesta = new JObject();

            // ToUpper makes the match case-insensitive, so "fedex" and "FedEx" both reach RNFedex.
            switch (sOperador.ToUpper())
            {
                case "FEDEX":
                    RNFedex objFedex = new RNFedex(sIdkatios);
                    jRespuesta = objFedex.Rastreo(jParams);
                    break;
                case "ESTAFETA":
                    RNEstafeta objEstafeta = new RNEstafeta(sIdkatios);
                    jRespuesta = objEstafeta.Rastreo(jParams);
                    break;
                default:
                    jRespuesta = JObject.Parse("{'RESPUESTA': 'NO SE ENCONTRO OPERADOR'}");
                    break;
            }

            return Ok(jRespuesta);
        }
    }
}
