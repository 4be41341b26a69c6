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
            // The transactions API's replacement (stubs/TransaccionesApi) holds the sale; its lines go to
        // the Helisa sheet under pathBase, net of tax, the shipping line as TRANSPORTE.
        [Fact]
        public void LaVentaSeExportaAHelisa()
        {
            JObject jVenta = JObject.Parse("{number: 'FV-" + gsId + "', date_calendar: '2026-12-10', id: 'H" + gsId + "', idLocation: '1', persons: [{id: '900100200', name: 'Ana Gomez'}],"
                + "data: [{name: 'Comentarios', value: 'Urgente'}, {name: 'UbicDestino', value: 'CC01'}], items: [{id: 'CAF250', total: 238, punit: 119, tax: '19', name: 'CAF250-Cafe de altura',"
                + "helCod: '4101', quantity: 2}, {id: '90050', total: 50, punit: 50, tax: '0', name: 'Envio', helCod: '4105', quantity: 1}]}");
            goHost.Client.PostAsync("http://127.0.0.1:8155/Transactions/Helisa/H" + gsId + "?IDKATIOS=DEMO", new StringContent(jVenta.ToString())).Wait();
            Assert.Equal("Ok", goHost.Call(HttpMethod.Post, "WebSites/Websites/GenerarHelisa/DEMO?trx=H" + gsId).Body.Trim('"'));

            string sHoja = System.Text.Encoding.GetEncoding("ISO-8859-1").GetString(File.ReadAllBytes("/tmp/sistema/files/helisa/H" + gsId + "-Ana Gomez.xls"));
            foreach (string sCelda in new[] { "FV-" + gsId, "10/12/2026", "CAF250-Cafe de altura", "TRANSPORTE", "CC01 - Urgente", "200" })
                Assert.Contains(sCelda, sHoja);
            // A transaction the API doesn't hold writes no file.
            goHost.Call(HttpMethod.Post, "WebSites/Websites/GenerarHelisa/DEMO?trx=X" + gsId);
            Assert.Empty(Directory.GetFiles("/tmp/sistema/files/helisa", "X" + gsId + "-*"));
        }
    }
}
