using System.IO;
using System.Xml;
using Newtonsoft.Json.Linq;
using TraductorEngine;
using Xunit;

namespace TraductorEngine.Tests
{
    public class TradEngineTests
    {
        [Fact]
        public void GetTraduccion_TranslatesAnXmlFileToJsonThroughALocalTemplate()
        {
            string sDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(sDir);
            string sPlantilla = Path.Combine(sDir, "plantilla.xml");
            File.WriteAllText(sPlantilla,
                "<RESPUESTA><CODREP><INFO><TRADUCCION>" +
                "<CONFIG><TipoArchivoOrigen>xml</TipoArchivoOrigen><TipoTraduccion>XML</TipoTraduccion><TipoArchivoFinal>JSON</TipoArchivoFinal></CONFIG>" +
                "<PLANTILLA>" +
                "<CREARNODO NOMBREELEMENTO=\"cliente\" PATHXML=\"ROOT/Cliente\"/>" +
                "<CICLO PATHXML=\"Item\"><CREARNODO NOMBREELEMENTO=\"color\" PATHXML=\"Color\" JSONARRAY=\"TRUE\"><FUNCION NOMBRE=\"DICCIONARIO\" PARAM1=\"COLORES\"/></CREARNODO></CICLO>" +
                "<DICCIONARIO><DIC ID=\"COLORES\"><DATO CODIGO=\"R\" VALOR=\"Rojo\"/><DATO CODIGO=\"A\" VALOR=\"Azul\"/></DIC></DICCIONARIO>" +
                "</PLANTILLA></TRADUCCION></INFO></CODREP></RESPUESTA>");
            string sDatos = Path.Combine(sDir, "PED_1.xml");
            File.WriteAllText(sDatos, "<Pedido><Cliente>Ana</Cliente><Item><Color>r</Color></Item><Item><Color>A</Color></Item></Pedido>");

            string sRespuesta = "";
            XmlDocument xResp = new TradEngine("DEMO", true).GetTraduccion(ref sRespuesta, null, "", sDatos, sPlantilla, sDir);

            Assert.Equal("0", xResp.SelectSingleNode("RESPUESTA/ERROR").InnerText);
            Assert.Equal("JSON", xResp.SelectSingleNode("RESPUESTA/FORMATOSALIDA").InnerText);
            JObject jResp = JObject.Parse(sRespuesta);
            Assert.Equal("Ana", (string)jResp["cliente"]);
            Assert.Equal(new[] { "Rojo", "Azul" }, jResp["color"].ToObject<string[]>());
            Assert.False(File.Exists(sDatos));
        }

        // The demo company's order template is read from the database by the file's prefix (PED).
        [Fact]
        public void GetTraduccion_TakesTheTemplateOfTheFilesPrefixFromTheDatabase()
        {
            string sDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(sDir);
            string sDatos = Path.Combine(sDir, "PED_2.xml");
            File.WriteAllText(sDatos, "<Pedido><Cliente>Luis</Cliente><Item><Color>A</Color></Item></Pedido>");
            string sRespuesta = "";
            XmlDocument xResp = new TradEngine("DEMO", false).GetTraduccion(ref sRespuesta, null, "", sDatos, "", "");

            Assert.Equal("0", xResp.SelectSingleNode("RESPUESTA/ERROR").InnerText);
            Assert.Equal("Luis", (string)JObject.Parse(sRespuesta)["cliente"]);
            Assert.Equal("Azul", (string)JObject.Parse(sRespuesta)["color"][0]);
        }
    }
}
