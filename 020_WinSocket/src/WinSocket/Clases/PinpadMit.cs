using System;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;

namespace WinSocket.Clases
{
    /// <summary>
    /// Sends a request to the MIT integration app as vinput.eft in CarpetaInMit and waits for the
    /// first file in CarpetaOutMit as the reply, like the other pinpad providers.
    /// </summary>
    class PinpadMit
    {
        /// <summary>Returns the reply with CRLF removed, or "-1" on an error or when no reply arrives within TimeOutMit seconds.</summary>
        public string EnviaTramaPinPad(string sTramaIn)
        {
            string statusText = "-1";
            try
            {
                Trace.we7Trace.GetInstance.escribir(3, "EnviaTramaPinPad", "ENTRA");
                string sCarpetaIn = ConfigurationManager.AppSettings["CarpetaInMit"].ToString();
                string sCarpetaOut = ConfigurationManager.AppSettings["CarpetaOutMit"].ToString();
                int iTimeOut = int.Parse(ConfigurationManager.AppSettings["TimeOutMit"].ToString());
                foreach (string sArchivo in Directory.GetFiles(sCarpetaOut))
                    File.Delete(sArchivo);
                File.WriteAllText(sCarpetaIn + "vinput.eft", sTramaIn);
                Process.Start(ConfigurationManager.AppSettings["AppIntegracionMit"].ToString());
                for (int i = 0; i < iTimeOut && statusText == "-1"; i++)
                {
                    Thread.Sleep(1000);
                    string sArchivoOutput = Directory.GetFiles(sCarpetaOut).FirstOrDefault();
                    if (sArchivoOutput != null)
                    {
                        Thread.Sleep(500);
                        statusText = File.ReadAllText(sArchivoOutput).Replace("\r\n", "");
                        File.Delete(sArchivoOutput);
                    }
                }
                Trace.we7Trace.GetInstance.escribir(0, "EnviaTramaPinPad", "Trama de respuesta PinPad=" + statusText);
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "EnviaTramaPinPad", "RTE SALE" + ex.Message);
                statusText = "-1";
            }
            return statusText;
        }
    }
}
