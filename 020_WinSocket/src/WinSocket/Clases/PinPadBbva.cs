/*
 * Sends a request to a BBVA pin pad through an external integration program that exchanges files.
 * EnviaTramaPinPadBbva deletes the stale input file and every file in the output folder, starts
 * the program and writes the request to vinput.eft. It then polls the output folder once per
 * second and takes the first file found as the reply. In simulation mode it only waits and reads a
 * prepared reply. A reply whose second comma-separated field is a valid file name is also stored
 * under CarpetaRespuestas, where TraerTramaPinPadBbva can later find it by the same key.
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
   class PinPadBbva    {
      

        public PinPadBbva()
        {
        }



        /// <summary>
        /// Returns the reply with CRLF pairs removed. It returns "-1" when no reply arrives in
        /// time, when old files cannot be deleted, or when any exception occurs. Folder settings
        /// are joined to file names by plain concatenation, so each one must end with a path
        /// separator.
        /// </summary>
        public string EnviaTramaPinPadBbva(string sTramaIn)
        {

           
            String statusText = "-1";

            try
            {
                we7Trace.GetInstance.escribir(3, "EnviaTramaPinPadBbva", "ENTRA");


                int iReintentosLeerOutput;
                // When the ReintentosLeerOutputBbva key is missing, three read attempts are made.
                // A value that is present but not numeric makes int.Parse throw, and the method
                // returns "-1".
                if (ConfigurationManager.AppSettings["ReintentosLeerOutputBbva"] == null)
                    iReintentosLeerOutput = 3;
                else
                    iReintentosLeerOutput = int.Parse(ConfigurationManager.AppSettings["ReintentosLeerOutputBbva"].ToString());


                // TimeOutBbva is required: if the key is missing, ToString on null throws and the
                // call ends with "-1". The value counts one-second polls, so 30 means a wait of
                // about 30 s after the request is written.
                int iTimeOut = int.Parse(ConfigurationManager.AppSettings["TimeOutBbva"].ToString());


                //Modo prueba
                if (ConfigurationManager.AppSettings["SimulaRespuestaBbva"].ToString() == "true")
                {
                    // Simulation runs only when SimulaRespuestaBbva is exactly "true",
                    // case-sensitive. It waits TimeOutSimulacionBbva seconds (5 gives 5000 ms) and
                    // then reads the first file in the simulation folder, which must hold at least
                    // one file.
                    Thread.Sleep(int.Parse(ConfigurationManager.AppSettings["TimeOutSimulacionBbva"].ToString()) * 1000);
                    statusText = System.IO.File.ReadAllText(System.IO.Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutBbvaSimulacion"].ToString())[0]);
                    statusText = statusText.Replace("\r\n", "");
                }
                else
                {

                    // The previous request file is removed, so only the request written below is
                    // present in the input folder. If the delete fails, the call returns "-1"
                    // before the program is started.
                    if (System.IO.File.Exists(ConfigurationManager.AppSettings["CarpetaInBbva"].ToString() + "vinput.eft") == true)
                    {
                        try
                        {
                            we7Trace.GetInstance.escribir(3, "EnviaTramaPinPadBbva", "Borra archivo de entrada si existe");
                            File.Delete((ConfigurationManager.AppSettings["CarpetaInBbva"].ToString() + "vinput.eft"));
                        }
                        catch (Exception exDelInput)
                        {
                            we7Trace.GetInstance.escribir(3, "EnviaTramaPinPadBbva", "RTE - No se ha podido borrar el ultimo archivo de entrada: " + ConfigurationManager.AppSettings["CarpetaInBbva"].ToString() + "vinput.eft" + " | "+ exDelInput.Message);
                            System.Console.WriteLine("RTE - No se ha podido borrar el ultimo archivo de entrada: " + ConfigurationManager.AppSettings["CarpetaInBbva"].ToString() + "vinput.eft" + " | " + exDelInput.Message);
                            return statusText;
                        }
                    }

                    // Every old file in the output folder is deleted here, one at a time, so
                    // none of them can later be taken for the new reply.
                    while (Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutBbva"].ToString()).Count() > 0)
                    {
                        try
                        {
                            we7Trace.GetInstance.escribir(3, "EnviaTramaPinPadBbva", "Borra archivo de respuesta si existe");
                            // A single failed delete returns "-1" at once. The remaining output
                            // files stay in place and the program is not started.
                            File.Delete(Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutBbva"].ToString())[0]);
                        }
                        catch (Exception exDelInput)
                        {
                            we7Trace.GetInstance.escribir(3, "EnviaTramaPinPadBbva", "RTE - No se ha podido borrar el ultimo archivo de respuesta al inicio: " + Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutBbva"].ToString())[0] + " | " + exDelInput.Message);
                            System.Console.WriteLine("RTE - No se ha podido borrar el ultimo archivo de respuesta al inicio: " + Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutBbva"].ToString())[0] + " | "+ exDelInput.Message);
                            return statusText;
                        }
                    }

                    


                    string sAppIntegracionBbva = ConfigurationManager.AppSettings["AppIntegracionBbva"].ToString();
                    // The setting holds the full path of the program and is split at the last
                    // backslash into working directory and file name: C:\Apps\Int\app.exe gives
                    // C:\Apps\Int and app.exe. A value without a backslash makes Substring throw,
                    // and the call returns "-1".
                    String sRutaApp = sAppIntegracionBbva.Substring(0, sAppIntegracionBbva.LastIndexOf("\\"));
                    String sNombreAppExe = sAppIntegracionBbva.Substring(sAppIntegracionBbva.LastIndexOf("\\") + 1);

                    we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBbva", "Inicia aplicacion de control de interface: " + sAppIntegracionBbva);
                    ProcessStartInfo Info = new ProcessStartInfo();
                    Info.WorkingDirectory = sRutaApp;
                    Info.FileName = sNombreAppExe;
                    // The program is started without waiting for it to exit. The 2 s pause that
                    // follows runs before the request file is written.
                    Process.Start(Info);

                    Thread.Sleep(2000);


                    we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBbva", "Trama de envio PinPad=" + sTramaIn);
                    // Writing vinput.eft is the actual send. Any file that later appears in
                    // CarpetaOutBbva is taken as the reply.
                    System.IO.File.WriteAllText(ConfigurationManager.AppSettings["CarpetaInBbva"].ToString() + "vinput.eft", sTramaIn);



                    we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBbva", "Inicia ciclo de espera por respuesta");

                    //iTimeOut reintentos x 1 segundo
                    for (int i = 0; i < iTimeOut; i++)
                    {
                        // The one-second sleep comes before each check, so even a fast reply is
                        // seen no sooner than 1 s after the request is written.
                        Thread.Sleep(1000);

                        if (Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutBbva"].ToString()).Count() > 0)
                        {
                            we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBbva", "Encontro archivo de respuesta");
                            //iReintentosLeerOutput reintentos por 0.5 segundo
                            for (int iRteoLecturaOutput = 1; iRteoLecturaOutput <= iReintentosLeerOutput; iRteoLecturaOutput++)
                            {
                                try
                                {
                                    we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBbva", "Inicia ciclo de reintentos para leer la respuesta, reintento " + iRteoLecturaOutput);

                                    we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBbva", "Lee archivo de respuesta del pago/reverso");

                                    //obtiene la ruta del archivo de respuesta

                                    String sArchivoOutput = System.IO.Directory.GetFiles(ConfigurationManager.AppSettings["CarpetaOutBbva"].ToString())[0];

                                    // The first listed file is chosen before this pause, so the
                                    // same path is both read and deleted.
                                    Thread.Sleep(1000);

                                    // If ReadAllText throws, for example because the file is still
                                    // in use, the catch waits 500 ms and the next attempt lists
                                    // the folder again. If every attempt fails, statusText is
                                    // still "-1".
                                    statusText = System.IO.File.ReadAllText(sArchivoOutput);
                                    statusText = statusText.Replace("\r\n", "");
                                    Thread.Sleep(2000);
                                    try
                                    {
                                        we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBbva", "Borra el archivo de respuesta");
                                        // Delete failures are only logged, and the reply already
                                        // read is kept. A second delete attempt, after 2 s, runs
                                        // only if the file still exists.
                                        System.IO.File.Delete(sArchivoOutput);
                                    }
                                    catch (Exception exLatestFileDelete)
                                    {
                                        we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBbva", "RTE - Error al borrar archivo de respuesta: " + sArchivoOutput + " | " + exLatestFileDelete.Message);
                                        System.Console.WriteLine("RTE - Error al borrar archivo de respuesta: " + sArchivoOutput + ", " + exLatestFileDelete.Message);
                                    }
                                    try
                                    {
                                        if (System.IO.File.Exists(sArchivoOutput))
                                        {
                                            Thread.Sleep(2000);
                                            we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBbva", "Borra el archivo de respuesta intento 2");
                                            System.IO.File.Delete(sArchivoOutput);
                                        }
                                    }
                                    catch (Exception exLatestFileDelete)
                                    {
                                        we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBbva", "RTE - Error al borrar archivo de respuesta intento 2: " + sArchivoOutput + " | " + exLatestFileDelete.Message);
                                        System.Console.WriteLine("RTE - Error al borrar archivo de respuesta intento 2: " + sArchivoOutput + ", " + exLatestFileDelete.Message);
                                    }

                                    // Leaves the retry loop after the first successful read, even
                                    // if the file could not be deleted.
                                    break;
                                }
                                catch (Exception Ex)
                                {
                                    we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBbva", "RTE - Lectura archivo de respuesta, reintento " + iRteoLecturaOutput + " | " + Ex.Message);
                                    System.Console.WriteLine("RTE - Lectura archivo output reintento " + iRteoLecturaOutput + " | " + Ex.Message);
                                    Thread.Sleep(500);
                                }
                            }
                            // Polling stops once a file has been found, whether or not it could be
                            // read, so a failed read is not retried on the next second.
                            break;
                        }
                    }
                }

                we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBbva", "Trama de respuesta PinPad=" + statusText);

                // Example: the reply "00,A123,OK" splits into three fields and is saved as
                // A123.txt in CarpetaRespuestas, overwriting any file with that name. A result of
                // "-1" has one field and is not saved.
                String[] sRespuesta = statusText.Split(',');
                if (sRespuesta.Length > 1 && EsNombreArchivoValido(sRespuesta[1]))
                {
                    we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBbva", "Guarde respuesta en CarpetaRespuestas");
                    System.IO.File.WriteAllText(ConfigurationManager.AppSettings["CarpetaRespuestas"].ToString() + sRespuesta[1] + ".txt", statusText);
                }


                we7Trace.GetInstance.escribir(3, "EnviaTramaPinPadBbva", "SALE OK");
                return statusText;

            }
            catch (Exception ex)
            {
                System.Console.WriteLine("RTE Error en EnviaTramaPinPadBbva, " + ex.Message);
                statusText = "-1";

                we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBbva", "Trama de respuesta PinPad=" + statusText);
                we7Trace.GetInstance.escribir(0, "EnviaTramaPinPadBbva", "RTE SALE" + ex.Message);

                return statusText;
            }
        }

        /// <summary>
        /// Looks up a reply saved earlier by EnviaTramaPinPadBbva, using the second comma-separated
        /// field of the input as the key: "X,A123" reads CarpetaRespuestas + "A123.txt". Returns
        /// the file text, a "no existe archivo" message with the path, a "trama erronea" message
        /// with the input, or "-1" if an exception (such as from a null input) ends the method.
        /// </summary>
        public string TraerTramaPinPadBbva(string sTramaIn)
        {


            String statusText = "";

            we7Trace.GetInstance.escribir(0, "TraerTramaPinPadBbva", "Trama de entrada PinPad= " + sTramaIn);


            try
            {
                String[] sRespuesta = sTramaIn.Split(',');
                if (sRespuesta.Length > 1 && EsNombreArchivoValido(sRespuesta[1]))
                {
                   
                    String sArchivoRespuesta = ConfigurationManager.AppSettings["CarpetaRespuestas"].ToString() + sRespuesta[1] + ".txt";

                    we7Trace.GetInstance.escribir(0, "TraerTramaPinPadBbva", "Buscar= " + sArchivoRespuesta);

                    if (System.IO.File.Exists(sArchivoRespuesta))
                    {
                        we7Trace.GetInstance.escribir(0, "TraerTramaPinPadBbva", "Existe");
                        statusText = System.IO.File.ReadAllText(sArchivoRespuesta);
                    }

                    else
                    {
                        we7Trace.GetInstance.escribir(0, "TraerTramaPinPadBbva", "No existe");
                        statusText = "no existe archivo: " + sArchivoRespuesta;
                    }
                }
                else
                {
                    we7Trace.GetInstance.escribir(0, "TraerTramaPinPadBbva", "Existe erronea");
                    statusText = "trama erronea: " + sTramaIn;
                }

                

            }


            catch (Exception ex)
            {
                System.Console.WriteLine("RTE Error en TraerTramaPinPadBbva, " + ex.Message);
                statusText = "-1";

                we7Trace.GetInstance.escribir(0, "TraerTramaPinPadBbva", "Trama de respuesta PinPad=" + statusText);
                we7Trace.GetInstance.escribir(0, "TraerTramaPinPadBbva", "RTE SALE" + ex.Message);
            }

            return statusText;
        }

        /// <summary>
        /// Rejects null, empty, and any name that contains a character listed by
        /// Path.GetInvalidFileNameChars, which includes the directory separators, so the key is
        /// used only as a single file name.
        /// </summary>
        private static bool EsNombreArchivoValido(string sNombre)
        {
            return !String.IsNullOrEmpty(sNombre) && sNombre.IndexOfAny(Path.GetInvalidFileNameChars()) < 0;
        }

    }
}
