using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Runtime.CompilerServices;
using Xunit;

namespace Host.Tests
{
    /// <summary>Starts the web apps with host/start.sh (the apps built into their src/bin) and stops them after.</summary>
    public sealed class HostFixture : IDisposable
    {
        public readonly HttpClient Client = new HttpClient { Timeout = TimeSpan.FromMinutes(2) };
        private readonly string gsHost;

        public HostFixture()
        {
            gsHost = HostFolder();
            Run("start.sh");
        }

        private static string HostFolder([CallerFilePath] string sThisFile = "")
        {
            return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(sThisFile), ".."));
        }

        private void Run(string sScript)
        {
            using (Process p = Process.Start(new ProcessStartInfo("bash", Path.Combine(gsHost, sScript)) { UseShellExecute = false }))
            {
                p.WaitForExit();
                if (p.ExitCode != 0) throw new Exception(sScript + " exited with " + p.ExitCode);
            }
        }

        public void Dispose()
        {
            Client.Dispose();
            Run("stop.sh");
        }
    }

    public class HostTests : IClassFixture<HostFixture>
    {
        private readonly HostFixture goHost;

        public HostTests(HostFixture oHost) { goHost = oHost; }

        // An unknown controller under the app's virtual path reaches the routes that its own
        // Application_Start registered: Web API answers 404 with its own message, not nginx's or Mono's.
        [Theory]
        [InlineData("Documentos")]
        [InlineData("IntegracionLantelio")]
        [InlineData("Logistica")]
        [InlineData("M3")]
        [InlineData("Personas")]
        [InlineData("Prestamos")]
        [InlineData("ServGenerales")]
        [InlineData("WebSites")]
        public void UnknownRouteAnswersWebApi404(string sVPath)
        {
            string sUrl = "http://127.0.0.1:8080/" + sVPath + "/api/noexiste";
            HttpRequestMessage oRequest = new HttpRequestMessage(HttpMethod.Get, sUrl);
            oRequest.Headers.Add("Accept", "application/json");
            HttpResponseMessage oResponse = goHost.Client.SendAsync(oRequest).Result;
            string sBody = oResponse.Content.ReadAsStringAsync().Result;

            Assert.Equal(HttpStatusCode.NotFound, oResponse.StatusCode);
            Assert.Contains("No HTTP resource was found that matches the request URI", sBody);
            Assert.Contains("/" + sVPath + "/api/noexiste", sBody);
        }

        // A route whose action reads the database gets its answer through the SQL Server stand-in
        // (test.sh starts it): the demo company's questions from W9_GETXMLPREGUNTAS.
        [Fact]
        public void XmlPreguntasReadsTheDemoCompanyThroughTheStandIn()
        {
            HttpRequestMessage oRequest = new HttpRequestMessage(HttpMethod.Get, "http://127.0.0.1:8080/ServGenerales/General/XmlPreguntas/DEMO");
            oRequest.Headers.Add("Accept", "application/json");
            HttpResponseMessage oResponse = goHost.Client.SendAsync(oRequest).Result;
            string sBody = oResponse.Content.ReadAsStringAsync().Result;

            Assert.Equal(HttpStatusCode.OK, oResponse.StatusCode);
            Assert.Contains("PREGUNTA", sBody);
        }
    }
}
