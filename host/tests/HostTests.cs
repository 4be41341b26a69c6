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

        /// <summary>Calls a route of the running apps (sPath under http://127.0.0.1:8080/, such as
        /// "Personas/..."), with a JSON body when one is given; answers the status and the body.</summary>
        public (HttpStatusCode Status, string Body) Call(HttpMethod oMethod, string sPath, string sJson = null)
        {
            HttpRequestMessage oRequest = new HttpRequestMessage(oMethod, "http://127.0.0.1:8080/" + sPath);
            oRequest.Headers.Add("Accept", "application/json");
            if (sJson != null) oRequest.Content = new StringContent(sJson, System.Text.Encoding.UTF8, "application/json");
            HttpResponseMessage oResponse = Client.SendAsync(oRequest).Result;
            return (oResponse.StatusCode, oResponse.Content.ReadAsStringAsync().Result);
        }

        public void Dispose()
        {
            Client.Dispose();
            Run("stop.sh");
        }
    }

    /// <summary>Every test class that calls the running apps joins this collection: the apps start once.</summary>
    [CollectionDefinition("Host")]
    public class HostCollection : ICollectionFixture<HostFixture> { }

    [Collection("Host")]
    public class HostTests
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
            var oAnswer = goHost.Call(HttpMethod.Get, "ServGenerales/General/XmlPreguntas/DEMO");

            Assert.Equal(HttpStatusCode.OK, oAnswer.Status);
            Assert.Contains("PREGUNTA", oAnswer.Body);
        }
    }
}
