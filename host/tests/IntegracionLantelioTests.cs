using System;
using System.Data.SqlClient;
using System.Linq;
using System.Net;
using System.Net.Http;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Host.Tests
{
    // IntegracionLantelio's jobs through the running app: M3's processes of the demo company, written
    // here with new ids, sent to the ERP webhook's replacement (stubs/ErpWebhook) that ConfigWebhooks names.
    [Collection("Host")]
    public class IntegracionLantelioTests
    {
        private readonly HostFixture goHost;
        private readonly string gsId = DateTime.Now.Ticks.ToString();

        public IntegracionLantelioTests(HostFixture oHost) { goHost = oHost; }

        private static void Guardar(string sSql, params object[] aValores)
        {
            using (SqlConnection oConexion = new SqlConnection("Data Source=127.0.0.1,1433;Initial Catalog=sistema;User ID=sa;Password=Sistema.2024;"))
            using (SqlCommand oCmd = new SqlCommand(sSql, oConexion))
            {
                for (int i = 0; i < aValores.Length; i++) oCmd.Parameters.AddWithValue("@p" + i, aValores[i]);
                oConexion.Open();
                oCmd.ExecuteNonQuery();
            }
        }

        // A process of one product (nCantidad x 100 plus 16 of tax), paid in cash; stamped when a UUID is given.
        private static void Proceso(string sIdM3, string sProceso, DateTime dFecha, string sUuid, int nCantidad)
        {
            Guardar("INSERT INTO M3Procesos (IdKatios, IdM3, TMIdProceso, Fecha, TDoc, NDoc, Ubic1, Ubic2, Valor, IDDiario) VALUES ('DEMO', @p0, @p1, @p2, 'CC', '80000009', '100', '300', @p3, @p0)", sIdM3, sProceso, dFecha, 116 * nCantidad);
            Guardar("INSERT INTO M3PEncItems (IdKatios, IdM3, TMIdProceso, ID, IdProducto, Nombre) VALUES ('DEMO', @p0, @p1, 1, 'SKU-001', 'Camisa azul')", sIdM3, sProceso);
            Guardar("INSERT INTO M3PDetalleItems (IdKatios, IdM3, TMIdProceso, IdEnc, NombreConcepto, Valor) VALUES ('DEMO', @p0, @p1, 1, 'CANTIDAD', @p2), ('DEMO', @p0, @p1, 1, 'PUNIT', '100'), ('DEMO', @p0, @p1, 1, 'TOTALIMPUNIT', '16')", sIdM3, sProceso, nCantidad.ToString());
            Guardar("INSERT INTO M3PEncFP (IdKatios, IdM3, TMIdProceso, ID, IdTipoPago, Valor, Descripcion) VALUES ('DEMO', @p0, @p1, 1, 1, @p2, 'Efectivo')", sIdM3, sProceso, (116 * nCantidad).ToString());
            if (sUuid != null) Guardar("INSERT INTO M3PDinamicas (IdKatios, IdM3, TMIdProceso, Nombre, Valor) VALUES ('DEMO', @p0, @p1, 'FEGENERADA', @p2)", sIdM3, sProceso, sUuid);
        }

        private (HttpStatusCode Status, string Body) Llamar(string sRuta, DateTime dFecha)
        {
            return goHost.Call(HttpMethod.Post, "IntegracionLantelio/LANTELIO/" + sRuta, "{FechaInicio: '" + dFecha.ToString("yyyy-MM-dd") + "', FechaFin: '" + dFecha.ToString("yyyy-MM-dd") + "'}");
        }

        private JToken[] Recibidos(string sColeccion, string sFolio)
        {
            JObject jErp = JObject.Parse(goHost.Client.GetStringAsync("http://127.0.0.1:8153/erp/" + sColeccion).Result);
            return jErp["value"].Where(d => (string)d["FolioPOS"] == sFolio).ToArray();
        }

        [Fact]
        public void LasFacturasDelRangoLleganAlErpUnaVez()
        {
            DateTime dHoy = DateTime.Today, dAyer = DateTime.Today.AddDays(-1);
            Proceso("F" + gsId, "VENTA", dHoy.AddHours(9), "U" + gsId, 2);
            Proceso("G1" + gsId, "VENTA", dAyer.AddHours(9), "UG" + gsId, 1);
            Proceso("G2" + gsId, "VENTA", dAyer.AddHours(10), "UG" + gsId, 3);

            Assert.Equal(HttpStatusCode.OK, Llamar("generarInvoiceByFechas/DEMO", dHoy).Status);
            Assert.Equal(HttpStatusCode.OK, Llamar("generarInvoiceGenericoByFechas/DEMO", dAyer).Status);

            JToken jFactura = Recibidos("Invoices", "F" + gsId).Single();
            Assert.Equal(2, (int)jFactura["Lines"][0]["Quantity"]);
            Assert.Equal(116, (int)jFactura["Lines"][0]["PriceAfterVAT"]);
            Assert.Equal(232, (int)Recibidos("IncomingPayments", "F" + gsId).Single()["CashSum"]);
            Assert.Equal(new[] { 1, 3 }, Recibidos("Invoices", "G1" + gsId + ",G2" + gsId).Single()["Lines"].Select(l => (int)l["Quantity"]));

            var oOtraVez = Llamar("generarInvoiceByFechas/DEMO", dHoy);
            Assert.Equal(HttpStatusCode.BadRequest, oOtraVez.Status);
            Assert.Contains("No hay informaci", oOtraVez.Body);
        }

        [Fact]
        public void LosProcesosPendientesSeReenvian()
        {
            Proceso("E" + gsId, "CFT", DateTime.Today.AddHours(8), null, -1);
            Proceso("T" + gsId, "M3TRL", DateTime.Today.AddHours(8), null, 4);
            // A transfer whose outgoing leg the ERP already has, first of the day: only its receiving leg goes.
            Proceso("R" + gsId, "M3TRL", DateTime.Today, null, 1);
            Guardar("INSERT INTO M3PDinamicas (IdKatios, IdM3, TMIdProceso, Nombre, Valor) VALUES ('DEMO', @p0, 'M3TRL', 'IdSAPEnvio', '1')", "R" + gsId);

            Assert.Equal(HttpStatusCode.OK, Llamar("enviarProcesosFaltantes/DEMO/CFT", DateTime.Today).Status);
            Assert.Equal(HttpStatusCode.OK, Llamar("enviarProcesosFaltantesTransfer/DEMO/M3TRL", DateTime.Today).Status);

            Assert.Equal(1, (int)Recibidos("DeliveryNotes", "E" + gsId).Single()["Lines"][0]["Quantity"]);
            JToken[] aTraspasos = Recibidos("StockTransfers", "T" + gsId);
            Assert.Equal(new[] { "100>200", "200>300" }, aTraspasos.Select(t => t["FromWarehouse"] + ">" + t["ToWarehouse"]));
            Assert.Equal(new[] { "200>300" }, Recibidos("StockTransfers", "R" + gsId).Select(t => t["FromWarehouse"] + ">" + t["ToWarehouse"]));

            var oDesconocido = goHost.Call(HttpMethod.Post, "IntegracionLantelio/LANTELIO/procesarAccionLantelio/DEMO", "{idM3: 'NO" + gsId + "', idProceso: 'VENTA', accion: 'PAYMENT'}");
            Assert.Equal(HttpStatusCode.BadRequest, oDesconocido.Status);
            Assert.Contains("No hay informaci", oDesconocido.Body);
            // An action the integration has no case for is an error, not a success.
            Assert.Contains("No existe accion", goHost.Call(HttpMethod.Post, "IntegracionLantelio/LANTELIO/procesarAccionLantelio/DEMO", "{idM3: 'T" + gsId + "', idProceso: 'M3TRL', accion: 'NOTACREDITO'}").Body);
        }

        [Fact]
        public void LosClientesSeMigranYSeMarcan()
        {
            string sNDoc = PersonasTests.RegistrarPersona(goHost, "Luis", "Perez");

            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "IntegracionLantelio/LANTELIO/migrarPersonas/DEMO").Status);

            JObject jErp = JObject.Parse(goHost.Client.GetStringAsync("http://127.0.0.1:8153/erp/BusinessPartners").Result);
            Assert.Equal("Luis Perez", (string)jErp["value"].Single(p => (string)p["CardCode"] == sNDoc)["CardName"]);
            Assert.Contains("No hay informaci", goHost.Call(HttpMethod.Post, "IntegracionLantelio/LANTELIO/migrarPersonas/DEMO").Body);
        }
    }
}
