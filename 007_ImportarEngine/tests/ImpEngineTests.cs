using System.IO;
using System.Xml;
using ImportarEngine;
using WE8Generales;
using Xunit;

namespace ImportarEngine.Tests
{
    public class ImpEngineTests
    {
        // The demo company's catalogue template is read from the database by the file's prefix (CAT@...); a
        // line repeating a key is taken once.
        [Fact]
        public void GetXmlImport_TakesTheTemplateOfTheFilesPrefixFromTheDatabase()
        {
            string sDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(sDir);
            string sDatos = Path.Combine(sDir, "CAT@lista.txt");
            File.WriteAllText(sDatos, "Codigo;Nombre;Marca\nB7;Arroz;Diana\nB8;Cafe;Sello Rojo\nB7;Arroz;Diana\n");

            ProcesosEA oProceso = new ProcesosEA { IdLorrinix = "DEMO", Data1 = sDatos };
            XmlDocument xResp = new ImpEngine("DEMO", false).GetXmlImport(ref oProceso);

            Assert.Null(xResp.SelectSingleNode("RESPUESTA/ERROR"));
            Assert.Equal(2, xResp.SelectNodes("RESPUESTA/Producto").Count);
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
