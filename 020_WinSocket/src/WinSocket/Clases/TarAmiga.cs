using System;
using System.Configuration;
using System.Net;
using System.Text;

namespace WinSocket.Clases
{
    /// <summary>
    /// Posts a request to the Tarjeta Amiga card service at UrlTarjetaAmiga and returns its answer.
    /// </summary>
    class TarAmiga
    {
        /// <summary>Returns the service's answer, or "-1" when it cannot be reached.</summary>
        public string EnviarWebPostTarjetaAmiga(string sTramaIn)
        {
            try
            {
                Trace.we7Trace.GetInstance.escribir(0, "EnviarWebPostTarjetaAmiga", "Trama de envio=" + sTramaIn);
                using (WebClient cliente = new WebClient())
                {
                    cliente.Encoding = Encoding.UTF8;
                    cliente.Headers[HttpRequestHeader.ContentType] = "application/json";
                    string respuesta = cliente.UploadString(ConfigurationManager.AppSettings["UrlTarjetaAmiga"].ToString(), sTramaIn);
                    Trace.we7Trace.GetInstance.escribir(0, "EnviarWebPostTarjetaAmiga", "Trama de respuesta=" + respuesta);
                    return respuesta;
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "EnviarWebPostTarjetaAmiga", "RTE SALE" + ex.Message);
                return "-1";
            }
        }
    }
}
