using System.Web.Http.Results;
using Logistica.Controllers;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Logistica.Tests
{
    // The Logistica routes hand a quote, a label or a tracking request to the carrier named in the
    // URL (RNFedex, RNEstafeta), which find the demo company's database through the SQL Server
    // stand-in. These tests run without the carriers' settings, so no carrier is reached here
    // (host/tests/LogisticaTests.cs calls them through the running app).
    public class LogisticaControllerTests
    {
        private readonly LogisticaController goControlador = new LogisticaController();
        private static readonly JObject gjParams = JObject.Parse("{CPOrigen: '01000', CPDestino: '64000', Peso: 2}");

        private static JObject Respuesta(System.Web.Http.IHttpActionResult oResultado)
        {
            return ((OkNegotiatedContentResult<JObject>)oResultado).Content;
        }

        [Fact]
        public void RastreoLlegaAlOperadorSinImportarMayusculas()
        {
            Assert.Equal("FEDEX", (string)Respuesta(goControlador.Rastreo("DEMO", "fedex", gjParams))["OPERADOR"]);
            Assert.Equal("ESTAFETA", (string)Respuesta(goControlador.Rastreo("DEMO", "Estafeta", gjParams))["OPERADOR"]);
        }

        [Fact]
        public void UnOperadorDesconocidoNoSeAtiende()
        {
            Assert.Equal("NO SE ENCONTRO OPERADOR", (string)Respuesta(goControlador.Cotizar("DEMO", "DHL", gjParams))["RESPUESTA"]);
            Assert.Equal("NO SE ENCONTRO OPERADOR", (string)Respuesta(goControlador.ObtenerGuia("DEMO", "DHL", gjParams))["RESPUESTA"]);
            Assert.Equal("NO SE ENCONTRO OPERADOR", (string)Respuesta(goControlador.Rastreo("DEMO", "DHL", gjParams))["RESPUESTA"]);
        }

        [Fact]
        public void SinRespuestaDelOperadorLaCotizacionYLaGuiaRespondenError()
        {
            JObject jFedex = Respuesta(goControlador.Cotizar("DEMO", "FEDEX", gjParams));
            Assert.Equal("FEDEX", (string)jFedex["OPERADOR"]);
            Assert.Equal("COTIZAR", (string)jFedex["ACCION"]);
            Assert.Equal("ERROR", (string)jFedex["VALOR"]);

            JObject jEstafeta = Respuesta(goControlador.ObtenerGuia("DEMO", "ESTAFETA", gjParams));
            Assert.Equal("ESTAFETA", (string)jEstafeta["OPERADOR"]);
            Assert.Equal("OBTGUIA", (string)jEstafeta["ACCION"]);
            Assert.Equal("ERROR", (string)jEstafeta["TRACKING"]);
        }
    }
}
