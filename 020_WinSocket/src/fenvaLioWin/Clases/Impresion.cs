using System;
using System.Drawing;
using System.Drawing.Printing;
using Newtonsoft.Json.Linq;
using WinSocket;

namespace fenvaLioWin.Clases
{
    /// <summary>
    /// Prints the ticket text the point-of-sale page sends ("texto") on the printer it names
    /// ("impresora"), or on the default printer.
    /// </summary>
    public class Impresion
    {
        private readonly Servicio servicio;

        public Impresion(Servicio servicio)
        {
            this.servicio = servicio;
        }

        /// <summary>Answers {"operacion","estado":"OK"}, or "ERROR" with a "mensaje".</summary>
        public JObject GetInformacion()
        {
            JObject respuesta = new JObject { ["operacion"] = servicio.operacion };
            try
            {
                Parametro texto = servicio.encontrarParametro("texto");
                Parametro impresora = servicio.encontrarParametro("impresora");
                if (texto == null)
                    throw new ArgumentException("Falta el parametro texto");
                using (PrintDocument documento = new PrintDocument())
                using (Font fuente = new Font(FontFamily.GenericMonospace, 8))
                {
                    if (impresora != null)
                        documento.PrinterSettings.PrinterName = impresora.valor;
                    if (!documento.PrinterSettings.IsValid)
                        throw new InvalidPrinterException(documento.PrinterSettings);
                    documento.PrintPage += (s, e) => e.Graphics.DrawString(texto.valor, fuente, Brushes.Black, e.MarginBounds.Location);
                    documento.Print();
                }
                respuesta["estado"] = "OK";
            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(1, "Impresion", e.Message);
                respuesta["estado"] = "ERROR";
                respuesta["mensaje"] = e.Message;
            }
            return respuesta;
        }
    }
}
