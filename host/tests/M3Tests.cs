using System;
using System.Net;
using System.Net.Http;
using Xunit;

namespace Host.Tests
{
    /// <summary>M3's jobs through the running app, for the demo company's store (db/012_M3.sql).</summary>
    [Collection("Host")]
    public class M3Tests
    {
        private readonly HostFixture goHost;

        public M3Tests(HostFixture oHost) { goHost = oHost; }

        private static string Unico() { return Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant(); }

        // Job 12: a family with an item and a pack of it and a demo mug; the pack is read back
        // and the item found by its barcode. A family without SKP1 answers the code's own error.
        [Fact]
        public void CatalogoCreaProductoYPaqueteYLosBusca()
        {
            string s = Unico();
            var oAlta = goHost.Call(HttpMethod.Post, "M3/M3Maestro/addProducto/DEMO", "{\"sTdocUsuario\":\"CC\",\"sNdocUsuario\":\"1\",\"oM3PrdGrp\":{\"SKP1\":\"TE" + s +
                "\",\"TIPO\":\"PRD\",\"NOMBRE\":\"Te verde " + s + "\",\"ESTADO\":true,\"LoM3PrdGeneral\":[" +
                "{\"SKU\":\"TV" + s + "\",\"LOTE\":\"1\",\"NOMBRE1\":\"Te verde\",\"SKP1\":\"TE" + s + "\",\"LoM3PrdLista\":{\"IDLISTA\":\"1\",\"SKU\":\"TV" + s +
                "\",\"LOTE\":\"1\",\"PRECIO\":95.5,\"M3Presentaciones\":[]},\"M3Cods\":[{\"IdCodigo\":\"EAN\",\"SKU\":\"TV" + s + "\",\"LOTE\":\"1\",\"Valor\":\"C" + s + "\"}]}," +
                "{\"SKU\":\"PQ" + s + "\",\"LOTE\":\"1\",\"SKP1\":\"TE" + s + "\",\"LoM3PrdLista\":{\"IDLISTA\":\"1\",\"SKU\":\"PQ" + s + "\",\"LOTE\":\"1\",\"PRECIO\":150,\"M3Presentaciones\":[]}," +
                "\"M3PACK\":[{\"LOTE\":\"1\",\"SKUHIJO\":\"TV" + s + "\",\"LOTEHIJO\":\"1\",\"Cantidad\":1,\"Orden\":1},{\"LOTE\":\"1\",\"SKUHIJO\":\"TAZ350\",\"LOTEHIJO\":\"1\",\"Cantidad\":2,\"Orden\":2}]}]}}");
            Assert.Equal(HttpStatusCode.OK, oAlta.Status);

            string sPack = goHost.Call(HttpMethod.Get, "M3/M3Maestro/getPackDetBySKU/DEMO/PQ" + s).Body;
            Assert.Contains("TV" + s, sPack);
            Assert.Contains("Taza de ceramica", sPack);
            var oBusqueda = goHost.Call(HttpMethod.Get, "M3/M3Maestro/cargarListPrdByGeneric/DEMO/C" + s + "?IdLista=1&idUbicacion=1");
            Assert.Equal(HttpStatusCode.OK, oBusqueda.Status);
            Assert.Contains("95.50", oBusqueda.Body);

            var oSinFamilia = goHost.Call(HttpMethod.Post, "M3/M3Maestro/addProducto/DEMO", "{\"sTdocUsuario\":\"CC\",\"sNdocUsuario\":\"1\",\"oM3PrdGrp\":{\"SKP1\":\"\",\"LoM3PrdGeneral\":[]}}");
            Assert.Equal(HttpStatusCode.BadRequest, oSinFamilia.Status);
            Assert.Contains("SKP1 VACIO", oSinFamilia.Body);
        }

        // Job 13: the ECOMMERCE tree and the families under one of its categories.
        [Fact]
        public void ClasificacionesYSusAtributos()
        {
            var oArbol = goHost.Call(HttpMethod.Get, "M3/M3Maestro/M3GetClasificacion/DEMO");
            Assert.Equal(HttpStatusCode.OK, oArbol.Status);
            Assert.Contains("ACCESORIOS", oArbol.Body);
            Assert.Contains("Taza de ceramica", goHost.Call(HttpMethod.Get, "M3/M3Maestro/M3GetListaProdByClasificacion/DEMO/ACCESORIOS").Body);
            Assert.Contains("No hay informacion", goHost.Call(HttpMethod.Get, "M3/M3Maestro/M3GetClasificacion/DEMO/NOEXISTE").Body);
        }

        // Job 14: a hub added to the second location is read back with it; a hub of an unknown
        // location answers the procedure's error. The location's payment forms for a sale.
        [Fact]
        public void UbicacionesHubsYFormasDePago()
        {
            string s = Unico();
            var oHub = goHost.Call(HttpMethod.Post, "M3/M3Maestro/IU_Hub", "{\"idLorrinix\":\"DEMO\",\"uTActivo\":\"CC\",\"uNActivo\":\"1\",\"oHub\":{\"IDUbicacion\":\"2\",\"M3HUBS\":[{\"IdHub\":\"9\",\"Configuracion\":\"" + s + "\",\"Tipo\":\"HUB\",\"Estado\":1,\"Base\":300}]}}");
            Assert.Equal(HttpStatusCode.OK, oHub.Status);
            Assert.Contains(s, goHost.Call(HttpMethod.Get, "M3/M3Maestro/get_M3UbicacionesCompleta/DEMO/2/9").Body);
            Assert.Contains("no existe", goHost.Call(HttpMethod.Post, "M3/M3Maestro/IU_Hub", "{\"idLorrinix\":\"DEMO\",\"uTActivo\":\"CC\",\"uNActivo\":\"1\",\"oHub\":{\"IDUbicacion\":\"99\",\"M3HUBS\":[{\"IdHub\":\"1\"}]}}").Body);
            Assert.Contains("Pago en linea", goHost.Call(HttpMethod.Get, "M3/M3Maestro/get_formas_pago_x_proceso_y_ubic/DEMO?id_proceso=TicketVenta&idUbicacion=2").Body);
        }
    }
}
