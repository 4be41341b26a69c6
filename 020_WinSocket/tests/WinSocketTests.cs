using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Net.WebSockets;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

namespace WinSocket.Tests
{
    /// <summary>Starts WinSocket.exe with start.sh (mono under Xvfb) on a free port, in the test's output folder.</summary>
    public class Programa : IDisposable
    {
        public readonly string Carpeta = AppDomain.CurrentDomain.BaseDirectory;
        public readonly int Puerto;
        public readonly string Pantalla;

        private static int PuertoLibre()
        {
            TcpListener libre = new TcpListener(IPAddress.Loopback, 0);
            libre.Start();
            int puerto = ((IPEndPoint)libre.LocalEndpoint).Port;
            libre.Stop();
            return puerto;
        }

        public Programa()
        {
            Puerto = PuertoLibre();
            string config = Path.Combine(Carpeta, "WinSocket.exe.config");
            string texto = Regex.Replace(File.ReadAllText(config), "key=\"PortSocket\" value=\"\\d+\"", "key=\"PortSocket\" value=\"" + Puerto + "\"");
            File.WriteAllText(config, Regex.Replace(texto, "http://localhost:\\d+/TarjetaAmiga", "http://localhost:" + PuertoLibre() + "/TarjetaAmiga"));
            ProcessStartInfo inicio = new ProcessStartInfo("bash", Path.Combine(Carpeta, "start.sh")) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
            inicio.EnvironmentVariables["WINSOCKET_BIN"] = Carpeta;
            using (Process script = Process.Start(inicio))
            {
                string salida = script.StandardOutput.ReadToEnd() + script.StandardError.ReadToEnd();
                script.WaitForExit();
                if (script.ExitCode != 0) throw new InvalidOperationException(salida);
                Pantalla = Regex.Match(salida, "display (:\\d+)").Groups[1].Value;
            }
        }

        /// <summary>Sends one message on a new connection and returns the program's answer.</summary>
        public string Enviar(string mensaje)
        {
            using (ClientWebSocket ws = new ClientWebSocket())
            {
                ws.ConnectAsync(new Uri("ws://localhost:" + Puerto + "/"), CancellationToken.None).Wait();
                ws.SendAsync(new ArraySegment<byte>(Encoding.UTF8.GetBytes(mensaje)), WebSocketMessageType.Text, true, CancellationToken.None).Wait();
                byte[] bufer = new byte[65536];
                int leidos = 0;
                WebSocketReceiveResult r;
                do
                {
                    r = ws.ReceiveAsync(new ArraySegment<byte>(bufer, leidos, bufer.Length - leidos), CancellationToken.None).Result;
                    leidos += r.Count;
                } while (!r.EndOfMessage);
                return Encoding.UTF8.GetString(bufer, 0, leidos);
            }
        }

        /// <summary>The value of one of the program's appSettings.</summary>
        public string Ajuste(string clave)
        {
            return Regex.Match(File.ReadAllText(Path.Combine(Carpeta, "WinSocket.exe.config")), "key=\"" + clave + "\" value=\"([^\"]*)\"").Groups[1].Value;
        }

        /// <summary>Runs xdotool on the program's display and returns what it prints.</summary>
        public string Xdotool(string argumentos)
        {
            ProcessStartInfo inicio = new ProcessStartInfo("xdotool", argumentos) { UseShellExecute = false, RedirectStandardOutput = true };
            inicio.EnvironmentVariables["DISPLAY"] = Pantalla;
            using (Process xdotool = Process.Start(inicio))
            {
                string salida = xdotool.StandardOutput.ReadToEnd();
                xdotool.WaitForExit();
                return salida;
            }
        }

        public void Dispose()
        {
            foreach (string pid in new[] { "winsocket.pid", "trayer.pid", "xvfb.pid", "tarjetaamiga.pid" })
                try { Process.GetProcessById(int.Parse(File.ReadAllText(Path.Combine(Carpeta, pid)).Trim())).Kill(); } catch (Exception) { }
        }
    }

    public class WinSocketTests : IClassFixture<Programa>
    {
        private readonly Programa programa;

        public WinSocketTests(Programa programa)
        {
            this.programa = programa;
        }

        private static string Mensaje(string operacion, string parametros)
        {
            return "{\"Servicio\":{\"operacion\":\"" + operacion + "\",\"parametros\":{\"parametro\":[" + parametros + "]}}}";
        }

        private static string Param(string nombre, string valor)
        {
            return "{\"nombre\":\"" + nombre + "\",\"valor\":\"" + valor + "\"}";
        }

        [Fact]
        public void AbrirEnElMenuDeLaBandejaMuestraLaVentana()
        {
            Func<int> ventanas = () => programa.Xdotool("search --onlyvisible --name WinSocket").Split('\n').Count(l => l != "");
            int antes = ventanas();
            // Right click on the tray icon (the tray is at the top left), then on Abrir, the menu's first item.
            programa.Xdotool("search --onlyvisible --class trayer mousemove --window %1 13 16 click 3 sleep 1 mousemove_relative 30 10 click 1");
            for (int i = 0; i < 40 && ventanas() == antes; i++) Thread.Sleep(250);
            Assert.Equal(antes + 1, ventanas());
        }

        [Fact]
        public void EchoContestaOK()
        {
            Assert.Equal("OK", programa.Enviar(Mensaje("ECHO/x", "")));
        }

        /// <summary>Sends one message on an open connection and returns the first answer, or "" if none comes within 10 s.</summary>
        private static string EnviarPor(ClientWebSocket ws, string mensaje)
        {
            ws.SendAsync(new ArraySegment<byte>(Encoding.UTF8.GetBytes(mensaje)), WebSocketMessageType.Text, true, CancellationToken.None).Wait();
            byte[] bufer = new byte[1024];
            Task<WebSocketReceiveResult> r = ws.ReceiveAsync(new ArraySegment<byte>(bufer), CancellationToken.None);
            return r.Wait(10000) ? Encoding.UTF8.GetString(bufer, 0, r.Result.Count) : "";
        }

        [Fact]
        public void CadaClienteConectadoRecibeSuPropiaRespuesta()
        {
            using (ClientWebSocket ana = new ClientWebSocket())
            using (ClientWebSocket beto = new ClientWebSocket())
            {
                ana.ConnectAsync(new Uri("ws://localhost:" + programa.Puerto + "/"), CancellationToken.None).Wait();
                beto.ConnectAsync(new Uri("ws://localhost:" + programa.Puerto + "/"), CancellationToken.None).Wait();
                Assert.Equal("Hola Ana", EnviarPor(ana, Mensaje("Utilidades/Hola Mundo", Param("nombre", "Ana"))));
                Assert.Equal("Hola Beto", EnviarPor(beto, Mensaje("Utilidades/Hola Mundo", Param("nombre", "Beto"))));
            }
        }

        [Fact]
        public void HolaMundoSaludaAlNombreOAvisaQueFalta()
        {
            Assert.Equal("Hola Ana", programa.Enviar(Mensaje("Utilidades/Hola Mundo", Param("nombre", "Ana"))));
            Assert.Equal("No hay parametro de nombre", programa.Enviar(Mensaje("Utilidades/Hola Mundo", "")));
        }

        [Fact]
        public void ClaveDevuelveLaPersonaSoloSiLasClavesCoinciden()
        {
            byte[] clave = Encoding.UTF8.GetBytes(programa.Ajuste("ClaveAES"));
            string clave1;
            using (Aes aes = Aes.Create())
            using (ICryptoTransform cifrador = aes.CreateEncryptor(clave, clave.Take(16).ToArray()))
            {
                byte[] plano = Encoding.UTF8.GetBytes("secreto");
                clave1 = Convert.ToBase64String(cifrador.TransformFinalBlock(plano, 0, plano.Length));
            }
            string clave2 = new ServGenerales.Encripcion().Encrypt("secreto", "ENCRYPTION_KEY_PLACEHOLDER");

            Assert.Equal("ANA", programa.Enviar(Mensaje("CLAVE/x", Param("CLAVE1", clave1) + "," + Param("CLAVE2", clave2) + "," + Param("PERSONA", "ana"))));
            Assert.Equal("", programa.Enviar(Mensaje("CLAVE/x", Param("CLAVE1", clave1) + "," + Param("CLAVE2", "otra") + "," + Param("PERSONA", "ana"))));
        }

        [Fact]
        public void SaveDataGuardaLaTransaccion()
        {
            string id = Guid.NewGuid().ToString("N");
            Assert.Equal("", programa.Enviar(Mensaje("SAVEDATA/x", "{\"Data\":{\"IdM3\":\"" + id + "\",\"Total\":25}}")));
            string guardado = Directory.GetFiles(Path.Combine(programa.Carpeta, "trace", DateTime.Now.ToString("yyyyMMdd"), "SaveData"), id + "-*.json").Single();
            Assert.Contains("\"Total\": 25", File.ReadAllText(guardado));
        }

        /// <summary>pdfinfo and pdftotext of the ticket that the CUPS PDF queue wrote since desde and that holds id (digits: the
        /// font's ligatures come back from the PDF as other letters), or "".</summary>
        private static string TicketImpreso(DateTime desde, string id)
        {
            string carpeta = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF");
            for (int i = 0; i < 60; i++, Thread.Sleep(500))
                foreach (string pdf in Directory.Exists(carpeta) ? Directory.GetFiles(carpeta, "*.pdf") : new string[0])
                {
                    if (File.GetLastWriteTime(pdf) < desde) continue;
                    ProcessStartInfo inicio = new ProcessStartInfo("bash", "-c 'pdfinfo \"$0\"; pdftotext -layout \"$0\" -' \"" + pdf + "\"") { UseShellExecute = false, RedirectStandardOutput = true };
                    using (Process pdftotext = Process.Start(inicio))
                    {
                        string texto = pdftotext.StandardOutput.ReadToEnd();
                        pdftotext.WaitForExit();
                        if (texto.Contains(id)) return texto;
                    }
                }
            return "";
        }

        private static string Venta(string id)
        {
            return "{\"Data\":{\"Venta\":{\"IdM3\":\"" + id + "\",\"Total\":25,\"M3ENC\":[{\"IdEncPadre\":\"0\",\"Estado\":\"PAGADA\"}],\"M3DET\":[{\"Producto\":\"Cafe " + id + "\",\"Cantidad\":2}]},\"User\":{\"UsuarioSistema\":{\"IDKATIOS\":\"Katios\"}}}}";
        }

        [Fact]
        public void ImpSocketImprimeElTicketYGuardaLaVenta()
        {
            DateTime desde = DateTime.Now.AddSeconds(-1);
            string id = desde.Ticks.ToString();
            Assert.Equal("", programa.Enviar(Mensaje("IMPSOCKET/x", "{\"Data\":" + Venta(id) + "},{\"MRT\":\"<Report/>\"},{\"Conf\":{\"Impresion\":{}}}")));
            string guardado = Directory.GetFiles(Path.Combine(programa.Carpeta, "json", DateTime.Now.ToString("yyyyMMdd")), "Katios_" + id + "_*.json").Single();
            Assert.Contains("\"Total\": 25", File.ReadAllText(guardado));
            Assert.Contains("\"Producto\": \"Cafe " + id + "\"", TicketImpreso(desde, id));
        }

        [Fact]
        public void ImpSocketImprimeLasCopiasEnElPapelDeLaImpresoraNombradaSiLaVentaPasaLaValidacion()
        {
            DateTime desde = DateTime.Now.AddSeconds(-1);
            string id = desde.Ticks.ToString();
            string impresora = new System.Drawing.Printing.PrinterSettings().PrinterName;
            programa.Enviar(Mensaje("IMPSOCKET/x", "{\"Data\":" + Venta(id) + "},{\"MRT\":\"<Report/>\"},{\"Conf\":{\"Impresion\":{\"RawKind\":\"1\",\"Nombre\":\"" + impresora + "\",\"NoCopias\":\"2\",\"Validacion\":\"Estado:PAGADA\"}}}"));
            string ticket = TicketImpreso(desde, id);
            Assert.Matches("Pages: +2\n", ticket);
            Assert.Contains("(letter)", ticket);
        }

        [Fact]
        public void LogM3ProcesosAnotaElProceso()
        {
            string proceso = "cierre de caja " + Guid.NewGuid().ToString("N");
            programa.Enviar(Mensaje("LOGM3Procesos/x", Param("M3Proceso", proceso)));
            Assert.Contains(proceso, File.ReadAllText(Path.Combine(programa.Carpeta, "trace", DateTime.Now.ToString("yyyyMMdd"), "LogM3Procesos.txt")));
        }

        [Fact]
        public void MposLeeElPesoDeLaBasculaOAvisaDelTiempoAgotado()
        {
            string archivo = Path.Combine(programa.Carpeta, programa.Ajuste("ArchivoPesoBascula"));
            File.WriteAllText(archivo, "1.375");
            Assert.Contains("\"peso\": 1.375,", programa.Enviar(Mensaje("MPOS/x", Param("timeout", "1000"))));
            File.Delete(archivo);
            Assert.Contains("Tiempo de espera agotado", programa.Enviar(Mensaje("MPOS/x", Param("timeout", "200"))));
        }

        [Fact]
        public void HuelleroCoincideSoloConLaHuellaDelLector()
        {
            byte[] huella = Guid.NewGuid().ToByteArray();
            File.WriteAllBytes(Path.Combine(programa.Carpeta, programa.Ajuste("ArchivoHuellaLector")), huella);
            Func<byte[], string> autenticar = h => programa.Enviar(Mensaje("Dispositivo/Huellero/DigitalPersona/Autenticacion", Param("cedula", "123") + "," + Param("posicion", "2") + "," + Param("huella", Convert.ToBase64String(h))));
            Assert.Equal("Hay huellas que coinciden", autenticar(huella));
            Assert.Equal("No hay huellas que coincidan", autenticar(Guid.NewGuid().ToByteArray()));
        }

        [Fact]
        public void ImpresionImprimeElTexto()
        {
            Assert.Contains("\"estado\": \"OK\"", programa.Enviar(Mensaje("IMPRESION/x", Param("texto", "Ticket 1"))));
            Assert.Contains("Falta el parametro texto", programa.Enviar(Mensaje("IMPRESION/x", "")));
        }

        [Theory]
        [InlineData("PINPADMIT")]
        [InlineData("PINPADYASTAS")]
        [InlineData("PINPADBBVA")]
        [InlineData("BILLPOCKET")]
        [InlineData("MERCADOPAGO")]
        public void PinpadContestaNoPagado(string proveedor)
        {
            Assert.Equal("RECHAZADA,123,Pago no realizado: no hay pinpad conectado", programa.Enviar(Mensaje(proveedor + "/x", Param("trama", "VENTA,123,100.00"))));
        }

        [Theory]
        [InlineData("PINPADYASTAS", "CarpetaOutYastas")]
        [InlineData("PINPADBBVA", "CarpetaOutBbva")]
        [InlineData("BILLPOCKET", "CarpetaOutBillpocket")]
        [InlineData("MERCADOPAGO", "CarpetaOutMercadoPago")]
        public void PinpadNoTomaRespuestasViejasPorLaNueva(string proveedor, string carpetaOut)
        {
            for (int i = 0; i < 10; i++)
                File.WriteAllText(Path.Combine(programa.Carpeta, programa.Ajuste(carpetaOut), "viejo" + i + ".eft"), "APROBADA,viejo" + i + ",100.00");
            Assert.Equal("RECHAZADA,456,Pago no realizado: no hay pinpad conectado", programa.Enviar(Mensaje(proveedor + "/x", Param("trama", "VENTA,456,100.00"))));
        }

        [Fact]
        public void VPinpadBbvaTraeLaRespuestaGuardadaDeLaReferencia()
        {
            string referencia = Guid.NewGuid().ToString("N");
            programa.Enviar(Mensaje("PINPADBBVA/x", Param("trama", "VENTA," + referencia + ",100.00")));
            Assert.Equal("RECHAZADA," + referencia + ",Pago no realizado: no hay pinpad conectado", programa.Enviar(Mensaje("V-PINPADBBVA/x", Param("trama", "CONSULTA," + referencia))));
            Assert.Equal("no existe archivo: " + programa.Ajuste("CarpetaRespuestas") + "x" + referencia + ".txt", programa.Enviar(Mensaje("V-PINPADBBVA/x", Param("trama", "CONSULTA,x" + referencia))));
        }

        [Fact]
        public void TarjetaAmigaContestaNoPagado()
        {
            Assert.Equal("RECHAZADA,123,Tarjeta Amiga: cargo no realizado", programa.Enviar(Mensaje("TAMIGA/x", Param("trama", "VENTA,123,100.00"))));
        }
    }
}
