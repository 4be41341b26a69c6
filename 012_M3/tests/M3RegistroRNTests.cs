using System.Collections.Generic;
using System.Xml;
using M3.Negocio.Registro;
using ServGenerales.Models.BPM;
using Xunit;

namespace M3.Tests
{
    // The registration action's settings: each @DET_<concept> becomes a detail line whose value is
    // an XPath of the process (XML_M3), a sum over XPaths (OP_XML_M3) or the literal value.
    public class M3RegistroRNTests
    {
        [Fact]
        public void LasLineasDeDetalleLeenElProcesoSegunSuEstructura()
        {
            var xProceso = new XmlDocument();
            xProceso.LoadXml("<M3 Valor=\"100\"><Item V=\"2\"/><Item V=\"3\"/></M3>");
            var oAdicionales = new List<AdicAccionesProc>
            {
                new AdicAccionesProc { Atributo = "@DET_CANTIDAD", Estructura = "OP_XML_M3", Valor = "@[+ //Item/@V" },
                new AdicAccionesProc { Atributo = "@DET_TOTAL", Estructura = "OP_XML_M3", Valor = "@[+ //Item/@V /M3/@Valor" },
                new AdicAccionesProc { Atributo = "@DET_PRECIO", Estructura = "XML_M3", Valor = "/M3/@Valor" },
                new AdicAccionesProc { Atributo = "@DET_NOTA", Estructura = "", Valor = "contado" },
                new AdicAccionesProc { Atributo = "@DET_FALTA", Estructura = "XML_M3", Valor = "/M3/@NoExiste" },
                new AdicAccionesProc { Atributo = "REGNombre", Estructura = "", Valor = "no es detalle" },
            };

            var oRegistro = new M3RegistroRN((M3.Negocio.RNM3)null);
            var lDetalle = oRegistro.CrearDetalleRegistro(oAdicionales, xProceso);

            Assert.Equal(new[] { "CANTIDAD", "TOTAL", "PRECIO", "NOTA", "FALTA" }, lDetalle.ConvertAll(x => x.NombreConcepto));
            Assert.Equal(new[] { "5", "105", "100", "contado", "0" }, lDetalle.ConvertAll(x => x.Valor));
            Assert.Equal("0", oRegistro.GetValorAdicionales(oAdicionales, "@DET_NOEXISTE", xProceso));
        }
    }
}
