/*
 * Sends a request to a Yastas pin pad through an external integration program that exchanges
 * files. The old vinput.eft and every file in CarpetaOutYastas are deleted, the program is started
 * from its configured path, and the request is written to vinput.eft. The output folder is then
 * polled once per second, and the first file found is read as the reply and deleted. In simulation
 * mode the method only waits and reads the first file of a simulation folder. Any exception or
 * failed cleanup returns "-1".
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using Trace;
using System.Configuration;
namespace WinSocket.Clases
{
    class PinPadYastas
    {
        public PinPadYastas()
        {
        
        }

        /// <summary>
        /// Returns the reply with CRLF pairs removed. Folder settings are concatenated directly
        /// with file names, so each one must end with a path separator.
        /// </summary>
        public string EnviaTramaPinPadYastas(string sTramaIn)
        {
            String statusText = "-1";
            try
            {
                we7Trace.GetInstance.escribir(3, "EnviaTramaPinPadYastas", "ENTRO");

                
                int iReintentosLeerOutput;
                // Three read attempts are made when ReintentosLeerOutputYastas is absent.
                // TimeOutYastas and SimulaRespuestaYastas have no default, and a missing key ends
                // the call with "-1".
                if (ConfigurationManager.AppSettings["ReintentosLeerOutputYastas"] == null)
                    iReintentosLeerOutput = 3;
                else
                    iReintentosLeerOutput = int.Parse(ConfigurationManager.AppSettings["ReintentosLeerOutputYastas"].ToString());


                int iTimeOut = int.Parse(ConfigurationManager.AppSettings["TimeOutYastas"].ToString());


                //Modo prueba
                if (ConfigurationManager.AppSettings["SimulaRespuestaYastas"].ToString() == "true")
                {
                    // Simulation needs the exact text "true". The pause lasts
                    // TimeOutSimulacionYastas seconds (4 gives 4000 ms), and the simulation folder
                    // must hold at least one file.
                    Thread.Sleep(int.Parse(ConfigurationManager.AppSettings["TimeOutSimulacionYastas"].ToString()) * 1000);
                    statusText = System.IO.File.ReadAllText(System.IO.Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutYastasSimulacion"].ToString())[0]);
                    statusText = statusText.Replace("\r\n", "");
                }
                else
                {


                    if (System.IO.File.Exists(ConfigurationManager.AppSettings["CarpetaInYastas"].ToString() + "vinput.eft") == true)
                    {
                        try
                        {
                            // If the previous request file cannot be deleted, the method returns
                            // "-1" before anything is started.
                            File.Delete((ConfigurationManager.AppSettings["CarpetaInYastas"].ToString() + "vinput.eft"));
                        }
                        catch (Exception exDelInput)
                        {
                            System.Console.WriteLine("No se ha podido borrar el ultimo archivo de entrada: " + System.IO.Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaInYastas"].ToString())[0] + ", " + exDelInput.Message);
                            return statusText;
                        }
                    }

                    if (Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutYastas"].ToString()).Count() > 0)
                    {
                        try
                        {
                            // All deletes share one try, so the first failure returns "-1" and any
                            // files after it stay in the folder.
                            foreach (string sArchivoOut in Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutYastas"].ToString()))
                                File.Delete(sArchivoOut);
                        }
                        catch (Exception exDelInput)
                        {
                            System.Console.WriteLine("No se ha podido borrar el ultimo archivo de respuesta al inicio: " + System.IO.Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutYastas"].ToString())[0] + ", " + exDelInput.Message);
                            return statusText;
                        }
                    }



                    // The configured value is passed whole to Process.Start with no working
                    // directory set, and the method does not wait for the program to exit.
                    System.Diagnostics.Process.Start(ConfigurationManager.AppSettings["AppIntegracionYastas"].ToString());



                    Thread.Sleep(2000);



                    we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadYastas", "Trama de envio PinPad=" + sTramaIn);
                    // The request is written 2 s after the start. This file is the send, and any
                    // file that later appears in CarpetaOutYastas is taken as the reply.
                    System.IO.File.WriteAllText(ConfigurationManager.AppSettings["CarpetaInYastas"].ToString() + "vinput.eft", sTramaIn);

                    //iTimeOut reintentos x 1 segundo
                    for (int i = 0; i < iTimeOut; i++)
                    {
                        // Example: with TimeOutYastas set to 20, the folder is checked 20 times at
                        // 1 s intervals, so about 20 s without a file returns "-1".
                        Thread.Sleep(1000);

                        if (Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutYastas"].ToString()).Count() > 0)
                        {
                            //iReintentosLeerOutput reintentos por 0.5 segundo
                            for (int iRteoLecturaOutput = 1; iRteoLecturaOutput <= iReintentosLeerOutput; iRteoLecturaOutput++)
                            {
                                try
                                {
                                    // Each attempt reads the first file in a fresh listing. A
                                    // failed read waits 500 ms and then retries; after the last
                                    // failure, statusText is still "-1".
                                    statusText = System.IO.File.ReadAllText(System.IO.Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutYastas"].ToString())[0]);
                                    statusText = statusText.Replace("\r\n", "");
                                    Thread.Sleep(1000);
                                    try
                                    {
                                        // The folder is listed again 1 s after the read and its
                                        // first file is deleted. A failed delete is only printed,
                                        // and the reply already read is returned.
                                        System.IO.File.Delete(System.IO.Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutYastas"].ToString())[0]);
                                    }
                                    catch (Exception exLatestFileDelete)
                                    {
                                        System.Console.WriteLine("No se ha podido borrar el ultimo archivo de respuesta al final: " + System.IO.Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutYastas"].ToString())[0] + ", " + exLatestFileDelete.Message);
                                    }

                                    break;
                                }
                                catch (Exception Ex)
                                {
                                    System.Console.WriteLine("Lectura archivo output reintento | " + iRteoLecturaOutput.ToString() + " | " + Ex.Message);
                                    Thread.Sleep(500);
                                }
                            }
                            // Polling ends once a file has been seen, even if no read attempt
                            // succeeded.
                            break;
                        }
                    }
                }




               
                we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadYastas", "Trama de respuesta PinPad=" + statusText);
                we7Trace.GetInstance.escribir(3, "EnviaTramaPinPadYastas", "SALE");
                return statusText;

            }
            catch (Exception ex)
            {
                System.Console.WriteLine("RTE Error en EnviaTramaPinPadYastas, " + ex.Message);
                statusText = "-1";

                we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadYastas", "Trama de respuesta PinPad=" + statusText);
                we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadYastas", "RTE SALE" + ex.Message);

                return statusText;
            }
        }
      
    }
}
