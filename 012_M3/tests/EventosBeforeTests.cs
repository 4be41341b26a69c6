using System.Collections.Generic;
using System.Xml;
using M3.Models.Registro;
using M3.Negocio.Proceso.Eventos;
using ServGenerales.Models.BPM;
using Xunit;

namespace M3.Tests
{
    // The events that move a process to another work location before it is registered.
    public class EventosBeforeTests
    {
        private static M3Procesos Proceso()
        {
            var oM3Procesos = new M3Procesos();
            oM3Procesos.Ubic1 = 3;
            oM3Procesos.M3FTrabajo.IdUbic = 1;
            oM3Procesos.lM3PDinamicas.Add(new M3PDinamicas("UBIC_DESTINO", "7"));
            return oM3Procesos;
        }

        private static XmlDocument Eventos(string sXml)
        {
            var xEventos = new XmlDocument();
            xEventos.LoadXml(sXml);
            return xEventos;
        }

        // CHGUBIC takes the location from the dynamic it names (as does the action's
        // DIN_CAMBIOUBIC); CHGFIRSTUBIC goes back to Ubic1, and a dynamic that is missing changes nothing.
        [Fact]
        public void CambioDeUbicacionTomaLaDinamicaQueNombraElEvento()
        {
            var oM3Procesos = Proceso();
            new EventosBefore().ProcesarEventsBefore(ref oM3Procesos,
                Eventos("<Respuesta><ACCION><TIPO>CHGUBIC</TIPO><DINAMICA> ubic_destino </DINAMICA></ACCION></Respuesta>"));
            Assert.Equal(7, oM3Procesos.M3FTrabajo.IdUbic);

            oM3Procesos = Proceso();
            new EventosBefore().CambioUbicacion(ref oM3Procesos,
                new List<AdicAccionesProc> { new AdicAccionesProc { Atributo = "DIN_CAMBIOUBIC", Valor = "UBIC_DESTINO" } });
            Assert.Equal(7, oM3Procesos.M3FTrabajo.IdUbic);

            oM3Procesos = Proceso();
            new EventosBefore().ProcesarEventsBefore(ref oM3Procesos,
                Eventos("<Respuesta><ACCION><TIPO>CHGFIRSTUBIC</TIPO></ACCION><ACCION><TIPO>CHGUBIC</TIPO><DINAMICA>NO_EXISTE</DINAMICA></ACCION></Respuesta>"));
            Assert.Equal(3, oM3Procesos.M3FTrabajo.IdUbic);
        }
    }
}
