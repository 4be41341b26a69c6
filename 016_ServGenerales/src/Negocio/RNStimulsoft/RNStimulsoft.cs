// Stand-in for the Stimulsoft report renderer (not rebuilt here): it writes a plain HTML page with
// the report's data where the renderer would write its HTML or PDF, and answers as the callers
// read it (RESPUESTA/ERROR 0, DESCRIPCION the file written). Printing to a roll-paper printer
// prints the report's data as plain text on the printer named (or the default one).
using System;
using System.Drawing;
using System.Drawing.Printing;
using System.IO;
using System.Net;
using System.Xml;
using Newtonsoft.Json.Linq;

namespace ServGenerales.Negocio.RNStimulsoft
{
    public class RNStimulsoft
    {
        private readonly string gsIdKatios;

        public RNStimulsoft() : this("")
        {
        }

        public RNStimulsoft(string isIdKatios)
        {
            gsIdKatios = isIdKatios;
        }

        public XmlDocument generateReportFromSources(string sJson, string sMrt, string sPath, bool bPdf)
        {
            return escribirReporte(sJson, sPath);
        }

        public XmlDocument generateReportFromXML(XmlDocument xData, string sMrt, string sPath)
        {
            return escribirReporte(xData.OuterXml, sPath);
        }

        // The HTML goes beside the document that sPath names (M3 reads the invoice's .html back).
        public XmlDocument generate_html_from_report(string sAccion, string sJson, string sPath)
        {
            return escribirReporte(sJson, Path.ChangeExtension(sPath, ".html"));
        }

        public XmlDocument generateReportToPrintRollPaper(string sJson, string sMrt, bool bVistaPrevia, int iCopias, PaperSize oPaperSize, string sImpresora)
        {
            try
            {
                string[] lineas = sJson.Replace("\r", "").Split('\n');
                int iLinea = 0;
                using (PrintDocument oDocumento = new PrintDocument())
                using (Font oFuente = new Font(FontFamily.GenericMonospace, 8))
                {
                    if (sImpresora != "")
                        oDocumento.PrinterSettings.PrinterName = sImpresora;
                    if (!oDocumento.PrinterSettings.IsValid)
                        throw new InvalidPrinterException(oDocumento.PrinterSettings);
                    oDocumento.PrinterSettings.Copies = (short)iCopias;
                    foreach (PaperSize oPapel in oDocumento.PrinterSettings.PaperSizes)
                        if (oPapel.RawKind == oPaperSize.RawKind)
                            oDocumento.DefaultPageSettings.PaperSize = oPapel;
                    oDocumento.PrintPage += (s, e) =>
                    {
                        float y = e.MarginBounds.Top, alto = oFuente.GetHeight(e.Graphics);
                        for (; iLinea < lineas.Length && y + alto <= e.MarginBounds.Bottom; y += alto)
                            e.Graphics.DrawString(lineas[iLinea++], oFuente, Brushes.Black, e.MarginBounds.Left, y);
                        e.HasMorePages = iLinea < lineas.Length;
                    };
                    oDocumento.Print();
                }
                return respuesta("0", iCopias + " copia(s) para " + (sImpresora == "" ? "la impresora predeterminada" : sImpresora));
            }
            catch (Exception ex)
            {
                return respuesta("1", ex.Message);
            }
        }

        public HtmlStimulsoft getHtmlFromStimulsofServer(JObject jParams)
        {
            return new HtmlStimulsoft { Html = html(jParams["json"] == null ? "" : jParams["json"].ToString()) };
        }

        private XmlDocument escribirReporte(string sDatos, string sPath)
        {
            try
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(sPath)));
                File.WriteAllText(sPath, html(sDatos));
                return respuesta("0", sPath);
            }
            catch (Exception ex)
            {
                return respuesta("1", ex.Message);
            }
        }

        private string html(string sDatos)
        {
            return "<html><body><h3>" + WebUtility.HtmlEncode(gsIdKatios) + "</h3><pre>" + WebUtility.HtmlEncode(sDatos) + "</pre></body></html>";
        }

        private static XmlDocument respuesta(string sError, string sDescripcion)
        {
            XmlDocument xResp = new XmlDocument();
            xResp.LoadXml("<RESPUESTA><ERROR/><DESCRIPCION/></RESPUESTA>");
            xResp.SelectSingleNode("RESPUESTA/ERROR").InnerText = sError;
            xResp.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText = sDescripcion;
            return xResp;
        }
    }
}
