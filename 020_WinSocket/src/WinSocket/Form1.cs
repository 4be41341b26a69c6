/*
 * Runs a local WebSocket service that takes JSON requests, routes each to a device or business
 * handler by its service path, and sends the handler's text result back on the same connection.
 * Principal fills the paper-size list from the default printer, connects the scale scanner and
 * starts the server; every incoming message then goes through validarOperacion. The IMPSOCKET
 * route prints a report, then saves the order JSON through saveFile, while SAVEDATA writes a
 * transaction file through guardarTransaccion. Both writers build their file paths with
 * rutaEnCarpeta. The paper RawKind picked in the list is kept in the app config and is the
 * fallback for printing.
 */
using DPUruNet;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Diagnostics;
using System.Xml;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Xml.Linq;
using Microsoft.PointOfService;
using System.Reflection;
using WinSocket.Clases;
using Fleck.Samples.ConsoleApp.Clases;

namespace WinSocket
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Handed to the scanner connection and to the MPOS handler.
        /// </summary>
        public PosCommon posCommon;
        /// <summary>
        /// Read once at construction from PathArchivoTrace; guardarTransaccion writes under this
        /// folder, and ControlTraceFiles sweeps the same setting's top level.
        /// </summary>
        public string pathSaveData = ConfigurationManager.AppSettings["PathArchivoTrace"].ToString();
        fenvaLioWin.Clases.Scan oScan = new fenvaLioWin.Clases.Scan();
        /// <summary>
        /// Set in Principal when the SimularError setting is exactly "1"; makes IMPSOCKET throw
        /// before printing so the error path can be exercised.
        /// </summary>
        bool bSimularError = false;

        public Form1()
        {
            Trace.we7Trace.GetInstance.escribir(0, "Form1", "Entro");
            // Must run before Principal, which fills listBox1 and label2 and so needs the controls
            // to exist.
            InitializeComponent();
            Principal();
            Trace.we7Trace.GetInstance.escribir(0, "Form1", "Salio");


        }

        private void Principal()
        {
            // A new PrinterSettings reports the paper sizes of the default printer.
            PrinterSettings printerSettings = new PrinterSettings();
            List<PaperData> datas = new List<PaperData>();
            // DisplayMember is set before DataSource so each PaperData shows its Text while Value
            // keeps the RawKind string that button1_Click_2 saves.
            listBox1.DisplayMember = "Text";
            foreach (PaperSize ps in printerSettings.PaperSizes)
            {
                datas.Add(new PaperData { Text = ps.ToString() + " - " + ps.RawKind.ToString(), Value = ps.RawKind.ToString() });
            }
            listBox1.DataSource = datas;
            // Shows the saved RawKind that IMPSOCKET falls back to when the request's
            // configuration carries none.
            label2.Text = ConfigurationManager.AppSettings["RawKind"].ToString();
            Assembly assembly = Assembly.GetExecutingAssembly();
            Version version = (Assembly.GetExecutingAssembly().GetName().Version);
            // Minor is padded to two digits, so version 1.5 shows as "v.1.05".
            Console.WriteLine("fenvaLio ® WinSocket - " + String.Format("v.{0}.{1:00}", version.Major, version.Minor) + " - " + assembly.GetCustomAttribute<AssemblyCopyrightAttribute>().Copyright + "\r\n");
            Text = "fenvaLio ® WinSocket - " + String.Format("v.{0}.{1:00}", version.Major, version.Minor) + " - " + assembly.GetCustomAttribute<AssemblyCopyrightAttribute>().Copyright;
            Trace.we7Trace.GetInstance.escribir(0, "Principal", Environment.NewLine + "===================================================================================================" + Environment.NewLine + this.Text);
            Trace.we7Trace.GetInstance.escribir(0, "Principal", "Entro");
            try
            {
                // A scanner failure is logged and does not stop the socket server from starting
                // below.
                ScanLoop();
            }
            catch(Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(1, "Principal", "Excepción: Instalar Micosfot point of services" + e.Message);
            }

            // Falls back to port 8181 when PortSocket is absent from the config.
            string port = "";
            if (ConfigurationManager.AppSettings["PortSocket"] != null)
                port = ConfigurationManager.AppSettings["PortSocket"].ToString();
            else
                port = "8181";
            Trace.we7Trace.GetInstance.escribir(1, "Principal", "Port:" + port);
            try
            {
                //simular error
                if (ConfigurationManager.AppSettings["SimularError"] != null && ConfigurationManager.AppSettings["SimularError"].ToString() == "1")
                {
                    bSimularError = true;
                }
                Fleck.FleckLog.Level = Fleck.LogLevel.Debug;
                var allSockets = new List<Fleck.IWebSocketConnection>();
                // Binds to the loopback address only, so only clients on this machine can connect.
                var server = new Fleck.WebSocketServer("ws://127.0.0.1:" + port);
                server.Start(socket =>
                {
                    // allSockets is kept in step with open connections as they open and close.
                    socket.OnOpen = () => { Console.WriteLine("Open!"); allSockets.Add(socket); };
                    socket.OnClose = () => { Console.WriteLine("Close!"); allSockets.Remove(socket); };
                    // Each text message is routed through validarOperacion and its result is sent
                    // back as the reply; an empty string is sent when no route produced output.
                    socket.OnMessage = message =>
                    {
                        string messageReceived = string.Empty;
                        Console.WriteLine(message);
                        try
                        {
                            Trace.we7Trace.GetInstance.escribir(1, "Principal", "validarOperacion:" + message);
                            messageReceived = validarOperacion(message);
                            Console.WriteLine(messageReceived);
                        }
                        catch (Exception e)
                        {
                            // When validarOperacion throws, the client gets two messages: the
                            // exception text first, then "Error de parseo".
                            Trace.we7Trace.GetInstance.escribir(1, "Principal", "Excepción:" + e.Message);
                            messageReceived = "Error de parseo";
                            Console.WriteLine("Excepción: " + e.Message);
                            socket.Send(e.Message);
                        }
                        socket.Send(messageReceived);
                    };

                });
            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(2, "Principal Error", e.Message);

            }
            Trace.we7Trace.GetInstance.escribir(0, "Principal", "Salio");
        }

        /// <summary>
        /// Takes the raw request text, whose Servicio.operacion holds a slash path, and returns the
        /// reply text. The last path segment is the operation and the rest selects the handler. Any
        /// exception is logged and an empty string is returned, as it is for unknown routes or
        /// routes that set no message.
        /// </summary>
        private string validarOperacion(string trama)
        {
            string finalMessage = string.Empty;
            // Old trace files are swept on every request before parsing.
            ControlTraceFiles();
            try
            {
                JObject parsedObject = JObject.Parse(trama);
                Servicio servicio = JsonConvert.DeserializeObject<Servicio>(parsedObject["Servicio"].ToString());
                // For "Dispositivo/Huellero/DigitalPersona/Autenticacion" this gives
                // "Autenticacion"; for "ECHO", with no slash, it gives "ECHO".
                string operacion= servicio.operacion.Split('/')[servicio.operacion.Split('/').Length - 1];
                // Removes "/" plus the operation: the example above leaves
                // "Dispositivo/Huellero/DigitalPersona", and "ECHO" stays "ECHO" because "/ECHO"
                // does not occur in it.
                string servicioPorDebajoOperacion = servicio.operacion.Replace("/" + operacion, "");
                Trace.we7Trace.GetInstance.escribir(2, "Entro", servicioPorDebajoOperacion);
                switch (servicioPorDebajoOperacion)
                {

                    case "Dispositivo/Huellero/DigitalPersona":
                        DigitalPersona digitalPersona = new DigitalPersona();
                        switch (operacion)
                        {
                            case "Autenticacion":
                                // All three parameters must be present; otherwise a text listing
                                // the missing parameters is returned instead of calling the
                                // reader.
                                Parametro paramCedula = servicio.encontrarParametro("cedula");
                                Parametro paramIndexPos = servicio.encontrarParametro("posicion");
                                Parametro paramHuella = servicio.encontrarParametro("huella");
                                if (paramCedula != null && paramIndexPos != null && paramHuella != null)

                                    finalMessage = digitalPersona.validarAutenticacion(paramCedula.valor, paramIndexPos.valor, paramHuella.valor);
                                else
                                    finalMessage = "Faltan parametros para realizar la autenticación";
                                break;
                            default:
                                break;
                        }
                        break;
                    case "MPOS"://4CSCALE
                        MPos mpos=new MPos(servicio);
                        finalMessage = mpos.GetInformacion(posCommon).ToString();
                        break;
                    case "IMPRESION"://FENVALIO PRINT
                        fenvaLioWin.Clases.Impresion impresion = new fenvaLioWin.Clases.Impresion(servicio);
                        finalMessage = impresion.GetInformacion().ToString();
                        break;
                    // Prints a report and saves the order; this route never sets finalMessage, so
                    // the reply is empty whether printing succeeds or fails.
                    case "IMPSOCKET":

                        Trace.we7Trace.GetInstance.escribir(2, "Imprimir", "");
                        ServGenerales.Negocio.RNStimulsoft.RNStimulsoft oRNStimulsoft = new ServGenerales.Negocio.RNStimulsoft.RNStimulsoft();
                        JObject json = new JObject();
                        try
                        {
                            // Parameters are read by position: index 0 holds Data, index 1 holds
                            // MRT and index 2 holds Conf; a different order makes the lookups fail
                            // and lands in the catch below.
                            string fJson = parsedObject["Servicio"]["parametros"]["parametro"][0]["Data"].ToString();
                            Trace.we7Trace.GetInstance.escribir(20, "Data", fJson);
                            string fMrt = parsedObject["Servicio"]["parametros"]["parametro"][1]["MRT"].ToString();
                            Trace.we7Trace.GetInstance.escribir(20, "MRT", fMrt);
                            string fJsonConf = parsedObject["Servicio"]["parametros"]["parametro"][2]["Conf"].ToString();
                            Trace.we7Trace.GetInstance.escribir(20, "Configuracion", fJsonConf);
                            json = JObject.Parse(fJsonConf);
                            JObject ordenJson = JObject.Parse(fJson);
                            string mRRawKind = "";
                            int cantCopias = 1;
                            string Validacion = "";
                            string ImpresoraPicking = "";
                            // When Conf gives no RawKind, the saved app setting is used and the
                            // default printer path is taken with one copy.
                            if (json["Impresion"]["RawKind"] == null)
                            {
                                mRRawKind = ConfigurationManager.AppSettings["RawKind"] != null ? ConfigurationManager.AppSettings["RawKind"].ToString() : "";
                            }
                            else
                            {
                                // When RawKind is present, Nombre and NoCopias are read as well,
                                // so Conf must carry all three.
                                mRRawKind = json["Impresion"]["RawKind"].ToString();
                                ImpresoraPicking = json["Impresion"]["Nombre"].ToString();
                                cantCopias = int.Parse(json["Impresion"]["NoCopias"].ToString());
                            }
                            // Validacion is optional; left empty, verificaImp lets the print go
                            // ahead.
                            if (json["Impresion"]["Validacion"] != null)
                            {
                                Validacion = json["Impresion"]["Validacion"].ToString();
                            }
                            PaperSize paper = new PaperSize();
                            // int.Parse throws when no RawKind was found in either source, which
                            // ends in the catch below with nothing printed.
                            paper.RawKind = int.Parse(mRRawKind);
                            if (fJson != null || fMrt != null)
                            {
                                // The simulated error is thrown before any printing or saving, so
                                // no order file is written.
                                if (bSimularError) throw new InvalidOperationException("Error simulado IMPSOCKET");
                                XmlDocument winsokMsj;
                                // An empty printer name prints to the default device; a named
                                // printer prints only when verificaImp accepts the order.
                                if (ImpresoraPicking.Equals(""))
                                {
                                    Trace.we7Trace.GetInstance.escribir(2, "winsok Printer ", ImpresoraPicking + " RawKind: " + mRRawKind);
                                    winsokMsj = oRNStimulsoft.generateReportToPrintRollPaper(fJson, fMrt, false, cantCopias, paper, "");
                                }
                                else
                                {
                                    if (verificaImp(Validacion, ordenJson))
                                    {
                                        Trace.we7Trace.GetInstance.escribir(2, "fenvalio Printer:", ImpresoraPicking + " RawKind: " + mRRawKind);
                                        Trace.we7Trace.GetInstance.escribir(2, "Picking " + ImpresoraPicking.ToString(), "ENTRO OK");
                                        winsokMsj = oRNStimulsoft.generateReportToPrintRollPaper(fJson, fMrt, false, cantCopias, paper, ImpresoraPicking);
                                    }
                                }

                                // Runs after either branch, so the order is saved even when
                                // verificaImp rejected printing on the named printer.
                                saveFile(System.DateTime.Now, parsedObject["Servicio"]["parametros"]["parametro"][0]["Data"]);
                                Trace.we7Trace.GetInstance.escribir(2, "Imprimir Salio", "");
                            }
                            else
                            {
                                Trace.we7Trace.GetInstance.escribir(1, "Imprimir Error", "fJson o fMrt es null");
                            }
                        }
                        catch (Exception e)
                        {
                            // The line number is taken from the first stack frame of the exception
                            // and is 0 when no debug symbols are found.
                            int linea = new System.Diagnostics.StackTrace(e, true).GetFrame(0).GetFileLineNumber();
                            string error = "Linea: " + linea.ToString() + " - Mensaje: " + e.Message;
                            Trace.we7Trace.GetInstance.escribir(0, "Imprimir Error CATCH", error);
                            // A print error brings the form to the front on top of other windows.
                            this.TopMost = true;
                            this.BringToFront();
                        }
                        break;
                    // This and the payment routes below pass the "trama" parameter's value to
                    // their handler and return its result; a missing "trama" throws and ends in
                    // the outer catch with an empty reply.
                    case "PINPADMIT":
                        PinpadMit pinpadMit = new PinpadMit();
                        finalMessage = pinpadMit.EnviaTramaPinPad(servicio.encontrarParametro("trama").valor);
                        break;
                    case "PINPADYASTAS":
                        PinPadYastas pinpadYastas = new PinPadYastas();
                        finalMessage = pinpadYastas.EnviaTramaPinPadYastas(servicio.encontrarParametro("trama").valor);
                        break;
                    case "PINPADBBVA":
                        PinPadBbva pinpadBbva = new PinPadBbva();
                        finalMessage = pinpadBbva.EnviaTramaPinPadBbva(servicio.encontrarParametro("trama").valor);
                        break;
                    case "V-PINPADBBVA":
                        PinPadBbva oPinPadBbva = new PinPadBbva();
                        finalMessage = oPinPadBbva.TraerTramaPinPadBbva(servicio.encontrarParametro("trama").valor);
                        break;
                    case "MERCADOPAGO":
                        Clases.MercadoPago MercadoPago = new Clases.MercadoPago();
                        finalMessage = MercadoPago.EnviaTramaMercadoPago(servicio.encontrarParametro("trama").valor);
                        break;
                    case "BILLPOCKET":
                        PinPadBillpocket pinpadBillpocket = new PinPadBillpocket();
                        finalMessage = pinpadBillpocket.EnviaTramaPinPadBillpocket(servicio.encontrarParametro("trama").valor);
                        break;
                    case "TAMIGA":
                        TarAmiga tarAmiga = new TarAmiga();
                        finalMessage = tarAmiga.EnviarWebPostTarjetaAmiga(servicio.encontrarParametro("trama").valor);
                        break;
                    // CLAVE1, CLAVE2 and PERSONA must all be present.
                    case "CLAVE":
                        fenvaLioWin.Clases.ValidarClave validarClave = new fenvaLioWin.Clases.ValidarClave();
                        finalMessage = validarClave.ValidacionClave(servicio.encontrarParametro("CLAVE1").valor, servicio.encontrarParametro("CLAVE2").valor, servicio.encontrarParametro("PERSONA").valor);
                        break;
                    case "Utilidades":
                        switch (operacion)
                        {
                            case "Hola Mundo":
                                Parametro paramNombre = servicio.encontrarParametro("nombre");
                                if (paramNombre != null)
                                    finalMessage = "Hola " + paramNombre.valor;
                                else
                                    finalMessage = "No hay parametro de nombre";
                                break;
                            default:
                                break;
                        }
                        break;
                    // Logs the M3Proceso value and returns no message.
                    case "LOGM3Procesos":
                        fenvaLioWin.Clases.LogM3Procesos logM3Procesos = new fenvaLioWin.Clases.LogM3Procesos();
                        Parametro m3Proceso2 = servicio.encontrarParametro("M3Proceso");
                        logM3Procesos.AddToLog(m3Proceso2.valor);
                        break;
                    // Data at parameter index 0 must itself be JSON text or an object that parses
                    // as a JObject.
                    case "SAVEDATA":
                        JObject data = JObject.Parse(parsedObject["Servicio"]["parametros"]["parametro"][0]["Data"].ToString());
                        guardarTransaccion(data);
                        break;
                    // Lets clients check that the service is up; the reply is "OK".
                    case "ECHO":
                        finalMessage = "OK";
                        break;

                }
            }
            catch (Exception e)
            {
                int linea = new System.Diagnostics.StackTrace(e, true).GetFrame(0).GetFileLineNumber();
                string error = "Linea: " + linea.ToString() + " - Mensaje: " + e.Message;
                Trace.we7Trace.GetInstance.escribir(0, "validar operacion CATCH", error);
            }
            return finalMessage;
        }

        /// <summary>
        /// Decides whether a named-printer job should print. Validacion has the form "field:value",
        /// for example "Area:Cocina". It is met when some entry of Data.Venta.M3ENC has no
        /// IdEncPadre, or IdEncPadre "0", and its Area field equals "Cocina" after trimming and
        /// ignoring case.
        /// </summary>
        private static bool verificaImp(string Validacion, JObject ordenJson)
        {
            Trace.we7Trace.GetInstance.escribir(1, "verificaImp", "Entro");
            try
            {
                // A blank rule accepts every order.
                if (Validacion.Trim() != "")
                {
                    string[] valida = Validacion.Split(':');
                    Trace.we7Trace.GetInstance.escribir(1, "verificaImp", valida.ToString());
                    // Rules that do not split into exactly two parts, such as "Area" or "a:b:c",
                    // fall through and return true.
                    if (valida.Length == 2)
                    {
                        Trace.we7Trace.GetInstance.escribir(1, "verificaImp", "Verifica " + valida[0].ToString() + " " + valida[1].ToString());
                        // An order without Data.Venta.M3ENC, or an entry lacking the named field,
                        // throws; the catch then logs it and the method returns true.
                        foreach (JToken token in ordenJson["Data"]["Venta"]["M3ENC"])
                        {
                            if ((token["IdEncPadre"] == null || token["IdEncPadre"].ToString().Equals("0")) && token[valida[0].ToString().Trim()].ToString().ToUpper().Trim() == valida[1].ToString().ToUpper().Trim())
                            {
                                Trace.we7Trace.GetInstance.escribir(1, "verificaImp", "Encontro  " + valida[0].ToString() + " " + valida[1].ToString());
                                return true;
                            }
                        }
                        // Only a well-formed rule with no matching top-level entry rejects the
                        // order.
                        return false;
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "verificaImp", ex.Message);
            }
            Trace.we7Trace.GetInstance.escribir(1, "verificaImp", "Salio");
            return true;
        }
        /// <summary>
        /// Deletes files in the top level of the PathArchivoTrace folder whose last write is at
        /// least 10 whole days before today's midnight; subfolders are not read. Any error stops
        /// the sweep without a report.
        /// </summary>
        private static void ControlTraceFiles()
        {
            try
            {
                const int days = 10;

                if (ConfigurationManager.AppSettings["PathArchivoTrace"] == null)
                    return;

                if (Directory.GetFiles(ConfigurationManager.AppSettings["PathArchivoTrace"].ToString()).Count() > 0)
                {
                    //revisando archivos de log
                    foreach (string file in Directory.GetFiles(ConfigurationManager.AppSettings["PathArchivoTrace"].ToString()))
                    {
                        // Days counts whole days only. A file written at 15:00 ten days before
                        // today gives 9 days 9 hours, so Days is 9 and the file is kept until the
                        // next day.
                        DateTime dt = File.GetLastWriteTime(file);
                        DateTime InitDate = System.DateTime.Today;
                        DateTime EndDate = dt;
                        TimeSpan diff = InitDate - EndDate;
                        int Days = diff.Days;
                        if (Days >= days)
                        {
                            File.Delete(file);
                        }
                    }
                }
            }
            catch
            {

            }
        }
        #region funciones de negocio

        /// <summary>
        /// Funcion para la operacion de finalizar la aplicacion
        /// </summary>
        public void operacionesAlAbrir()
        {
            // Flips once for each running process named WinSocket, this one included. One match
            // leaves false and the form stays open, two give true and Close is called, and so on
            // by parity; zero matches also give true.
            bool primeraVez = true;
            Process[] procesos = Process.GetProcesses();
            foreach (Process pro in procesos)
            {
                if (pro.ProcessName == "WinSocket")
                {
                    // Si el proceso existe el nuevo dentro del if cambiará a false
                    //Y en el proximo ciclo retornará true, para luego cerrarse
                    primeraVez = !primeraVez;
                }
            }
            //Si el proceso existe el primeraVez será false
            if (primeraVez)
            {
                Close();
            }
        }

        /// <summary>
        /// Funcion que inicia la applicacion Fenvalio
        /// </summary>
        /// <param name="AppId"> AppId de la app</param>
        public void iniciarFenvalio(string AppId)
        {
            string optionChrome = ConfigurationManager.AppSettings["pathOptions"] != null ? ConfigurationManager.AppSettings["pathOptions"].ToString() : "";
            // Only letters and digits of AppId reach the command line, so spaces, quotes and shell
            // characters are stripped before the start command is built.
            string appIdSeguro = new string((AppId ?? "").Where(char.IsLetterOrDigit).ToArray());

            Process miProceso = new Process();
            ProcessStartInfo miInfoProceso = new ProcessStartInfo();
            miInfoProceso.WindowStyle = ProcessWindowStyle.Hidden;
            miInfoProceso.FileName = "cmd.exe";
            // cmd /C start launches Chrome in app mode with the given app id, followed by any
            // extra options from pathOptions.
            miInfoProceso.Arguments = "/C start chrome --disable-features=Translate --app-id=" + appIdSeguro + " " + optionChrome;
            miProceso.StartInfo = miInfoProceso;
            miProceso.Start();
        }

        #endregion
        #region scale
        /// <summary>
        /// Connects the scanner through oScan using posCommon; a connection error is logged and not
        /// rethrown, so callers continue.
        /// </summary>
        private void ScanLoop()
        {
            Trace.we7Trace.GetInstance.escribir(0, "ScanLoop", "Entro");

            try
            {
                oScan.Connect(posCommon);
            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ScanLoop", "Entro" + e.Message);
            }

            Trace.we7Trace.GetInstance.escribir(0, "ScanLoop", "salio");
        }

        #endregion

        /// <summary>
        /// Retries the scanner connection on demand.
        /// </summary>
        private void button1_Click(object sender, EventArgs e)
        {
            ScanLoop();
        }
        #region Guardar Logs
        /// <summary>
        /// Writes one transaction as JSON to PathArchivoTrace/yyyyMMdd/SaveData/, creating the
        /// folder first. The file name is the IdM3 value, a dash, then the date, a space and
        /// minutes, seconds and milliseconds. A missing IdM3 leaves the name starting with the
        /// dash.
        /// </summary>
        public void guardarTransaccion(JObject dataAGuardar)
        {
            DateTime rightNow = DateTime.Now;
            String pathArchivo = string.Empty;
            JObject jsonData = dataAGuardar;
            pathArchivo = pathSaveData + "/" + DateTime.Now.ToString("yyyyMMdd") + "/SaveData/";
            if (!Directory.Exists(pathArchivo))
            {
                Directory.CreateDirectory(pathArchivo);
            }
            if (jsonData != null)
            {
                // FileMode.Create truncates any file of the same name, so the seek to the end
                // below stays at position 0.
                FileStream writeStream = new FileStream(rutaEnCarpeta(pathArchivo, jsonData["IdM3"]?.ToString() + "-" + rightNow.ToString("yyyyMMdd mmssfff") + ".json"), FileMode.Create, FileAccess.Write);
                StreamWriter miStreamWriter = new StreamWriter(writeStream);
                miStreamWriter.BaseStream.Seek(0, SeekOrigin.End);
                // Writes the JObject's text form.
                miStreamWriter.Write(jsonData);
                miStreamWriter.Flush();
                miStreamWriter.Close();
            }
        }
        /// <summary>
        /// Saves the order part of a printed request to PathJson/yyyyMMdd/. The token must hold
        /// Data.Venta.IdM3 and Data.User.UsuarioSistema.IDKATIOS; a missing path throws to the
        /// IMPSOCKET catch.
        /// </summary>
        public void saveFile(DateTime rightNow, JToken venta)
        {
            Trace.we7Trace.GetInstance.escribir(2, "Imprimir Intento Guardo", venta.ToString());
            Trace.we7Trace.GetInstance.escribir(2, "Imprimir Intento Guardo", venta["Data"]["Venta"]["IdM3"].ToString());
            String path = ConfigurationManager.AppSettings["PathJson"].ToString() + "/" + rightNow.ToString("yyyyMMdd") + "/";

            Trace.we7Trace.GetInstance.escribir(2, "Imprimir Intento Guardo", venta.ToString());
            if (!Directory.Exists(path))
            {
                Directory.CreateDirectory(path);
            }
            // The name is IDKATIOS_IdM3_ plus date, minutes, seconds and milliseconds; hours are
            // not in the stamp. Only Data.Venta is written.
            File.WriteAllText(rutaEnCarpeta(path, venta["Data"]["User"]["UsuarioSistema"]["IDKATIOS"].ToString().Trim() + "_" + venta["Data"]["Venta"]["IdM3"].ToString() + "_" + rightNow.ToString("yyyyMMddmmssfff") + ".json"), venta["Data"]["Venta"].ToString());
            Trace.we7Trace.GetInstance.escribir(2, "Imprimir Guardo OK", venta["Data"]["Venta"]["IdM3"].ToString());
        }

        /// <summary>
        /// Joins a folder and a file name and throws unless the result stays inside that folder.
        /// With folder C:\data\x, "a.json" gives C:\data\x\a.json, but "..\a.json" resolves to
        /// C:\data\a.json and throws.
        /// </summary>
        private static string rutaEnCarpeta(string carpeta, string nombreArchivo)
        {
            string baseCompleta = Path.GetFullPath(carpeta);
            // The trailing separator keeps a sibling such as C:\data\x2 from passing the prefix
            // check for C:\data\x.
            if (!baseCompleta.EndsWith(Path.DirectorySeparatorChar.ToString()))
                baseCompleta += Path.DirectorySeparatorChar;
            // Path.Combine returns a rooted file name unchanged, so an absolute name passes only
            // if it already lies under the folder.
            string rutaCompleta = Path.GetFullPath(Path.Combine(baseCompleta, nombreArchivo));
            if (!rutaCompleta.StartsWith(baseCompleta, StringComparison.OrdinalIgnoreCase))
                throw new InvalidOperationException("Nombre de archivo no valido: " + nombreArchivo);
            return rutaCompleta;
        }
        #endregion

        private void Form1_Load(object sender, EventArgs e)
        {

        }

        private void button1_Click_1(object sender, EventArgs e)
        {
            string jsonFile = string.Empty;
            // Replays a request from a fixed file through the same routing as socket messages; the
            // result is not used.
            string jsonData = File.ReadAllText(@"g:\trace\simulacion.json");
            jsonFile = validarOperacion(jsonData);
        }

        /// <summary>
        /// Saves the selected paper's RawKind into the executable's config, adding the key when it
        /// is absent.
        /// </summary>
        private void button1_Click_2(object sender, EventArgs e)
        {
            try
            {
                Configuration configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
                var settings = configuration.AppSettings.Settings;

                if (settings["RawKind"] == null)
                {
                    settings.Add("RawKind", (listBox1.SelectedItem as PaperData).Value);
                }
                else
                {
                    settings["RawKind"].Value = (listBox1.SelectedItem as PaperData).Value;
                }
                // Only modified settings are written back to the config file.
                configuration.Save(ConfigurationSaveMode.Modified);
                // Without the refresh, ConfigurationManager.AppSettings would keep returning the
                // previously loaded value for the label and for IMPSOCKET.
                ConfigurationManager.RefreshSection(configuration.AppSettings.SectionInformation.Name);
                MessageBox.Show("Configuracion actualizada");
                label2.Text = ConfigurationManager.AppSettings["RawKind"].ToString();
            }
            catch (ConfigurationErrorsException ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "Error cambiando los settings", ex.Message);
            }
        }

        /// <summary>
        /// Lets a user pick a JSON request file and run it through validarOperacion as if it had
        /// come from a socket.
        /// </summary>
        private void button2_Click(object sender, EventArgs e)
        {
            //Abre un dialogo para seleccionar el archivo a enviar
            OpenFileDialog ofd = new OpenFileDialog();
            ofd.Title = "Seleccionar archivo";
            ofd.Filter = "Archivos de json (*.json)|*.json|Todos los archivos (*.*)|*.*";
            ofd.FilterIndex = 1;
            ofd.RestoreDirectory = true;
            // Si el resultado devuelto del dialogo es OK
            DialogResult resultado = ofd.ShowDialog();
            if (resultado == DialogResult.OK)
            {
                string archivo = ofd.FileName;
                MessageBox.Show("Archivo seleccionado: " + archivo);
                string jsonData = File.ReadAllText(archivo);
                // The reply is discarded; outcomes show only through the trace and any print or
                // saved files.
                validarOperacion(jsonData);
            }
        }
    }
}
