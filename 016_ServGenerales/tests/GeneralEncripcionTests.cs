using System;
using System.IO;
using System.Web;
using ServGenerales.Controllers;
using Xunit;

namespace ServGenerales.Tests
{
    public class GeneralEncripcionTests
    {
        private static void Pedir(string sRuta, string sConsulta)
        {
            HttpContext.Current = new HttpContext(new HttpRequest("", "http://127.0.0.1/ServGenerales/General/" + sRuta, sConsulta), new HttpResponse(TextWriter.Null));
        }

        [Fact]
        public void Encriptar_ThenDesencriptar_GivesTheTextBackWithTheSameKey()
        {
            Pedir("Encriptar", "aEncriptar=clave+123&key=K1");
            string sCifrado = new GeneralController().encriptar();
            Assert.NotEqual("clave 123", sCifrado);

            Pedir("desencriptar", "aEncriptar=" + Uri.EscapeDataString(Uri.EscapeDataString(sCifrado)) + "&key=K1");
            Assert.Equal("clave 123", new GeneralController().desencriptar());

            Pedir("desencriptar", "aEncriptar=" + Uri.EscapeDataString(Uri.EscapeDataString(sCifrado)) + "&key=K2");
            Assert.NotEqual("clave 123", new GeneralController().desencriptar());
        }
    }
}
