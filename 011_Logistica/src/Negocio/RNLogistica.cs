using System;
using System.Web;
using Newtonsoft.Json.Linq;

namespace Logistica.Negocio
{
    public class RNLogistica
    {
        private readonly string gsIdkatios;

        public RNLogistica(string IdLorrinix)
        {
            this.gsIdkatios = IdLorrinix;
        }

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
    }
}
