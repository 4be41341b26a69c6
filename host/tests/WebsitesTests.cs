using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Host.Tests
{
    // Websites' jobs through the running app.
    [Collection("Host")]
    public class WebsitesTests
    {
        private readonly HostFixture goHost;
        private readonly string gsId = DateTime.Now.Ticks.ToString();

        public WebsitesTests(HostFixture oHost) { goHost = oHost; }

        private JObject Llamar(HttpMethod oMetodo, string sRuta, string sJson = null)
        {
            var oRespuesta = goHost.Call(oMetodo, "WebSites/Websites/" + sRuta, sJson);
            Assert.Equal(HttpStatusCode.OK, oRespuesta.Status);
            return JObject.Parse(oRespuesta.Body);
        }

        [Fact]
        public void DiagnosticoTrazaElWebhookYLeeMySQL()
        {
            Assert.Equal(gsId, (string)Llamar(HttpMethod.Post, "testWebHook/DEMO", "{pedido: '" + gsId + "'}")["pedido"]);
            Assert.Contains(gsId, File.ReadAllText("/tmp/sistema/trace/Trace-" + DateTime.Now.ToString("yyyyMMdd") + ".txt"));

            JObject jProductos = Llamar(HttpMethod.Post, "funcionaMySQL", "{query: 'SELECT * FROM productos WHERE cantidad > 10'}");
            Assert.Equal(new[] { "CAM-001" }, jProductos.Properties().Select(p => (string)p.Value["SKU"]));
            Assert.NotNull(Llamar(HttpMethod.Post, "funcionaMySQL", "{query: 'SELECT * FROM noexiste'}")["error"]);
        }
    }
}
