using System.Xml;
using M3.Models.Maestro;
using Xunit;

namespace M3.Tests
{
    // The product family as the product lookups return it (RESPUESTA/M3GRP), read the way the
    // product master's routes read it before answering.
    public class M3PrdGrpTests
    {
        [Fact]
        public void LeeLaFamiliaConSusItemsPreciosYPacks()
        {
            var xRespuesta = new XmlDocument();
            xRespuesta.LoadXml("<RESPUESTA><M3GRP SKP1=\"CAFE\" TIPO=\"PRD\" NOMBRE=\"Cafe\" ESTADO=\"true\" RATING=\"4.5\">" +
                "<M3PGL SKU=\"CAFE-250\" LOTE=\"1\" NOMBRE1=\"Cafe 250 g\"><M3PrdLista IDLISTA=\"L1\" PRECIO=\"120.50\"/>" +
                "<M3PACK SKUHIJO=\"TAZA\" LOTEHIJO=\"1\" CANTIDAD=\"2\" ORDEN=\"1\"/></M3PGL>" +
                "<M3PGL SKU=\"CAFE-500\" LOTE=\"1\"/></M3GRP></RESPUESTA>");
            xRespuesta.LoadXml(xRespuesta.SelectSingleNode("RESPUESTA").InnerXml);

            M3PrdGrp oM3PrdGrp = new M3PrdGrp().serializarFromXML(xRespuesta);

            Assert.Equal("CAFE", oM3PrdGrp.SKP1);
            Assert.True(oM3PrdGrp.ESTADO);
            Assert.Equal(new[] { "CAFE-250", "CAFE-500" }, oM3PrdGrp.LoM3PrdGeneral.ConvertAll(x => x.SKU));
            Assert.Equal(120.50m, oM3PrdGrp.LoM3PrdGeneral[0].LoM3PrdLista.PRECIO);
            Assert.Equal("TAZA", oM3PrdGrp.LoM3PrdGeneral[0].M3PACK[0].SKUHIJO);
            Assert.Equal(2, oM3PrdGrp.LoM3PrdGeneral[0].M3PACK[0].Cantidad);
        }
    }
}
