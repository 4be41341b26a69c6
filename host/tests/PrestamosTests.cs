using System;
using System.Net;
using System.Net.Http;
using Xunit;

namespace Host.Tests
{
    /// <summary>Prestamos' jobs through the running app, for the demo company.</summary>
    [Collection("Host")]
    public class PrestamosTests
    {
        private readonly HostFixture goHost;

        public PrestamosTests(HostFixture oHost) { goHost = oHost; }

        // Job 6: the usury rate in force today comes from the Usura table.
        [Fact]
        public void UsuraActualReadsTheRateInForce()
        {
            var oAnswer = goHost.Call(HttpMethod.Get, "Prestamos/PRSTMS/getUsuraActual/DEMO");

            Assert.Equal(HttpStatusCode.OK, oAnswer.Status);
            Assert.Equal("\"3.23\"", oAnswer.Body);
        }

        // Job 5: a product's documents for one form, and its disbursement filter, from ProductosxFondo.
        [Fact]
        public void ProductConfigurationIsReadFromTheProduct()
        {
            var oDocs = goHost.Call(HttpMethod.Get, "Prestamos/PRSTMS/getDocumentosxProducto?idkatios=DEMO&producto=LIBRANZA&forma=WEB");
            var oFiltro = goHost.Call(HttpMethod.Get, "Prestamos/PRSTMS/getFiltroXMLCC/DEMO/LIBRANZA");

            Assert.Contains("DESPRENDIBLE", oDocs.Body);
            Assert.DoesNotContain("PAGARE", oDocs.Body);
            Assert.Contains("AHORROS", oFiltro.Body);
        }

        // Job 9: a user's simulator configuration is written with its details and read back by e-mail.
        [Fact]
        public void SimulatorConfigurationIsSavedAndReadByMail()
        {
            string sMail = "sim" + Guid.NewGuid().ToString("N").Substring(0, 8) + "@demo.co";
            var oUser = goHost.Call(HttpMethod.Get, "Prestamos/simulador/GetConfiguracionesByCorreo?mail=" + sMail);
            string sId = System.Text.RegularExpressions.Regex.Match(oUser.Body, "\"ID\":(\\d+)").Groups[1].Value;

            var oNew = goHost.Call(HttpMethod.Post, "Prestamos/simulador/PostEncabezadoConfiguracion",
                "{\"idUsuario\":" + sId + ",\"descripcion\":\"Libranza 36\",\"SimDetConfiguraciones\":[{\"nValor\":36,\"maxValor\":72,\"minValor\":6,\"stepValor\":6,\"sigla\":\"PLAZO\",\"nPrec\":0,\"metodologia\":\"FIJA\",\"valorCargo\":0,\"descripcion\":\"Plazo\",\"bActivo\":true}]}");
            var oRead = goHost.Call(HttpMethod.Get, "Prestamos/simulador/GetConfiguracionesByCorreo?mail=" + sMail);

            Assert.Equal(HttpStatusCode.OK, oNew.Status);
            Assert.Contains("Libranza 36", oRead.Body);
            Assert.Contains("\"sigla\":\"PLAZO\"", oRead.Body);
        }
    }
}
