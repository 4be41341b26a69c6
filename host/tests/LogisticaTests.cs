using System.Net.Http;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Host.Tests
{
    // Logistica's jobs through the running app: the demo company's frames (Integraciones) sent to the
    // carriers' replacement (stubs/Carriers).
    [Collection("Host")]
    public class LogisticaTests
    {
        private readonly HostFixture goHost;

        public LogisticaTests(HostFixture oHost) { goHost = oHost; }

        private JObject Llamar(string sAccion, string sOperador, string sJson)
        {
            return JObject.Parse(goHost.Call(HttpMethod.Post, "Logistica/Logistica/" + sAccion + "/DEMO/" + sOperador, sJson).Body);
        }

        [Fact]
        public void CotizarCobraSegunPesoYZona()
        {
            decimal nCerca = (decimal)Llamar("Cotizar", "FEDEX", "{CPOrigen: '01000', CPDestino: '01100', Peso: 2}")["VALOR"];
            decimal nLejos = (decimal)Llamar("Cotizar", "FEDEX", "{CPOrigen: '01000', CPDestino: '64000', Peso: 2}")["VALOR"];
            decimal nPesado = (decimal)Llamar("Cotizar", "ESTAFETA", "{CPOrigen: '01000', CPDestino: '64000', Peso: 7}")["VALOR"];
            Assert.True(nCerca > 0 && nLejos > nCerca && nPesado > nLejos);
            Assert.Equal("ERROR", (string)Llamar("Cotizar", "FEDEX", "{CPOrigen: '01000', CPDestino: '64000', Peso: 0}")["VALOR"]);
            Assert.Equal("NO SE ENCONTRO OPERADOR", (string)Llamar("Cotizar", "DHL", "{}")["RESPUESTA"]);
        }

        [Fact]
        public void ObtenerGuiaDaUnNumeroNuevo()
        {
            string sJson = "{CPOrigen: '06600', CPDestino: '44100', Peso: 1.5}";
            string sPrimera = (string)Llamar("ObtenerGuia", "ESTAFETA", sJson)["TRACKING"];
            string sSegunda = (string)Llamar("ObtenerGuia", "ESTAFETA", sJson)["TRACKING"];
            Assert.StartsWith("0660044100", sPrimera);
            Assert.NotEqual(sPrimera, sSegunda);
        }

        [Fact]
        public void RastreoSigueLaGuiaEmitida()
        {
            string sGuia = (string)Llamar("ObtenerGuia", "FEDEX", "{CPOrigen: '03100', CPDestino: '72000', Peso: 3}")["TRACKING"];
            JObject jRastreo = Llamar("Rastreo", "FEDEX", "{Guia: '" + sGuia + "'}");
            Assert.Equal(sGuia, (string)jRastreo["TRACKING"]);
            Assert.Contains("03100 to 72000", (string)jRastreo["ESTATUS"]);

            JObject jDesconocida = Llamar("Rastreo", "FEDEX", "{Guia: '999999999999'}");
            Assert.Equal("ERROR", (string)jDesconocida["ESTATUS"]);
            Assert.Contains("cannot be found", (string)jDesconocida["MENSAJE"]);
        }
    }
}
