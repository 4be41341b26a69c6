using System;
using System.Net;
using System.Net.Http;
using Xunit;

namespace Host.Tests
{
    /// <summary>Personas' jobs through the running app, for the demo company; each test writes
    /// persons with a document number of its own.</summary>
    [Collection("Host")]
    public class PersonasTests
    {
        private readonly HostFixture goHost;

        public PersonasTests(HostFixture oHost) { goHost = oHost; }

        /// <summary>A document number no earlier run has used.</summary>
        internal static string NuevoDoc() { return (DateTime.UtcNow.Ticks / 1000 % 10000000000).ToString(); }

        /// <summary>Registers a natural person through CRU_PERSONAS and answers its document.</summary>
        internal static string RegistrarPersona(HostFixture oHost, string sNombre1, string sApellido1)
        {
            string sNDoc = NuevoDoc();
            var oAnswer = oHost.Call(HttpMethod.Post, "Personas/Personas/CRU_PERSONAS",
                "{IdLorrinix:'DEMO',TDOC:'1',oPersona:{TipoDoc:'1',NoDoc:'" + sNDoc + "',Nombre1:'" + sNombre1 + "',Nombre2:'',Apellido1:'" + sApellido1 +
                "',Apellido2:'',Celular:'300" + sNDoc.Substring(3) + "',Email:'" + sNDoc + "@demo.test',Clave:'',FechaNac:'1990-05-01',Sexo:'F'," +
                "PContactoList:[{Tipo:'CORREO',Nombre:'CORREO',Valor1:'" + sNDoc + "@demo.test',Principal:'1'}],PerXTipo:[{Id:'CLIENTE',ADICIONALES:[]}]}}");
            Assert.Equal(HttpStatusCode.OK, oAnswer.Status);
            return sNDoc;
        }

        [Fact]
        public void CruPersonasGuardaLaPersonaYSusDatosYSeLee()
        {
            string sNDoc = RegistrarPersona(goHost, "Ana", "Lopez");

            var oAnswer = goHost.Call(HttpMethod.Get, "Personas/Personas/DEMO/1/" + sNDoc);

            Assert.Equal(HttpStatusCode.OK, oAnswer.Status);
            Assert.Contains("\"Nombre1\":\"Ana\"", oAnswer.Body);
            Assert.Contains("\"FechaNac\":\"1990-05-01\"", oAnswer.Body);
            Assert.Contains("\"Email\":\"" + sNDoc + "@demo.test\"", oAnswer.Body);
            // A person without a document is the procedure's own error.
            oAnswer = goHost.Call(HttpMethod.Post, "Personas/Personas/CRU_PERSONAS",
                "{IdLorrinix:'DEMO',TDOC:'1',oPersona:{TipoDoc:'',NoDoc:'12345',Nombre1:'X',Clave:'',PerXTipo:[]}}");
            Assert.Equal(HttpStatusCode.BadRequest, oAnswer.Status);
            Assert.Contains("obligatorios", oAnswer.Body);
        }

        [Fact]
        public void BuscaPersonasPorNombreYDocumento()
        {
            string sNDoc = RegistrarPersona(goHost, "Zoila", "Buscada");
            RegistrarPersona(goHost, "Zoila", "Otra");

            var oParcial = goHost.Call(HttpMethod.Get, "Personas/Personas/getPersonas/DEMO?busqueda=Zoila");
            var oExacto = goHost.Call(HttpMethod.Get, "Personas/Personas/getPersonasExactoNombre?idLorrinix=DEMO&sBusqueda=" + sNDoc);

            Assert.True(oParcial.Body.Split(new[] { "Zoila" }, StringSplitOptions.None).Length > 2, oParcial.Body);
            Assert.Contains(sNDoc, oExacto.Body);
            Assert.Contains("Zoila", oExacto.Body);
        }
    }
}
