/*
 * Exchanges one payment request with an external integration program through files, and returns
 * its reply or "-1" on failure or timeout. In normal mode it removes any stale input file and
 * every file in the output folder. It then starts the configured program, waits two seconds,
 * writes the request as vinput.eft, and polls the output folder once a second, reading the first
 * file found. A simulation switch skips the program and instead returns the first file of a
 * simulation folder after a configured delay. All folders and the program path come from app
 * settings.
 */
using System;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;

using System.Threading;

namespace WinSocket.Clases
{
    class MercadoPago
    {
        public MercadoPago()
        {
        }
        /// <summary>
        /// Metodo que envia la trama a PinPad y recibe respuesta del PinPad que se deriva en una transacción
        /// </summary>
        /// <param name="sTramaIn">Trama de envio a PinPad</param>
        /// <returns>Trama de respuesta de PinPad en caso de error devuelve -1</returns>
        public string EnviaTramaMercadoPago(string sTramaIn)
        {
            // "-1" is returned on every failure path, and also when the polling loop ends without
            // any output file appearing.
            string rptaMercadoPago = "-1";
            try
            {

                Trace.we7Trace.GetInstance.escribir((int)Trace.TipoTrace.DEBUG, "EnviaTramaMercadoPago", "ENTRA"); 

                int iReintento; 
                // Read retries default to 3 when the key is absent; a present but non-numeric
                // value throws and ends in the outer catch with "-1".
                if (ConfigurationManager.AppSettings["ReintentosLeerOutputMercadoPago"] == null) { iReintento = 3; } else { iReintento = Int32.Parse(ConfigurationManager.AppSettings["ReintentosLeerOutputMercadoPago"].ToString()); }
                // There is no default here: a missing TimeOutMercadoPago makes ToString throw, so
                // the method returns "-1" before touching any file. The value counts one-second
                // polls, so 30 gives about 30 seconds of waiting.
                int iTimeOut = Int32.Parse(ConfigurationManager.AppSettings["TimeOutMercadoPago"].ToString());
             

                if (ConfigurationManager.AppSettings["SimulaRespuestaMercadoPago"].ToString() == "true")
                {
                    // Simulation waits TimeOutSimulacionMercadoPago seconds (5 becomes
                    // Sleep(5000)) and then returns the first file of the simulation folder; an
                    // empty folder makes the [0] index throw, which yields "-1".
                    Thread.Sleep(Int32.Parse(ConfigurationManager.AppSettings["TimeOutSimulacionMercadoPago"].ToString()) * 1000);
                    rptaMercadoPago = File.ReadAllText(Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutMercadoPagoSimulacion"].ToString())[0]);
                    // Only CR LF pairs are removed, so "ABC\r\nDEF\r\n" becomes "ABCDEF" while a
                    // lone "\n" stays.
                    rptaMercadoPago = rptaMercadoPago.Replace("\r\n", "");
                }
                else
                {

                    // The folder setting is joined to the file name with no separator added, so
                    // CarpetaInMercadoPago must end with one. An input file that cannot be removed
                    // aborts with "-1" before the program is started.
                    if (File.Exists(ConfigurationManager.AppSettings["CarpetaInMercadoPago"].ToString() + "vinput.eft"))
                    {
                        try
                        {
                            File.Delete(ConfigurationManager.AppSettings["CarpetaInMercadoPago"].ToString() + "vinput.eft");
                        }
                        catch (Exception e)
                        {
                            Console.WriteLine("No se ha podido borrar el ultimo archivo de entrada: " + Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaInMercadoPago"].ToString())[0] + ", " + e.Message);
                            return rptaMercadoPago;
                        }
                    }
                    // borramos el output que pudiera contener
                    foreach (string sArchivoOut in Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutMercadoPago"].ToString()))
                    {
                        try
                        {
                            // Emptying the output folder first is what lets the loop below treat
                            // any file that appears as this request's reply; a leftover that
                            // cannot be deleted aborts with "-1".
                            File.Delete(sArchivoOut);
                        }
                        catch (Exception e)
                        {
                            Console.WriteLine("No se ha podido borrar el ultimo archivo de respuesta al inicio: " + Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutMercadoPago"].ToString())[0] + ", " + e.Message);
                            return rptaMercadoPago;
                        }
                    }
                    // The program is started before the request file is written, with a two-second
                    // pause between the two steps.
                    Process.Start(ConfigurationManager.AppSettings["AppIntegracionMercadoPago"].ToString());
                    Thread.Sleep(2000);
                    Trace.we7Trace.GetInstance.escribir((int)Trace.TipoTrace.ERROR, "EnviaTramaMercadoPago", "Trama de envio MercadoPago=" + sTramaIn);
                    File.WriteAllText(ConfigurationManager.AppSettings["CarpetaInMercadoPago"].ToString() + "vinput.eft", sTramaIn);

                    // Each pass sleeps before looking, so the first check comes one second after
                    // the request is written. If no file appears, the value is still "-1" but
                    // leaves through the normal exit and its trace lines.
                    for (int i = 0; i < iTimeOut; i++)
                    {
                        Thread.Sleep(1000);
                        if (Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutMercadoPago"].ToString()).Count() > 0)
                        {
                            // A read that throws is retried after 500 ms, up to iReintento times;
                            // if every attempt fails, the value stays "-1".
                            for (int iReintentoLectura = 1; iReintentoLectura <= iReintento; iReintentoLectura++)
                            {
                                try
                                {
                                    rptaMercadoPago = File.ReadAllText(Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutMercadoPago"].ToString())[0]);
                                    rptaMercadoPago = rptaMercadoPago.Replace("\r\n", "");
                                    // The reply is already held before the pause and deletion, so
                                    // a failed delete is only printed and the reply is still
                                    // returned.
                                    Thread.Sleep(1000);
                                    try
                                    {
                                        File.Delete(Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutMercadoPago"].ToString())[0]);
                                    }
                                    catch (Exception e)
                                    {
                                        Console.WriteLine("No se ha podido borrar el ultimo archivo de respuesta al final: " + Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutMercadoPago"].ToString())[0] + ", " + e.Message);
                                    }
                                    break;
                                }
                                catch (Exception e)
                                {
                                    Console.WriteLine("Lectura archivo output reintento | " + iReintentoLectura.ToString() + " | " + e.Message);
                                    Thread.Sleep(500);
                                }
                            }
                            // The polling loop ends as soon as any output file has been seen,
                            // whether or not a read succeeded.
                            break;
                        }
                    }
                }
                Trace.we7Trace.GetInstance.escribir((int)Trace.TipoTrace.ERROR, "EnviaTramaMercadoPago", "Trama de respuesta PinPad=" + rptaMercadoPago);
                Trace.we7Trace.GetInstance.escribir((int)Trace.TipoTrace.DEBUG, "EnviaTramaMercadoPago", "SALE OK");
                return rptaMercadoPago;
            }
            catch (Exception e)
            {
                // Any exception not handled above, such as a missing setting or a failed
                // Process.Start, ends here and turns the result into "-1".
                Console.WriteLine("RTE Error en EnviaTramaMercadoPago, " + e.Message);
                rptaMercadoPago = "-1";
                Trace.we7Trace.GetInstance.escribir((int)Trace.TipoTrace.ERROR, "EnviaTramaMercadoPago", "Trama de respuesta PinPad=" + rptaMercadoPago);
                Trace.we7Trace.GetInstance.escribir((int)Trace.TipoTrace.ERROR, "EnviaTramaMercadoPago", "RTE SALE" + e.Message);
                return rptaMercadoPago;
            }
        }
    }
}
