using System.IO;
using System.Xml;
using Newtonsoft.Json.Linq;
using TraductorEngine;
using Xunit;

namespace TraductorEngine.Tests
{
    public class TradEngineTests
    {
        // The demo company's order template is read from the database by the file's prefix (PED): its
        // dictionary names the colours, each item's in one array; the file is taken away.
        [Fact]
        public void GetTraduccion_TakesTheTemplateOfTheFilesPrefixFromTheDatabase()
        {
            string sDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(sDir);
            string sDatos = Path.Combine(sDir, "PED_2.xml");
            File.WriteAllText(sDatos, "<Pedido><Cliente>Luis</Cliente><Item><Color>r</Color></Item><Item><Color>A</Color></Item></Pedido>");
            string sRespuesta = "";
            XmlDocument xResp = new TradEngine("DEMO", false).GetTraduccion(ref sRespuesta, null, "", sDatos, "", "");

            Assert.Equal("0", xResp.SelectSingleNode("RESPUESTA/ERROR").InnerText);
            Assert.Equal("JSON", xResp.SelectSingleNode("RESPUESTA/FORMATOSALIDA").InnerText);
            Assert.Equal("Luis", (string)JObject.Parse(sRespuesta)["cliente"]);
            Assert.Equal(new[] { "Rojo", "Azul" }, JObject.Parse(sRespuesta)["color"].ToObject<string[]>());
            Assert.False(File.Exists(sDatos));
        }

        // A document handed in is kept first in the origin folder, made on the first call.
        [Fact]
        public void GetTraduccion_KeepsAGivenDocumentInANewFolder()
        {
            string sDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(sDir);
            string sPlantilla = Path.Combine(sDir, "plantilla.xml");
            File.WriteAllText(sPlantilla, "<RESPUESTA><CODREP><INFO><TRADUCCION><CONFIG><TipoArchivoOrigen>xml</TipoArchivoOrigen><TipoTraduccion>XML</TipoTraduccion>" +
                "<TipoArchivoFinal>JSON</TipoArchivoFinal></CONFIG><PLANTILLA><CREARNODO NOMBREELEMENTO=\"cliente\" PATHXML=\"ROOT/Cliente\"/></PLANTILLA></TRADUCCION></INFO></CODREP></RESPUESTA>");
            var xDatos = new XmlDocument();
            xDatos.LoadXml("<Pedido><Cliente>Ana</Cliente></Pedido>");
            string sRespuesta = "";
            XmlDocument xResp = new TradEngine("DEMO", true).GetTraduccion(ref sRespuesta, xDatos, "PED", "", sPlantilla, Path.Combine(sDir, "engine"));

            Assert.Equal("0", xResp.SelectSingleNode("RESPUESTA/ERROR").InnerText);
            Assert.Equal("Ana", (string)JObject.Parse(sRespuesta)["cliente"]);
        }
    }
}
