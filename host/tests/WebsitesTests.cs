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
        public void CadaCanalEntregaSuToken()
        {
            foreach (string sCanal in new[] { "FFRAPPI/RAPPI", "FFIFOOD/IFOOD", "FFUBER/UBER", "FFDIDI/DIDI" })
                Assert.Equal("OK", (string)Llamar(HttpMethod.Get, "token/DEMO/" + sCanal)["RESPUESTA"]);
            Assert.Equal("NO SE ENCONTRO IDCONEXION", (string)Llamar(HttpMethod.Get, "token/DEMO/FFJUSTO/JUSTO")["RESPUESTA"]);
        }

        [Fact]
        public void LaTiendaDeIfoodDiceSiEstaAbiertaYQuienEs()
        {
            Llamar(HttpMethod.Get, "token/DEMO/FFIFOOD/IFOOD");
            int nHora = DateTime.Now.Hour;
            Assert.Equal(nHora >= 8 && nHora < 22, (bool)Llamar(HttpMethod.Get, "storeStatus/DEMO/FFIFOOD/IFOOD/100")["RESPUESTA"][0]["available"]);
            Assert.False((bool)Llamar(HttpMethod.Get, "storeStatus/DEMO/FFIFOOD/IFOOD/200")["RESPUESTA"][0]["available"]);
            Assert.Equal("Empresa Demo Centro", (string)Llamar(HttpMethod.Get, "infoMerchant/DEMO/FFIFOOD/IFOOD/100")["RESPUESTA"]["name"]);
            Assert.Equal("NO HICE NADA", (string)Llamar(HttpMethod.Get, "infoMerchant/DEMO/FFIFOOD/IFOOD/999")["RESPUESTA"]);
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
