using System.Data.SqlClient;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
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

        // An insert-or-update template (run locally, from its file): a line short of a column is left out of the
        // script that the import writes and runs, which keeps whole statements for the other lines.
        [Fact]
        public void GetXmlImport_InsUpdLeavesALineShortOfAColumnOutOfTheScript()
        {
            string sDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(sDir);
            string sCodigo = "T" + Path.GetRandomFileName().Replace(".", "");
            string sPlantilla = Path.Combine(sDir, "codigos.xml");
            File.WriteAllText(sPlantilla, "<RESPUESTA><CODREP><INFO><PROCESAMIENTO><CONFIG><TipoEjecucion>COMPLETO</TipoEjecucion><Separador>;</Separador>"
                + "<LineaInicialInformacion>1</LineaInicialInformacion><TipoArchivo>upd-ins</TipoArchivo><TipoProcesoaRealizar>CODIGOS</TipoProcesoaRealizar>"
                + "<PrefijoGeneracion>COD</PrefijoGeneracion><Tabla>M3CodsXPRD</Tabla><Columnas>IdCodigo,SKU,Valor</Columnas><Llave>IdCodigo,SKU</Llave>"
                + "<Insert>IdCodigo,SKU,Valor</Insert><Set>Valor</Set><AplInsert>1</AplInsert></CONFIG><PLANTILLA/></PROCESAMIENTO></INFO></CODREP></RESPUESTA>");
            string sDatos = Path.Combine(sDir, "COD_codigos.txt");
            File.WriteAllText(sDatos, sCodigo + ";S1;uno\n" + sCodigo + ";S2\n" + sCodigo + ";S3;tres\n");

            ProcesosEA oProceso = new ProcesosEA { IdLorrinix = "DEMO", Data1 = sDatos };
            new ImpEngine("DEMO", true).GetXmlImport(ref oProceso, sPlantilla, sDir);

            string sScript = "";
            foreach (string sArchivo in Directory.GetFiles(Path.Combine(System.Configuration.ConfigurationManager.AppSettings["pathBase"], "UPD-INS"), "*.sql", SearchOption.AllDirectories))
                if (File.ReadAllText(sArchivo).Contains(sCodigo)) sScript = File.ReadAllText(sArchivo);
            using (SqlConnection oConexion = new SqlConnection(new WE8Persistencia.conectBD("DEMO").getEmpresaBDat()))
            {
                oConexion.Open();
                SqlCommand oComando = new SqlCommand("DELETE FROM M3CodsXPRD WHERE IdKatios = 'DEMO' AND IdCodigo = @IdCodigo", oConexion);
                oComando.Parameters.AddWithValue("@IdCodigo", sCodigo);
                oComando.ExecuteNonQuery();
            }

            Assert.Contains("VALUES ('DEMO','" + sCodigo + "','S1','uno'); END ELSE BEGIN UPDATE M3CodsXPRD SET Valor='uno'", sScript);
            Assert.Contains("VALUES ('DEMO','" + sCodigo + "','S3','tres'); END ELSE BEGIN UPDATE M3CodsXPRD SET Valor='tres'", sScript);
            Assert.DoesNotContain("'S2'", sScript);
        }

        // Run locally, a template whose result names a destination template (IDPLANTILLADESTINO) with the data to
        // fetch (GETDATA) goes on with the fetched data, by the same template file and in the same folder.
        [Fact]
        public void GetXmlImport_LocalChainedImportReadsTheFetchedData()
        {
            string sDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(sDir);
            TcpListener oPuerto = new TcpListener(IPAddress.Loopback, 0);
            oPuerto.Start();
            string sUrl = "http://127.0.0.1:" + ((IPEndPoint)oPuerto.LocalEndpoint).Port + "/";
            oPuerto.Stop();
            HttpListener oServidor = new HttpListener();
            oServidor.Prefixes.Add(sUrl);
            oServidor.Start();
            Task.Run(() =>
            {
                HttpListenerContext oContexto = oServidor.GetContext();
                byte[] aDatos = Encoding.UTF8.GetBytes("PRODUCTO;B9;Azucar\n");
                oContexto.Response.OutputStream.Write(aDatos, 0, aDatos.Length);
                oContexto.Response.Close();
            });

            string sPlantilla = Path.Combine(sDir, "pedido.xml");
            File.WriteAllText(sPlantilla, "<RESPUESTA><CODREP><INFO><PROCESAMIENTO><CONFIG><TipoEjecucion>COMPLETO</TipoEjecucion><Separador>;</Separador>"
                + "<LineaInicialInformacion>1</LineaInicialInformacion><TipoArchivo>txt</TipoArchivo><TipoProcesoaRealizar>CATALOGO</TipoProcesoaRealizar>"
                + "<PrefijoGeneracion>PED</PrefijoGeneracion></CONFIG><PLANTILLA><NODOS>"
                + "<NODO KEY=\"Url\" NOMBREELEMENTO=\"GETDATA\" NOCOLUMNA=\"1\"><CONDICION NOCOLUMNA=\"0\" TIPO=\"CADENAIGUAL\" VALOR=\"PEDIR\"/><ATRIBUTOS>"
                + "<ATR NOMBREELEMENTO=\"Url\" NOCOLUMNA=\"1\"/><ATR NOMBREELEMENTO=\"ACCESSTOKEN\" NOCOLUMNA=\"2\"/><ATR NOMBREELEMENTO=\"ACCESSTOKENNAME\" NOCOLUMNA=\"3\"/>"
                + "<ATR NOMBREELEMENTO=\"APIKEYNAME\" NOCOLUMNA=\"4\"/><ATR NOMBREELEMENTO=\"APIKEY\" NOCOLUMNA=\"5\"/></ATRIBUTOS></NODO>"
                + "<NODO KEY=\"Destino\" NOMBREELEMENTO=\"IDPLANTILLADESTINO\" NOCOLUMNA=\"6\"><CONDICION NOCOLUMNA=\"0\" TIPO=\"CADENAIGUAL\" VALOR=\"PEDIR\"/><ATRIBUTOS>"
                + "<ATR NOMBREELEMENTO=\"Destino\" NOCOLUMNA=\"6\"/></ATRIBUTOS></NODO>"
                + "<NODO KEY=\"Codigo\" NOMBREELEMENTO=\"Producto\" NOCOLUMNA=\"N/A\"><CONDICION NOCOLUMNA=\"0\" TIPO=\"CADENAIGUAL\" VALOR=\"PRODUCTO\"/><ATRIBUTOS>"
                + "<ATR NOMBREELEMENTO=\"Codigo\" NOCOLUMNA=\"1\"/><ATR NOMBREELEMENTO=\"Nombre\" NOCOLUMNA=\"2\"/></ATRIBUTOS></NODO>"
                + "</NODOS></PLANTILLA></PROCESAMIENTO></INFO></CODREP></RESPUESTA>");
            string sDatos = Path.Combine(sDir, "PED_pedido.txt");
            File.WriteAllText(sDatos, "PEDIR;" + sUrl + ";clave;X-Token;X-Api;api;PRD\n");

            ProcesosEA oProceso = new ProcesosEA { IdLorrinix = "DEMO", Data1 = sDatos };
            XmlDocument xResp = new ImpEngine("DEMO", true).GetXmlImport(ref oProceso, sPlantilla, sDir);
            oServidor.Close();

            Assert.Null(xResp.SelectSingleNode("RESPUESTA/ERROR"));
            Assert.Equal("Azucar", xResp.SelectSingleNode("RESPUESTA/Producto[@Codigo='B9']/@Nombre").Value);
        }
    }
}
