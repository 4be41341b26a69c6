/*
 * Picks the carrier class for quoting and labels by operator name, and holds the shared request
 * path used for tracking. Cotizar and ObtenerGuia create a new RNFedex or RNEstafeta on each call
 * and return its JSON unchanged. EnviarTrama reads a stored frame, fills it and posts it for
 * either carrier.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Xml;
using Newtonsoft.Json.Linq;
using RestSharp;
using WE8Persistencia;

namespace Logistica.Negocio
{
    public class RNLogistica
    {
        private readonly string gsIdkatios;

        public RNLogistica(string IdLorrinix)
        {
            this.gsIdkatios = IdLorrinix;
        }

        /// <summary>
        /// The operator is compared in upper case, so "Estafeta" works. Anything other than FEDEX
        /// or ESTAFETA yields a single RESPUESTA key instead of the carrier answer's shape.
        /// </summary>
        public JObject Cotizar(string sOperador, JObject jParams)
        {
            JObject jRespuesta = new JObject();

            switch (sOperador.ToUpper())
            {
                case "FEDEX":
                    RNFedex objFedex = new RNFedex(gsIdkatios);
                    jRespuesta = objFedex.Cotizar(jParams);
                    break;
                case "ESTAFETA":
                    RNEstafeta objEstafeta = new RNEstafeta(gsIdkatios);
                    jRespuesta = objEstafeta.Cotizar(jParams);
                    break;
                default:
                    jRespuesta = JObject.Parse("{'RESPUESTA': 'NO SE ENCONTRO OPERADOR'}");
                    break;
            }

            return jRespuesta;
        }

        /// <summary>
        /// Dispatches label creation the same way as Cotizar, with the same answer for an unknown
        /// operator.
        /// </summary>
        public JObject ObtenerGuia(string sOperador, JObject jParams)
        {
            JObject jRespuesta = new JObject();

            switch (sOperador.ToUpper())
            {
                case "FEDEX":
                    RNFedex objFedex = new RNFedex(gsIdkatios);
                    jRespuesta = objFedex.ObtenerGuia(jParams);
                    break;
                case "ESTAFETA":
                    RNEstafeta objEstafeta = new RNEstafeta(gsIdkatios);
                    jRespuesta = objEstafeta.ObtenerGuia(jParams);
                    break;
                default:
                    jRespuesta = JObject.Parse("{'RESPUESTA': 'NO SE ENCONTRO OPERADOR'}");
                    break;
            }

            return jRespuesta;
        }

        // Sends the company's frame for a carrier's transaction (Integraciones), filled in with the
        // caller's fields, inside the SOAP envelope given, and answers the carrier's reply.
        internal static XmlDocument EnviarTrama(string sIdkatios, string sConexion, string sTrx, JObject jParams, string sUrl, string sSobre)
        {
            long lnRegistros = 0;
            string sError = "";
            // The connection and transaction names go into the query as given; only the company id
            // has its single quotes doubled.
            string sQuery = "SELECT TramaEntrada FROM Integraciones WITH(NOLOCK) WHERE IdLorrinix = '" + (sIdkatios ?? "").Replace("'", "''") + "' AND Conexion ='" + sConexion + "' AND TRX='" + sTrx + "' for xml auto, TYPE";
            XmlDocument xmlIntegraciones = new GSQL(new conectBD(sIdkatios).getEmpresaBDat()).sql_SeleccionRegistrosXMLV2(sQuery, ref lnRegistros, ref sError);
            // Throws NullReferenceException when no Integraciones element comes back; the Rastreo
            // callers catch it.
            string sTrama = xmlIntegraciones.SelectSingleNode("Integraciones").Attributes["TramaEntrada"].Value;
            foreach (KeyValuePair<string, JToken> oValores in jParams)
            {
                // Values go in as their plain JSON text, with no XML escaping and no date
                // reformatting, so callers must send text that is already valid inside the frame.
                sTrama = sTrama.Replace("@" + oValores.Key, "" + oValores.Value);
            }
            // The filled frame is passed as a Format argument, so braces inside it are kept; only
            // braces in sSobre itself would need doubling.
            IRestResponse response = new RestClient(sUrl).Execute(new RestRequest(Method.POST).AddParameter("text/xml", string.Format(sSobre, sTrama), ParameterType.RequestBody));
            XmlDocument xmlRespuesta = new XmlDocument();
            xmlRespuesta.LoadXml(response.Content);
            Trace.we7Trace.GetInstance.escribir(Trace.we7Trace.nivelTrace.INFO, "Rastreo", "XML RESPUESTA: " + xmlRespuesta.InnerText);
            return xmlRespuesta;
        }
    }
}
