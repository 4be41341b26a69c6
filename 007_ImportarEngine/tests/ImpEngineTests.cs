using System.IO;
using System.Xml;
using ImportarEngine;
using WE8Generales;
using Xunit;

namespace ImportarEngine.Tests
{
    public class ImpEngineTests
    {
        [Fact]
        public void GetXmlImport_TurnsATextFileIntoXmlThroughALocalTemplate()
        {
            string sDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(sDir);
            string sPlantilla = Path.Combine(sDir, "plantilla.xml");
            File.WriteAllText(sPlantilla,
                "<RESPUESTA><CODREP><INFO><PROCESAMIENTO>" +
                "<CONFIG><TipoEjecucion>COMPLETO</TipoEjecucion><Separador>;</Separador><LineaInicialInformacion>2</LineaInicialInformacion>" +
                "<TipoArchivo>txt</TipoArchivo><TipoProcesoaRealizar>CATALOGO</TipoProcesoaRealizar><PrefijoGeneracion>CAT</PrefijoGeneracion></CONFIG>" +
                "<PLANTILLA><NODOS><NODO KEY=\"Codigo\" NOMBREELEMENTO=\"Producto\" NOCOLUMNA=\"N/A\"><ATRIBUTOS>" +
                "<ATR NOMBREELEMENTO=\"Codigo\" NOCOLUMNA=\"0\"/><ATR NOMBREELEMENTO=\"Nombre\" NOCOLUMNA=\"1,2\" SEPARADOR=\"-\"/>" +
                "</ATRIBUTOS></NODO></NODOS></PLANTILLA></PROCESAMIENTO></INFO></CODREP></RESPUESTA>");
            string sDatos = Path.Combine(sDir, "CAT_productos.txt");
            File.WriteAllText(sDatos, "Codigo;Nombre;Marca\nA1;Pan;Tajado\nA2;Leche;Entera\nA1;Pan;Tajado\n");

            ProcesosEA oProceso = new ProcesosEA { IdLorrinix = "DEMO", Data1 = sDatos };
            XmlDocument xResp = new ImpEngine("DEMO", true).GetXmlImport(ref oProceso, sPlantilla, sDir);

            Assert.Null(xResp.SelectSingleNode("RESPUESTA/ERROR"));
            Assert.Equal(2, xResp.SelectNodes("RESPUESTA/Producto").Count);
            Assert.Equal("Leche-Entera", xResp.SelectSingleNode("RESPUESTA/Producto[@Codigo='A2']/@Nombre").Value);
        }

        // The demo company's catalogue template is read from the database by the file's prefix (CAT@...).
        [Fact]
        public void GetXmlImport_TakesTheTemplateOfTheFilesPrefixFromTheDatabase()
        {
            string sDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(sDir);
            string sDatos = Path.Combine(sDir, "CAT@lista.txt");
            File.WriteAllText(sDatos, "Codigo;Nombre;Marca\nB7;Arroz;Diana\nB8;Cafe;Sello Rojo\n");

            ProcesosEA oProceso = new ProcesosEA { IdLorrinix = "DEMO", Data1 = sDatos };
            XmlDocument xResp = new ImpEngine("DEMO", false).GetXmlImport(ref oProceso);

            Assert.Null(xResp.SelectSingleNode("RESPUESTA/ERROR"));
            Assert.Equal("Sello Rojo", xResp.SelectSingleNode("RESPUESTA/Producto[@Codigo='B8']/@Marca").Value);
        }
        // A JSON file is imported by the demo company's template of its prefix (CLI@...), one element an item.
        [Fact]
        public void GetXmlImport_ReadsAJsonFileByTheDatabasesTemplate()
        {
            string sDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(sDir);
            string sDatos = Path.Combine(sDir, "CLI@clientes.json");
            File.WriteAllText(sDatos, "{\"clientes\":[{\"doc\":\"101\",\"nombre\":\"Ana\",\"ciudad\":\"Cali\"},{\"doc\":\"102\",\"nombre\":\"Luis\",\"ciudad\":\"Pasto\"}]}");

            ProcesosEA oProceso = new ProcesosEA { IdLorrinix = "DEMO", Data1 = sDatos };
            XmlDocument xResp = new ImpEngine("DEMO", false).GetXmlImport(ref oProceso);

            Assert.Equal(2, xResp.SelectNodes("RESPUESTA/Cliente").Count);
            Assert.Equal("Pasto", xResp.SelectSingleNode("RESPUESTA/Cliente[@Documento='102']/@Ciudad").Value);
        }

        // A query template turns each line of the file into an UPDATE of its table by the key column.
        [Fact]
        public void GetXmlImport_TurnsAFileIntoUpdatesByAQueryTemplate()
        {
            string sDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(sDir);
            string sDatos = Path.Combine(sDir, "TEL@oficinas.txt");
            File.WriteAllText(sDatos, "Codigo;Telefono\n1;6015550999\n2;6015550888\n");

            ProcesosEA oProceso = new ProcesosEA { IdLorrinix = "DEMO", Data1 = sDatos };
            XmlDocument xResp = new ImpEngine("DEMO", false).GetXmlImport(ref oProceso);

            Assert.Contains("UPDATE Oficinas  SET OFTelefono = '6015550888' WHERE OFCodigo = '2'", xResp.SelectSingleNode("RESPUESTA/QUERY").InnerText);
        }
    }
}
