/*
 * Sends a request to a Billpocket pin pad through an external integration program that exchanges
 * files. The old vinput.txt and every file in CarpetaOutBillpocket are deleted, the program is
 * started, and the request is written to vinput.txt. The output folder is then polled once per
 * second, and the first file that appears is read as the reply and deleted. In simulation mode the
 * method only waits and reads the first file of a simulation folder. Unlike PinPadBbva, this class
 * stores no copy of the reply.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Configuration;
using Trace;


namespace WinSocket.Clases
{
   class PinPadBillpocket    {
      

        public PinPadBillpocket()
        {
        }



        /// <summary>
        /// Returns the reply with CRLF pairs removed, or "-1" on any failure. Folder settings are
        /// joined to file names by concatenation, so each one must end with a path separator.
        /// </summary>
        public string EnviaTramaPinPadBillpocket(string sTramaIn)
        {

           
            String statusText = "-1";

            try
            {
                we7Trace.GetInstance.escribir(3, "EnviaTramaPinPadBillpocket", "ENTRA");


                int iReintentosLeerOutput;
                // Without ReintentosLeerOutputBillpocket, three read attempts are made.
                // TimeOutBillpocket has no default: a missing key throws, and the method returns
                // "-1".
                if (ConfigurationManager.AppSettings["ReintentosLeerOutputBillpocket"] == null)
                    iReintentosLeerOutput = 3;
                else
                    iReintentosLeerOutput = int.Parse(ConfigurationManager.AppSettings["ReintentosLeerOutputBillpocket"].ToString());


                int iTimeOut = int.Parse(ConfigurationManager.AppSettings["TimeOutBillpocket"].ToString());


                //Modo prueba
                if (ConfigurationManager.AppSettings["SimulaRespuestaBillpocket"].ToString() == "true")
                {
                    // Only the exact text "true" turns on simulation. TimeOutSimulacionBillpocket
                    // is in seconds, so 3 means a 3000 ms wait before the prepared reply is read.
                    Thread.Sleep(int.Parse(ConfigurationManager.AppSettings["TimeOutSimulacionBillpocket"].ToString()) * 1000);
                    statusText = System.IO.File.ReadAllText(System.IO.Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutSimulacionBillpocket"].ToString())[0]);
                    statusText = statusText.Replace("\r\n", "");
                }
                else
                {


                    if (System.IO.File.Exists(ConfigurationManager.AppSettings["CarpetaInBillpocket"].ToString() + "vinput.txt") == true)
                    {
                        try
                        {
                            // If the old request file cannot be removed, the call returns "-1"
                            // before the program is started.
                            File.Delete((ConfigurationManager.AppSettings["CarpetaInBillpocket"].ToString() + "vinput.txt"));
                        }
                        catch (Exception exDelInput)
                        {
                            System.Console.WriteLine("No se ha podido borrar el ultimo archivo de entrada: " + System.IO.Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaInBillpocket"].ToString())[0] + ", " + exDelInput.Message);
                            return statusText;
                        }
                    }

                    // The list of output files is taken once, before any delete. The first delete
                    // that fails returns "-1", leaving the later files in place and starting
                    // nothing.
                    foreach (string sArchivoOut in Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutBillpocket"].ToString()))
                    {
                        try
                        {
                            File.Delete(sArchivoOut);
                        }
                        catch (Exception exDelInput)
                        {
                            System.Console.WriteLine("No se ha podido borrar el ultimo archivo de respuesta al inicio: " + Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutBillpocket"].ToString())[0] + ", " + exDelInput.Message);
                            return statusText;
                        }
                    }
                    
                    

                        string sAppIntegracionBillpocket = ConfigurationManager.AppSettings["AppIntegracionBillpocket"].ToString();
                        // The configured full path is split at its last backslash into working
                        // directory and executable name. A path without a backslash makes
                        // Substring throw, and the call returns "-1".
                        String sRutaApp = sAppIntegracionBillpocket.Substring(0, sAppIntegracionBillpocket.LastIndexOf("\\"));
                        String sNombreAppExe = sAppIntegracionBillpocket.Substring(sAppIntegracionBillpocket.LastIndexOf("\\") + 1);

                        ProcessStartInfo Info = new ProcessStartInfo();
                        Info.WorkingDirectory = sRutaApp;
                        Info.FileName = sNombreAppExe;
                        Process.Start(Info);

                        // The program is started without waiting for it to exit, and the request
                        // is written 2 s later.
                        Thread.Sleep(2000);


                        we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBillpocket", "Trama de envio PinPad=" + sTramaIn);
                        // Writing the request file is the send. Any file that later appears in
                        // CarpetaOutBillpocket is treated as its reply.
                        System.IO.File.WriteAllText(ConfigurationManager.AppSettings["CarpetaInBillpocket"].ToString() + "vinput.txt", sTramaIn);

                        //iTimeOut reintentos x 1 segundo
                        for (int i = 0; i < iTimeOut; i++)
                        {
                            // Example: with TimeOutBillpocket set to 45, the loop checks 45 times
                            // at 1 s intervals, so about 45 s without a reply leaves statusText at
                            // "-1".
                            Thread.Sleep(1000);

                            if (Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutBillpocket"].ToString()).Count() > 0)
                            {
                                //iReintentosLeerOutput reintentos por 0.5 segundo
                                for (int iRteoLecturaOutput = 1; iRteoLecturaOutput <= iReintentosLeerOutput; iRteoLecturaOutput++)
                                {
                                    try
                                    {
                                        // Each attempt lists the folder again and reads its first
                                        // file. A failed read waits 500 ms before the next
                                        // attempt, and if all attempts fail, statusText stays
                                        // "-1".
                                        statusText = System.IO.File.ReadAllText(System.IO.Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutBillpocket"].ToString())[0]);
                                        statusText = statusText.Replace("\r\n", "");
                                        Thread.Sleep(1000);
                                        try
                                        {
                                            // The folder is listed again here, so the file deleted
                                            // is whichever one is first 1 s after the read. A
                                            // failed delete is only written to the console, and
                                            // the reply is kept.
                                            System.IO.File.Delete(System.IO.Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutBillpocket"].ToString())[0]);
                                        }
                                        catch (Exception exLatestFileDelete)
                                        {
                                            System.Console.WriteLine("No se ha podido borrar el ultimo archivo de respuesta al final: " + System.IO.Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutBillpocket"].ToString())[0] + ", " + exLatestFileDelete.Message);
                                        }

                                        break;
                                    }
                                    catch (Exception Ex)
                                    {
                                        System.Console.WriteLine("Lectura archivo output reintento | " + iRteoLecturaOutput.ToString() + " | " + Ex.Message);
                                        Thread.Sleep(500);
                                    }
                                }
                                // Polling stops as soon as a file has been seen, whether or not
                                // any read attempt succeeded.
                                break;
                            }
                        }
                    }



               
                
                we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBillpocket", "Trama de respuesta PinPad=" + statusText);
                we7Trace.GetInstance.escribir(3, "EnviaTramaPinPadBillpocket", "SALE OK");
                return statusText;

            }
            catch (Exception ex)
            {
                System.Console.WriteLine("RTE Error en EnviaTramaPinPadBillpocket, " + ex.Message);
                statusText = "-1";

                we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBillpocket", "Trama de respuesta PinPad=" + statusText);
                we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBillpocket", "RTE SALE" + ex.Message);

                return statusText;
            }
        }
        
    }
}
