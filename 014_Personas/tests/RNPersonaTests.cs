using System.IO;
using System.Linq;
using Newtonsoft.Json.Linq;
using Personas.Models;
using Personas.Negocio;
using Xunit;

namespace Personas.Tests
{
    // invitarPersona builds the invited person with crearPersona; the verification mail is made
    // with armarHtmlVerificacion, and contacts get their key from generarKeyContacto.
    // RNPersona finds the demo company's database through the SQL Server stand-in.
    public class RNPersonaTests
    {
        private readonly RNPersona goPersona = new RNPersona("DEMO");

        [Fact]
        public void CrearPersonaArmaLaPersonaInvitadaConSusContactos()
        {
            Persona oPersona = goPersona.crearPersona("123", JObject.Parse(
                "{Nombre: 'ana maria', Apellido: 'perez', Celular: '3001234567', Email: 'ana@demo.co', Usuario: 'admin'}"));

            Assert.Equal("8", oPersona.TipoDoc);
            Assert.Equal("123", oPersona.NoDoc);
            Assert.Equal("ANA MARIA", oPersona.Nombre1);
            Assert.Equal("PEREZ", oPersona.Apellido1);
            Assert.Matches("^[0-9]{4}$", oPersona.KeyMail);
            Assert.Equal(oPersona.KeyMail, oPersona.KeySMS);
            Assert.Equal(new[] { "MOVIL:3001234567", "CORREO:ana@demo.co" }, oPersona.PContactoList.Select(c => c.Tipo + ":" + c.Valor1));
            Assert.All(oPersona.PContactoList, c => Assert.Equal(oPersona.KeyMail, c.IdKey));

            // Without a mobile number only the mail contact is made.
            oPersona = goPersona.crearPersona("124", JObject.Parse("{Nombre: 'luis', Celular: '', Email: 'luis@demo.co', Usuario: 'admin'}"));
            Assert.Equal(new[] { "CORREO" }, oPersona.PContactoList.Select(c => c.Tipo));
        }

        [Fact]
        public void GenerarKeyContactoDeOtroTipoCifraLosDatosDelContacto()
        {
            var oContacto = new PContacto { TDoc = "1", NDoc = "123", Tipo = "FIJO", Valor1 = "ana@demo.co", Nombre = "CASA" };

            string sKey = goPersona.generarKeyContacto(null, oContacto.Tipo, oContacto);

            Assert.Matches("^[^/={+]{8,49}$", sKey);
        }

        [Fact]
        public void ArmarHtmlVerificacionLlenaLaPlantillaDeLaEmpresa()
        {
            string sCarpeta = "/tmp/personas-tests/Docs/DEMO/";
            Directory.CreateDirectory(sCarpeta);
            File.WriteAllText(sCarpeta + "PruebaVerificacion.xsl",
                "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'><xsl:output method='text'/>" +
                "<xsl:template match='/DATOS'><xsl:value-of select='concat(NOMBRE,\"|\",NDOC,\"|\",EMPRESA,\"|\",CODIGO,\"|\",URLSTORAGE)'/></xsl:template></xsl:stylesheet>");

            var oNatural = new PNatural { TipoDoc = "1", NoDoc = "123", Nombre1 = "ANA", RazonSocial = "X" };
            Assert.Equal("ANA|123|DEMO|4321|http://127.0.0.1:8080/Storage", goPersona.armarHtmlVerificacion("4321", oNatural, "PruebaVerificacion.xsl"));

            // A company (document type 3) is greeted by its business name.
            var oEmpresa = new PNatural { TipoDoc = "3", NoDoc = "900", Nombre1 = "X", RazonSocial = "ACME SAS" };
            Assert.StartsWith("ACME SAS|900|", goPersona.armarHtmlVerificacion("4321", oEmpresa, "PruebaVerificacion.xsl"));

            Assert.Equal("ERROR", goPersona.armarHtmlVerificacion("4321", oNatural, "NoExiste.xsl"));
        }
    }
}
