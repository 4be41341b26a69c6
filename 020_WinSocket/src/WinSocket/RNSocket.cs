/*
 * Runs a local WebSocket gateway through which a client on the same machine reaches device,
 * payment, printing and password handlers. When AppId is set, construction first kills and
 * relaunches the browser app. It then prunes old dated JSON folders, connects the scanner and
 * starts a Fleck server on 127.0.0.1. Each message is a JSON object whose "Servicio" entry names
 * an operation path; validarOperacion splits it into a route and a last segment and calls the
 * matching handler. The handler's string is sent back on the same connection. Printed sales and
 * SAVEDATA payloads are written to disk, and trace files are pruned on each message.
 */
using Fleck;
using Fleck.Samples.ConsoleApp;
using Fleck.Samples.ConsoleApp.Clases;
using Microsoft.PointOfService;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using fenvaLioWin.Clases;
using ServGenerales.Negocio.RNStimulsoft;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using System.Net.NetworkInformation;
using System.Threading;
using System.Web;
using System.Xml;
using Trace;
using WinSocket.Clases;

namespace WinSocket
{
    class RNSocket
    {
        public PosCommon posCommon;
        /// <summary>
        /// This value is read when the object is created, so a missing PathArchivoTrace makes
        /// construction throw. guardarTransaccion joins it to a file name without adding a
        /// separator, so the setting must end with one.
        /// </summary>
        public string pathSaveData = ConfigurationManager.AppSettings["PathArchivoTrace"].ToString();

        private Scan oScan = new Scan();

        /// <summary>
        /// operacionesAlAbrir runs before Principal, so the browser app is relaunched and old
        /// folders are pruned before the scanner connects and the server starts listening.
        /// </summary>
        public RNSocket()
        {
            operacionesAlAbrir();
            Principal();
        }
        private void Principal()
        {
            string Ticket = string.Empty;
            string response = string.Empty;
            //Auto-Connect with the device

            Trace.we7Trace.GetInstance.escribir((int)TipoTrace.DEBUG, "Principal", "Entro");

            ScanLoop();

            // 8181 is used when PortSocket is absent.
            var port = (ConfigurationManager.AppSettings["PortSocket"] != null) ? ConfigurationManager.AppSettings["PortSocket"].ToString() : "8181";
            Trace.we7Trace.GetInstance.escribir((int)TipoTrace.ERROR, "Principal", "Port:" + port);
            try
            {
                FleckLog.Level = Fleck.LogLevel.Debug;
                var allSockets = new List<IWebSocketConnection>();
                var server = new WebSocketServer("ws://127.0.0.1:" + port);

                server.Start(socket =>
                {
                    socket.OnOpen = () =>
                    {
                        Console.WriteLine("Open!");
                        allSockets.Add(socket);
                    };
                    socket.OnClose = () =>
                    {
                        Console.WriteLine("Close!");
                        allSockets.Remove(socket);
                    };
                    socket.OnMessage = message =>
                    {
                        String messageReceived = String.Empty;

                        Console.WriteLine(message);

                        try
                        {
                            // Only the length of the message is logged; the ?. keeps a null
                            // message from throwing here.
                            Trace.we7Trace.GetInstance.escribir((int)TipoTrace.ERROR, "Principal", "validarOperacion:" + message?.Length);
                            messageReceived = validarOperacion(message);
                            Console.WriteLine(messageReceived);
                        }
                        catch (Exception e)
                        {
                            Trace.we7Trace.GetInstance.escribir((int)TipoTrace.ERROR, "Principal", "Excepción:" + e.Message);
                            messageReceived = "Error de parseo";
                            Console.WriteLine("Excepción: " + e.Message);

                            // On an exception the client receives two frames: first the exception
                            // message, then "Error de parseo" from the Send below.
                            socket.Send(e.Message);
                        }

                        // A handler that leaves respuesta empty, such as IMPSOCKET, SAVEDATA,
                        // LOGM3Procesos or an unknown operation, produces an empty reply.
                        socket.Send(messageReceived);
                    };
                });


            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir((int)TipoTrace.INFORMACION, "Principal Error", e.Message);
            }

            Trace.we7Trace.GetInstance.escribir((int)TipoTrace.DEBUG, "Principal", "Salio");
        }
        private string validarOperacion(string trama)
        {
            //criterio {Servicio:[{flujo},...n]}
            Servicio servicio;
            string respuesta = string.Empty;
            string metodo = string.Empty;
            string flujo = string.Empty;
            // Trace cleanup runs on every request before parsing, so even a malformed message
            // triggers it.
            ControlTraceFiles();
            
            JObject oTramaLecturaWinsocket = JObject.Parse(trama);
            // A message without a "Servicio" key makes ToString on null throw; OnMessage catches
            // that and returns the message to the client.
            servicio = JsonConvert.DeserializeObject<Servicio>(oTramaLecturaWinsocket["Servicio"].ToString());
            // For "Dispositivo/Huellero/DigitalPersona/Autenticacion", flujo is "Autenticacion"
            // and metodo becomes "Dispositivo/Huellero/DigitalPersona". For a single-segment
            // "MPOS", flujo is "MPOS" and, with no "/MPOS" to remove, metodo stays "MPOS". Replace
            // removes every occurrence of "/"+flujo, not only the last.
            flujo = servicio.operacion.Split('/')[servicio.operacion.Split('/').Length - 1];
            //Quita el ultimo / para que quede solo la ruta
            metodo = servicio.operacion.Replace("/"+flujo,"");

            Trace.we7Trace.GetInstance.escribir((int)TipoTrace.INFORMACION, "Entro", metodo);

            // Routes compare exactly, including case; an operation that matches no case returns
            // the empty respuesta.
            switch (metodo)
            {
                case "Dispositivo/Huellero/DigitalPersona":
                    DigitalPersona oDigitalPersona = new DigitalPersona();
                    switch (flujo)
                    {
                        case "Autenticacion":
                            Parametro cedulaAuth = servicio.encontrarParametro("cedula");
                            Parametro posicionAuth = servicio.encontrarParametro("posicion");
                            Parametro templateAuth = servicio.encontrarParametro("huella");

                            // All three parameters must be present; otherwise a message is
                            // returned instead of calling the validator.
                            if (cedulaAuth != null && templateAuth != null && posicionAuth != null)
                            {
                                respuesta =
                                    oDigitalPersona.validarAutenticacion(
                                        cedulaAuth.valor,
                                        posicionAuth.valor,
                                        templateAuth.valor);
                            }
                            else
                            {
                                respuesta = "Faltan parametros para realizar la autenticación";
                            }
                            break;
                    }
                    break;

                case "MPOS":
                    MPos ompos = new MPos(servicio);
                    // MPOS gets the shared posCommon, the same object passed to the scanner
                    // connection.
                    respuesta = ompos.GetInformacion(this.posCommon).ToString();
                    break;

                case "IMPRESION":
                    Impresion oimp = new Impresion(servicio);
                    respuesta = oimp.GetInformacion().ToString();
                    break;

                case "IMPSOCKET":
                    Trace.we7Trace.GetInstance.escribir((int)TipoTrace.INFORMACION, "Imprimir", "");
                    RNStimulsoft oRNTicket = new RNStimulsoft();
                    try
                    {
                        // IMPSOCKET reads the raw JSON by position: the first parametro entry must
                        // carry Data and the second must carry MRT.
                        string fJson = oTramaLecturaWinsocket["Servicio"]["parametros"]["parametro"][0]["Data"].ToString();
                        Trace.we7Trace.GetInstance.escribir((int)TipoTrace.DATOS, "Data", fJson);
                        string fMrt = oTramaLecturaWinsocket["Servicio"]["parametros"]["parametro"][1]["MRT"].ToString();
                        Trace.we7Trace.GetInstance.escribir((int)TipoTrace.DATOS, "MRT", fMrt);

                        // When RawKind is missing, the empty string fails int.Parse. The catch
                        // below logs that, and nothing is printed or saved.
                        string mRRawKind = ConfigurationManager.AppSettings["RawKind"] != null ? ConfigurationManager.AppSettings["RawKind"].ToString() : "";
                        PaperSize paper = new PaperSize();
                        paper.RawKind = int.Parse(mRRawKind);
                        if (fJson != null || fMrt != null)
                        {
                            XmlDocument x = oRNTicket.generateReportToPrintRollPaper(fJson, fMrt, false, 1, paper, "");
                            // The sale is saved after the report call returns, using the Venta
                            // object nested under Data.Data of the first parameter. Any failure is
                            // logged, and the client still gets an empty reply.
                            saveFile(DateTime.Now, oTramaLecturaWinsocket["Servicio"]["parametros"]["parametro"][0]["Data"]["Data"]["Venta"]);
                            Trace.we7Trace.GetInstance.escribir((int)TipoTrace.INFORMACION, "Imprimir Salio", "");
                        }
                        else
                        {
                            Trace.we7Trace.GetInstance.escribir((int)TipoTrace.ERROR, "Imprimir Error", "fJson o fMrt es null");
                        }

                    }
                    catch (Exception e)
                    {
                        Trace.we7Trace.GetInstance.escribir((int)TipoTrace.ERROR, "Imprimir Error", e.Message);
                    }

                    break;

                case "PINPADMIT":
                    PinpadMit oIntegracionPinPadMit = new PinpadMit();
                    // Each payment-terminal branch passes the single "trama" value to its
                    // integration and returns that reply unchanged; MERCADOPAGO, for example,
                    // yields "-1" when its exchange fails.
                    respuesta = oIntegracionPinPadMit.EnviaTramaPinPad(
                        servicio.encontrarParametro("trama").valor);

                    break;
                case "PINPADYASTAS":
                    WinSocket.Clases.PinPadYastas oIntegracionPinPadYatas = new WinSocket.Clases.PinPadYastas();
                    respuesta = oIntegracionPinPadYatas.EnviaTramaPinPadYastas(
                        servicio.encontrarParametro("trama").valor);
                    break;
                case "PINPADBBVA":
                    WinSocket.Clases.PinPadBbva PinPadBbva = new WinSocket.Clases.PinPadBbva();
                    respuesta = PinPadBbva.EnviaTramaPinPadBbva(servicio.encontrarParametro("trama").valor);
                    break;
                case "V-PINPADBBVA":
                    WinSocket.Clases.PinPadBbva oPinPadBbva = new WinSocket.Clases.PinPadBbva();
                    // V-PINPADBBVA uses the same class as PINPADBBVA but calls
                    // TraerTramaPinPadBbva instead of the sending method.
                    respuesta = oPinPadBbva.TraerTramaPinPadBbva(servicio.encontrarParametro("trama").valor);
                    break;
                case "MERCADOPAGO":
                    WinSocket.Clases.MercadoPago oMercadoPagoBbva = new WinSocket.Clases.MercadoPago();
                    respuesta = oMercadoPagoBbva.EnviaTramaMercadoPago(servicio.encontrarParametro("trama").valor);
                    break;

                case "TAMIGA":

                    TarAmiga oTarAmiga = new TarAmiga();
                    respuesta = oTarAmiga.EnviarWebPostTarjetaAmiga(
                        servicio.encontrarParametro("trama").valor);

                    break;
                case "CLAVE":
                    ValidarClave oValidarClave = new ValidarClave();
                    // Parameters are passed in the order CLAVE1, CLAVE2, PERSONA.
                    respuesta = oValidarClave.ValidacionClave(
                                    servicio.encontrarParametro("CLAVE1").valor,
                                    servicio.encontrarParametro("CLAVE2").valor,
                                    servicio.encontrarParametro("PERSONA").valor);

                    break;

                case "Utilidades":

                    switch (flujo)
                    {
                        case "Hola Mundo":
                            Parametro nombre = servicio.encontrarParametro("nombre");

                            if (nombre != null)
                                respuesta = "Hola " + nombre.valor;
                            else
                                respuesta = "No hay parametro de nombre";
                            break;
                    }

                    break;
                #region Nhubexm3  OK
                case "LOGM3Procesos":
                    //Sobre entendemos que es un solo parámetro 

                    LogM3Procesos M3Procesos = new LogM3Procesos();
                    Parametro M3Proceso = servicio.encontrarParametro("M3Proceso");

                    M3Procesos.AddToLog(M3Proceso.valor);

                    break;

                case "SAVEDATA":
                    // guardar venta en json por id de transaccion (orden de compra)
                    // recibe transaccion 
                    //formatear pa json
                    //guardar file
                    Parametro tData = servicio.encontrarParametro("Data");
                    // The Data parameter holds JSON text, which is parsed here; guardarTransaccion
                    // then reads Data.IdM3 from it to name the file.
                    JObject fData = JObject.Parse(tData.valor);

                    guardarTransaccion(fData);
                    
                    break;
                #endregion Nhubexm3

                case "ECHO":
                    // ECHO answers "OK" without touching any device or file.
                    respuesta = "OK";
                    break;
            }
            return respuesta;
        }

        /// <summary>
        /// Borra los archivos de traza con más de 10 días
        /// </summary>
        private static void ControlTraceFiles()
        {
            // Any error, such as a missing folder or a locked file, is swallowed; it also stops
            // the loop, so the remaining files wait for the next request.
            try
            {
                DateTime fechaArchivo;
                int diasConservar = 10;
                if (ConfigurationManager.AppSettings["PathArchivoTrace"] == null)
                    return;

                if (Directory.GetFiles(ConfigurationManager.AppSettings["PathArchivoTrace"].ToString()).Count() > 0)
                {
                    foreach (string archivo in Directory.GetFiles(ConfigurationManager.AppSettings["PathArchivoTrace"].ToString()))
                    {
                        fechaArchivo = File.GetLastWriteTime(archivo);
                        DateTime hoy = DateTime.Today;
                        // Ages count whole days from today's midnight back to the last write. A
                        // file written 10 days ago at 15:00 is 9.375 days old, which truncates to
                        // 9, so it is kept; one written 11 days ago counts as 10 and is deleted.
                        int diasArchivo = (hoy - fechaArchivo).Days;
                        if (diasArchivo >= diasConservar)
                        {
                            File.Delete(archivo);
                        }
                    }
                }
            }
            catch
            {
            }
        }

        public void operacionesAlAbrir()
        {
            String AppId = ConfigurationManager.AppSettings["AppId"];
            bool banderaIniciadoFenvalio = true;

            //Si AppId <> null
            if (AppId != null)
            {
                //PRIMERO DETENGO TODO LO APAGO PARA ENCENDERLO LUEGO
                Process[] procesos = Process.GetProcesses();
                foreach (Process proceso in procesos)
                {
                    // Every running chrome process is killed, not only the app window, before the
                    // app is started again.
                    if (proceso.ProcessName == "chrome")
                    {
                        proceso.Kill();
                    }
                    else if (proceso.ProcessName == "WinSocket")
                    {
                        // The flag flips once per WinSocket process, this one included. With a
                        // single instance it ends false and the app starts at once; with two
                        // instances it ends true and the start is delayed two seconds. Both
                        // branches start the app.
                        banderaIniciadoFenvalio = !banderaIniciadoFenvalio;
                    }
                }

                //Inicio programa con AppId
                if (banderaIniciadoFenvalio)
                {
                    Thread.Sleep(2000);
                    iniciarFenvalio(AppId.ToString());
                }
                else
                {
                    iniciarFenvalio(AppId.ToString());
                }
            }
            // Pruning of dated JSON folders runs whether or not AppId is set.
            borrarArchivosAntiguos();
        }

        public void borrarArchivosAntiguos()
        {
            //Cantidad de días que no se toman en cuenta antes de borrar
            string sSaveFilePath = ConfigurationManager.AppSettings["PathJson"].ToString() + "/";
            // PathJson and diasEliminar are required; a missing key throws out of the constructor.
            int cantidadDiasEliminarArchivos = int.Parse(ConfigurationManager.AppSettings["diasEliminar"].ToString());
            if (Directory.Exists(sSaveFilePath))
            {
                string[] directoryDateFolders = Directory.GetDirectories(sSaveFilePath);
                if (directoryDateFolders.Length > 0)
                {
                    foreach (string dirFilesProcessing in directoryDateFolders)
                    {
                        DateTime dateTimeDirectory;
                        // Only subfolders whose names parse as yyyyMMdd, the layout saveFile
                        // creates, are considered; anything else is skipped.
                        if (DateTime.TryParseExact(Path.GetFileName(dirFilesProcessing), "yyyyMMdd", null, System.Globalization.DateTimeStyles.None, out dateTimeDirectory))
                        {
                            // The folder date is midnight of that day and is compared with the
                            // current time. With diasEliminar 7, a folder dated seven days back
                            // exceeds 7 days at any time after midnight, so it is deleted with all
                            // its contents.
                            if (DateTime.Now.Subtract(dateTimeDirectory).TotalDays > cantidadDiasEliminarArchivos)
                                Directory.Delete(dirFilesProcessing, true);
                        }
                        else
                        {
                            continue;
                        }

                    }
                }
            }

        }

        public void iniciarFenvalio(string AppId)
        {
            string param = ConfigurationManager.AppSettings["pathOptions"] != null ? ConfigurationManager.AppSettings["pathOptions"].ToString() : "";
            Process proc = new Process();
            ProcessStartInfo procInfo = new ProcessStartInfo();
            // UseShellExecute lets the shell resolve the bare name "chrome". pathOptions, when
            // set, is appended after the app-id argument.
            procInfo.UseShellExecute = true;
            procInfo.FileName = "chrome";
            procInfo.Arguments = "--disable-features=Translate --app-id=" + AppId + " " + param;
            proc.StartInfo = procInfo;
            proc.Start();
        }
        /// <summary>
        /// Captura de teclado
        /// </summary>
        private void ScanLoop()
        {
            Trace.we7Trace.GetInstance.escribir((int)TipoTrace.DEBUG, "ScanLoop", "Entro");
            try
            {
                // The scanner is connected once with posCommon; a failure is only logged, so the
                // server still starts.
                oScan.Connect(posCommon);
            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir((int)TipoTrace.DEBUG, "ScanLoop", "Entro" + e.Message);
            }

            Trace.we7Trace.GetInstance.escribir((int)TipoTrace.DEBUG, "ScanLoop", "salio");
        }
        /// <summary>
        /// Guardar Data
        /// </summary>
        public void guardarTransaccion(JObject dataAGuardar)
        {
            DateTime rightNow = DateTime.Now;
            string fSaveFileName = String.Empty;
            // The name is pathSaveData + IdM3 + "-" + a stamp of date, minutes, seconds and
            // milliseconds with no hour; for example, 05 min 07.123 s gives " 0507123" after the
            // date. A missing IdM3 gives null, which concatenates as empty. An invalid IdM3 throws
            // before any file is opened.
            fSaveFileName = pathSaveData + nombreArchivoValido(dataAGuardar["Data"]["IdM3"]?.ToString()) + "-" + rightNow.ToString("yyyyMMdd mmssfff") + ".txt";

            if (dataAGuardar != null)
            {
                // abrir
                FileStream archivo = new FileStream(fSaveFileName, FileMode.Create, FileAccess.Write);
                // FileMode.Create creates or truncates the file, so the seek to the end leaves the
                // position at 0 and the JSON replaces any earlier content.
                StreamWriter sw = new StreamWriter(archivo);

                //ir al final del archivo
                sw.BaseStream.Seek(0, SeekOrigin.End);

                // escribir linea
                sw.Write(dataAGuardar);

                //terminar
                sw.Flush();
                // Closing the writer also closes the FileStream under it.
                sw.Close();
            }
        }
        public void saveFile(DateTime rightNow, JToken venta)
        {
            Trace.we7Trace.GetInstance.escribir((int)TipoTrace.INFORMACION, "Imprimir Intento Guardo venta", venta.ToString());
            // Venta must contain IdM3; when it is missing, ToString on null throws and the
            // IMPSOCKET catch logs it.
            Trace.we7Trace.GetInstance.escribir((int)TipoTrace.INFORMACION, "Imprimir Intento Guardo", venta["IdM3"].ToString());
            // Files land in PathJson/yyyyMMdd/, the dated folders that borrarArchivosAntiguos
            // later deletes.
            string sSaveFilePath = ConfigurationManager.AppSettings["PathJson"].ToString() + "/" + rightNow.ToString("yyyyMMdd") + "/";
            Trace.we7Trace.GetInstance.escribir((int)TipoTrace.INFORMACION, "Imprimir Intento Guardo path", sSaveFilePath);
            if (!System.IO.Directory.Exists(sSaveFilePath))
            {
                System.IO.Directory.CreateDirectory(sSaveFilePath);
            }

            // The stamp pattern matches guardarTransaccion but uses a .json extension;
            // WriteAllText overwrites a file of the same name.
            string fSaveFileName = sSaveFilePath + nombreArchivoValido(venta["IdM3"].ToString()) + "-" + rightNow.ToString("yyyyMMdd mmssfff") + ".json";
            System.IO.File.WriteAllText(fSaveFileName, venta.ToString());

            Trace.we7Trace.GetInstance.escribir((int)TipoTrace.INFORMACION, "Imprimir Guardo OK", venta["IdM3"].ToString());
        }

        /// <summary>
        /// Comprueba que el identificador pueda usarse como parte de un nombre de archivo dentro de la carpeta
        /// </summary>
        private static string nombreArchivoValido(string id)
        {
            // Path separators and other characters from GetInvalidFileNameChars are rejected, so
            // the id cannot place the file in another folder. Null is returned unchanged and
            // becomes an empty part of the name.
            if (id != null && id.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
                throw new ArgumentException("Identificador de archivo no válido: " + id);
            return id;
        }
    }
}
