using System;
using System.Net;
using System.Net.Http;
using Xunit;

namespace Host.Tests
{
    /// <summary>ServGenerales' jobs through the running app, for the demo company.</summary>
    [Collection("Host")]
    public class ServGeneralesTests
    {
        private readonly HostFixture goHost;

        public ServGeneralesTests(HostFixture oHost) { goHost = oHost; }

        private static string Unico() { return DateTime.Now.Ticks.ToString(); }

        // Parameters: a group's rows of the company (v1, XML to JSON), of the application (v2), and
        // the financial configuration with its JSON documents parsed; an unknown company is refused.
        [Fact]
        public void ParametrosListTheGroupAndTheFinancialConfiguration()
        {
            var oV1 = goHost.Call(HttpMethod.Get, "ServGenerales/Parametros/getParametros/DEMO/1/0");
            var oV2 = goHost.Call(HttpMethod.Get, "ServGenerales/Parametros/getParametrosV2/DEMO/1/1");
            var oConfig = goHost.Call(HttpMethod.Get, "ServGenerales/Parametros/configFinanciera/DEMO");
            var oNoExiste = goHost.Call(HttpMethod.Get, "ServGenerales/Parametros/configFinanciera/NOEXISTE");

            Assert.Contains("Pasaporte", oV1.Body);
            Assert.Contains("\"Valor\":\"NIT\"", oV2.Body);
            Assert.DoesNotContain("Pasaporte", oV2.Body);
            Assert.Contains("\"CARGOS\":{\"Estudio\"", oConfig.Body);
            Assert.Equal(HttpStatusCode.BadRequest, oNoExiste.Status);
        }

        // Reason codes: those saved on a new consecutive are checked in the company's list; an
        // unknown reason code answers the database's refusal in the code's RESPUESTA.
        [Fact]
        public void CausalesSavedOnAConsecutiveAreChecked()
        {
            string sCtivo = "T" + Unico();
            var oGuardar = goHost.Call(HttpMethod.Post, "ServGenerales/Causales/GuardarCausales/DEMO",
                "{\"Causales\":[{\"NoCausal\":2,\"ctivo\":\"" + sCtivo + "\",\"Observaciones\":\"sin soporte\",\"NivelEstado\":1}]}");
            var oCheck = goHost.Call(HttpMethod.Get, "ServGenerales/Causales/getCausalesCtivo?IdLorrinix=DEMO&perCausales=&Ctivo=" + sCtivo);
            var oMal = goHost.Call(HttpMethod.Post, "ServGenerales/Causales/GuardarCausales/DEMO",
                "{\"Causales\":[{\"NoCausal\":99,\"ctivo\":\"" + sCtivo + "\"}]}");

            Assert.Contains("OKCausales", oGuardar.Body);
            Assert.Contains("\"NoCausal\":2", oCheck.Body);
            Assert.Contains("sin soporte", oCheck.Body);
            Assert.Contains("La causal 99 no existe", oMal.Body);
        }

        // The generic gateway runs the named procedure with the company and the DATOS given, and
        // answers its rows with the DATOS sent.
        [Fact]
        public void GatewayRunsTheNamedProcedureWithTheGivenData()
        {
            var oRta = goHost.Call(HttpMethod.Get, "ServGenerales/General/ejecutar_stored_generico/DEMO?stored_name=SP_GetCausales&attributes="
                + Uri.EscapeDataString("{\"DATOS\":{\"PerCausales\":\"2,3\"}}"));

            Assert.Equal(HttpStatusCode.OK, oRta.Status);
            Assert.Contains("Capacidad de pago insuficiente", oRta.Body);
            Assert.Contains("Cliente desiste", oRta.Body);
            Assert.DoesNotContain("Documentos incompletos", oRta.Body);
        }

        // CRUD form definitions: the form's schemas as lists; an unknown form is refused.
        [Fact]
        public void CrudFormsGiveTheEntitysSchemas()
        {
            var oForm = goHost.Call(HttpMethod.Get, "ServGenerales/crud/forms/DEMO/OFICINAS");
            var oNada = goHost.Call(HttpMethod.Get, "ServGenerales/crud/forms/DEMO/NADA");

            Assert.Contains("\"esquemas\":[{\"type\":\"object\"", oForm.Body);
            Assert.Contains("\"registros\":[{\"Ciudad\":\"Bogota\"", oForm.Body);
            Assert.Equal(HttpStatusCode.BadRequest, oNada.Status);
        }
    }
}
