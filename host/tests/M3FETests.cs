using System;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Host.Tests
{
    /// <summary>M3's e-invoicing through the running app: the demo company's CFDI setup and series,
    /// invoices and credit notes stamped by the stamping stand-in (stubs/Timbrado), cancellations.</summary>
    [Collection("Host")]
    public class M3FETests
    {
        private readonly HostFixture goHost;

        public M3FETests(HostFixture oHost) { goHost = oHost; }

        private const string Items = "\"M3ENC\":[{\"IdProducto\":\"TAZ350\",\"Lote\":\"1\",\"ID\":1,\"Nombre\":\"Taza de ceramica 350 ml\",\"IdEnvio\":1,\"M3DET\":[" +
            "{\"NombreConcepto\":\"CANTIDAD\",\"Valor\":\"2\"},{\"NombreConcepto\":\"PUNIT\",\"Valor\":\"80\"},{\"NombreConcepto\":\"SUBTOTAL\",\"Valor\":\"160\"}," +
            "{\"NombreConcepto\":\"TOTALPROMO\",\"Valor\":\"0\"},{\"NombreConcepto\":\"PRECIOTOTALBASE\",\"Valor\":\"160\"},{\"NombreConcepto\":\"PRECIOTOTAL\",\"Valor\":\"185.6\"}," +
            "{\"NombreConcepto\":\"UNIDAD\",\"Valor\":\"Pieza\"},{\"NombreConcepto\":\"CLAVEPRODSERV\",\"Valor\":\"52151600\"},{\"NombreConcepto\":\"CLAVEUNIDAD\",\"Valor\":\"H87\"}]," +
            "\"M3PImpuestos\":[{\"CodImpuesto\":\"IVA16\",\"Porcentaje\":0.16,\"Base\":160,\"Valor\":25.6}]}]";

        private static string Valor(string sBody, string sNombre) { return Regex.Match(sBody, sNombre + @"\\?""\s*:\s*\\?""([^""\\]*)").Groups[1].Value; }

        // A process event of the demo store's location 1 (two mugs, 185.60 with VAT): answers its IdM3.
        private string Evento(string sProceso, string sIdM3, string sIdDiario, string sDe, string sA, string sFinal)
        {
            string[] aDe = sDe.Split('/'), aA = sA.Split('/');
            var oResp = goHost.Call(HttpMethod.Post, "M3/M3/RegistroEventoM3/DEMO/1000000001/1", "{\"IdM3\":\"" + sIdM3 + "\",\"Fecha\":\"" + DateTime.Now.ToString("s") +
                "\",\"TipoTercero\":1,\"TDoc\":\"CC\",\"NDoc\":\"55\",\"Ubic1\":1,\"ValorNeto\":185.6,\"Valor\":160,\"IDDiario\":\"" + sIdDiario + "\",\"EstadoAnt\":\"" + aDe[0] +
                "\",\"SubEstadoAnt\":\"" + aDe[1] + "\",\"EstadoDes\":\"" + aA[0] + "\",\"SubEstadoDes\":\"" + aA[1] + "\",\"TMIdProceso\":\"" + sProceso +
                "\",\"IDHub\":1,\"M3FTrabajo\":{\"IdUbic\":1,\"IdHub\":1,\"IdUbicPre\":-1,\"IdHubPre\":-1}," + sFinal + "}");
            Assert.Equal(HttpStatusCode.OK, oResp.Status);
            return Valor(oResp.Body, "IDM3") + "/" + Valor(oResp.Body, "IDDIARIO");
        }

        // A sale paid in cash: answers its IdM3.
        private string VentaPagada()
        {
            string[] aVenta = Evento("TicketVenta", "", "", "/", "Activo/Venta", Items).Split('/');
            Evento("TicketVenta", aVenta[0], aVenta[1], "Activo/Venta", "Activo/Pagado",
                "\"lM3PEncFP\":[{\"ID\":1,\"IdTipoPago\":1,\"Descripcion\":\"Efectivo\",\"Valor\":\"185.6\",\"Estado\":\"OK\",\"M3PDinamByActividad\":[]}]");
            return aVenta[0];
        }

        // Queues today's invoice (FE) or credit note (NC) of location 1; the process ends TERMINADO
        // with the grouped process whose stamped document is read back as HTML.
        private string Generar(string sTipo)
        {
            string sHoy = DateTime.Now.ToString("yyyy-MM-dd");
            var oCola = goHost.Call(HttpMethod.Post, "M3/M3FE/add_proceso_generar" + sTipo + "/DEMO", new JObject { ["TDoc"] = "1", ["NDoc"] = "1000000001",
                ["Data1"] = new JObject { ["Ubicaciones"] = "1", ["FechaInicial"] = sHoy, ["FechaFinal"] = sHoy, ["FechaFactura"] = "" }.ToString() }.ToString());
            Assert.Equal(HttpStatusCode.OK, oCola.Status);
            string sProceso = goHost.Call(HttpMethod.Get, "ServGenerales/ProcesosEA/getProcesosEAbyId/DEMO/" + oCola.Body.Trim('"')).Body;
            Assert.Equal("TERMINADO", Valor(sProceso, "Estado"));
            var oHtml = goHost.Call(HttpMethod.Get, "M3/M3FE/getHtmlFromFE/DEMO?idM3=" + Valor(sProceso, @"\bArchivo"));
            Assert.Equal(HttpStatusCode.OK, oHtml.Status);
            return oHtml.Body;
        }

        private static string Uuid(string sHtml) { return Regex.Match(sHtml, @"UUID&quot;: &quot;([0-9A-F-]{36})").Groups[1].Value; }

        // The company's issuer is written back with one series more and read again; a
        // location given an unknown series answers the procedure's error. A sale is invoiced and a
        // return credited, each stamped, and the invoice is read as HTML with the sale in it.
        [Fact]
        public void FacturaYNotaDeCreditoSeTimbranYSeLeenComoHtml()
        {
            int iPaquete = new Random().Next(100, 1000000);
            string sSerie = "T" + iPaquete;
            JObject oFactura = (JObject)JObject.Parse(JToken.Parse(goHost.Call(HttpMethod.Get, "M3/M3FE/getInfoFacturaElectronica?idLorrinix=DEMO").Body).ToString())["RESPUESTA"]["FACTURA"];
            oFactura["FESeries"] = new JArray(new JObject { ["Serie"] = sSerie, ["IdPaquete"] = iPaquete, ["TimbreInic"] = "1", ["TimbreFin"] = "1000", ["Fecha"] = "2026-01-01" });
            oFactura.Remove("SerieXUbic");
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "M3/M3FE/IU_InfoFacturaElectronica", new JObject { ["idLorrinix"] = "DEMO", ["uTActivo"] = "1",
                ["uNActivo"] = "1000000001", ["oFactura"] = oFactura.ToString() }.ToString()).Status);
            Assert.Contains(sSerie, goHost.Call(HttpMethod.Get, "M3/M3FE/getInfoFacturaElectronica?idLorrinix=DEMO").Body);
            Assert.Contains("La serie NOEXISTE no existe", goHost.Call(HttpMethod.Post, "M3/M3FE/delInsSeriesxUbic/DEMO",
                "{\"IdUbicacion\":\"1\",\"SeriesXUbic\":\"{\\\"SerieXUbic\\\":[{\\\"Serie\\\":\\\"NOEXISTE\\\",\\\"IdTrx\\\":\\\"I\\\"}]}\"}").Body);

            string sVenta = VentaPagada();
            string sFactura = Generar("FE");
            Assert.Contains(sVenta, sFactura);
            Assert.Contains("TimbreFiscalDigital", sFactura);
            Assert.Contains("&quot;TipoDeComprobante&quot;: &quot;I&quot;", sFactura);

            string sDevolucion = Evento("DevolucionTicket", "", "", "/", "Cerrado/Devuelto", Items).Split('/')[0];
            string sNota = Generar("NC");
            Assert.Contains(sDevolucion, sNota);
            Assert.Contains("&quot;TipoDeComprobante&quot;: &quot;E&quot;", sNota);
            Assert.NotEqual(Uuid(sFactura), Uuid(sNota));
        }

        // An invoice is cancelled by its UUID at the stamping service and the sale and its
        // grouped process lose the mark; cancelling it again answers the service's refusal.
        [Fact]
        public void CancelaLaFacturaPorSuUUID()
        {
            string sVenta = VentaPagada();
            string sPeticion = "{\"MOTIVO\":\"02\",\"FOLIOSUSTITUCION\":\"\",\"PETICION\":\"" + Uuid(Generar("FE")) + "\",\"UBICACION\":\"1\"}";
            var oCancelada = goHost.Call(HttpMethod.Post, "M3/M3/CancelarFE/DEMO/1000000001/1/UUID", sPeticion);
            Assert.Equal(HttpStatusCode.OK, oCancelada.Status);
            Assert.Contains(sVenta, oCancelada.Body);
            Assert.Contains("ya estaba cancelado", goHost.Call(HttpMethod.Post, "M3/M3/CancelarFE/DEMO/1000000001/1/UUID", sPeticion).Body);
        }

        // An invoice cancelled by its folio (SERIE-FOLIO): the database gives the folio's UUID to cancel.
        [Fact]
        public void CancelaLaFacturaPorSuFolio()
        {
            string sVenta = VentaPagada();
            Match oFolio = Regex.Match(Generar("FE"), @"Serie&quot;: &quot;(\w+)&quot;.*?Folio&quot;: &quot;(\d+)");
            var oCancelada = goHost.Call(HttpMethod.Post, "M3/M3/CancelarFE/DEMO/1000000001/1/FOLIO", "{\"MOTIVO\":\"02\",\"FOLIOSUSTITUCION\":\"\",\"PETICION\":\"" +
                oFolio.Groups[1].Value + "-" + oFolio.Groups[2].Value + "\",\"UBICACION\":\"1\"}");
            Assert.Equal(HttpStatusCode.OK, oCancelada.Status);
            Assert.Contains(sVenta, oCancelada.Body);
        }
    }
}
