using System;
using System.Configuration;
using M3.Models.Maestro;
using M3.Negocio.ConectCouch;
using Xunit;

namespace M3.Tests
{
    // The company's documents in CouchDB (pouchdb-server, started by tools/services/start.sh), as
    // a hub change stores its location.
    public class CouchPRDV2Tests
    {
        [Fact]
        public void GuardarUnaUbicacion_EscribeLaUbicacion_YOtraVezLaReemplaza()
        {
            var oCouch = new CouchPRDV2("DEMO", ConfigurationManager.AppSettings["STRCOUCH"]);
            string sId = Guid.NewGuid().ToString("N");

            Assert.Equal("", oCouch.GuardarUnaUbicacion(new M3Ubicacion { IDUbicacion = sId, Nombre = "Bodega norte" }));
            Assert.Equal("Bodega norte", oCouch.getDocument("/ubicaciones_demo", sId)["ListCods"]["Nombre"].ToString());

            Assert.Equal("", oCouch.GuardarUnaUbicacion(new M3Ubicacion { IDUbicacion = sId, Nombre = "Bodega sur" }));
            Assert.Equal("Bodega sur", oCouch.getDocument("/ubicaciones_demo", sId)["ListCods"]["Nombre"].ToString());
            Assert.Null(oCouch.getDocument("/ubicaciones_demo", sId + "x"));
        }
    }
}
