using System;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Host.Tests
{
    // Websites' jobs through the running app.
    [Collection("Host")]
    public class WebsitesTests
    {
        private readonly HostFixture goHost;
        private readonly string gsId = DateTime.Now.Ticks.ToString();

        public WebsitesTests(HostFixture oHost) { goHost = oHost; }

        private JObject Llamar(HttpMethod oMetodo, string sRuta, string sJson = null)
        {
            var oRespuesta = goHost.Call(oMetodo, "WebSites/Websites/" + sRuta, sJson);
            Assert.Equal(HttpStatusCode.OK, oRespuesta.Status);
            return JObject.Parse(oRespuesta.Body);
        }

        private static object Sql(string sSql, params object[] aValores)
        {
            using (SqlConnection oConexion = new SqlConnection("Data Source=127.0.0.1,1433;Initial Catalog=sistema;User ID=sa;Password=Sistema.2024;"))
            using (SqlCommand oCmd = new SqlCommand(sSql, oConexion))
            {
                for (int i = 0; i < aValores.Length; i++) oCmd.Parameters.AddWithValue("@p" + i, aValores[i]);
                oConexion.Open();
                return oCmd.ExecuteScalar();
            }
        }

        // What the marketplaces' replacement (stubs/Marketplaces) holds, read with the token the app keeps.
        private JToken Marketplace(string sRuta, string sCabecera = null, string sConexion = null)
        {
            var oPedido = new HttpRequestMessage(HttpMethod.Get, "http://127.0.0.1:8151/" + sRuta);
            if (sCabecera != null) oPedido.Headers.Add(sCabecera, "Bearer " + (sConexion == null ? "demo" : Sql("SELECT RPTEMPLATEOUT FROM TRXINTEGRACIONES WHERE IdKatios = 'DEMO' AND IdConexion = @p0 AND TRX = 'TOKEN'", sConexion)));
            return JToken.Parse(goHost.Client.SendAsync(oPedido).Result.Content.ReadAsStringAsync().Result);
        }

        // A product family of the test's own (T and the test's id unless named; SKU = SKP1+SKP2+SKP3, as the
        // offers join it): price 150 in list 1, 7 at location 1, available there.
        private string Producto(string sSkp1 = null)
        {
            string sSku = (sSkp1 = sSkp1 ?? "T" + gsId) + "UN";
            Sql("INSERT INTO M3PRDGRP (IdKatios, SKP1, Tipo, Nombre, MARCA, FICHATECNICA) VALUES ('DEMO', @p0, 'PRD', @p1, 'Demo Casa', 'Prueba')", sSkp1, "Prueba " + gsId);
            Sql("INSERT INTO M3PRDGENERAL (IdKatios, SKU, Lote, NOMBRE1, SKP1, SKP2, SKP3, Tipo) VALUES ('DEMO', @p0, '1', @p1, @p2, 'U', 'N', 'PRD')", sSku, "Prueba " + gsId + " unica", sSkp1);
            Sql("INSERT INTO M3PRDLISTA (IdKatios, IDLISTA, SKU, Lote, PRECIO) VALUES ('DEMO', '1', @p0, '1', 150)", sSku);
            Sql("INSERT INTO M3SaldosItemUb (IdKatios, Ubicacion, Item, Lote, Concepto, Valor) VALUES ('DEMO', '1', @p0, '1', 'CANTIDAD', '7'), ('DEMO', '1', @p0, '1', 'DISPONIBILIDAD', '1')", sSku);
            return sSkp1;
        }

        // On the stores: the family is created on each with its price and stock (and a family whose
        // code is the first's SKU with its own SKU only), WooCommerce lists
        // it, an offer sends the new price (Amazon's too), the offers by date send the products sold at
        // M3 since the last one, the marked products go by UPC (WooCommerce: a family with variants one
        // product a SKU) and by SKP1 (Shopify's marks of the company), and a
        // cleaned product leaves the store.
        [Fact]
        public void ElCatalogoSePublicaEnCadaTienda()
        {
            string sSkp1 = Producto(), sSku = sSkp1 + "UN", sOtra = Producto(sSku), sPrds = "{PRDS: [{SKP1: '" + sSkp1 + "'}], METODO: '', RESPUESTA: [{SKP1: '" + sSkp1 + "', TIPO: 'PRD'}, {SKP1: '" + sOtra + "', TIPO: 'PRD'}]}";
            foreach (string sTienda in new[] { "FFWOO/WOO", "FFVTEX/VTEX", "FFML/ML" })
                Assert.Equal("OK", (string)Llamar(HttpMethod.Post, "enviarProductos/DEMO/" + sTienda, sPrds)["RESPUESTA"]);
            Assert.Equal(0, (int)Llamar(HttpMethod.Post, "enviarProductos/DEMO/FFSHOPIFY/SHOPIFY", sPrds.Replace("METODO: ''", "METODO: 'SKP1'"))["error"]);
            Assert.Equal("NO SE ENCONTRO IDCONEXION", (string)Llamar(HttpMethod.Post, "enviarProductos/DEMO/FFML/XX", sPrds)["RESPUESTA"]);

            Func<JToken> fWoo = () => Llamar(HttpMethod.Get, "traerProductos/DEMO/FFWOO/WOO")["RESPUESTA"].SingleOrDefault(p => (string)p["sku"] == sSku);
            Assert.Equal(new object[] { "150.00", 7 }, new object[] { (string)fWoo()["price"], (int)fWoo()["stock_quantity"] });
            Assert.Equal("OK", (string)Llamar(HttpMethod.Post, "relacionarProductos/DEMO/FFVTEX/VTEX", "{PRDS: [{SKU: '" + sSku + "'}]}")["RESPUESTA"]);
            Assert.Equal("OK", (string)Llamar(HttpMethod.Post, "multistore/DEMO/FFVTEX/VTEX", sPrds)["RESPUESTA"]);
            JToken jShopify = Marketplace("shopify/admin/api/2023-10/products.json", "X-Shopify-Access-Token")["products"];
            Assert.Contains(jShopify, p => (string)p["variants"][0]["sku"] == sSku && (string)p["variants"][0]["price"] == "150.00");
            Assert.Contains(jShopify, p => p["variants"].Select(v => (string)v["sku"]).SequenceEqual(new[] { sOtra + "UN" }));

            // The seller's Amazon listing of the SKU (its ASIN and product type kept on the SKU).
            Sql("INSERT INTO M3CodsXPRD (IdKatios, IdCodigo, SKU, Lote, Valor) VALUES ('DEMO', 'SKU', @p0, '1', @p0)", sSku);
            Sql("INSERT INTO M3PGenAdicionales (IdKatios, SKU, Lote, Atributo, Valor) VALUES ('DEMO', @p0, '1', 'AMZ_IDV', 'B0PRUEBA'), ('DEMO', @p0, '1', 'AMZ_PRDTYPE', 'DRINKING_CUP')", sSku);
            goHost.Client.PostAsync("http://127.0.0.1:8151/amazon/_listings", new StringContent("{\"sku\": \"" + sSku + "\", \"productType\": \"DRINKING_CUP\", \"asin\": \"B0PRUEBA\", \"price\": 150, \"quantity\": 1}")).Wait();

            Sql("UPDATE M3PRDLISTA SET PRECIO = 135 WHERE IdKatios = 'DEMO' AND SKU = @p0", sSku);
            foreach (string sTienda in new[] { "FFWOO/WOO", "FFML/SPML", "FFSHOPIFY/SHOPIFY", "FFAMZ/AMAZON" })
                Assert.Equal("OK", (string)Llamar(HttpMethod.Post, "actualizarOferta/DEMO/" + sTienda, "{PRDS: [{SKU: '" + sSkp1 + ";U;N'}]}")["RESPUESTA"]);
            Assert.Equal("135.00", (string)fWoo()["price"]);
            JToken jAmazon = Marketplace("amazon/_listings/" + sSku)["attributes"];
            Assert.Equal("135:7", jAmazon["purchasable_offer"][0]["our_price"][0]["schedule"][0]["value_with_tax"] + ":" + jAmazon["fulfillment_availability"][0]["quantity"]);
            Assert.Equal(135, (int)Marketplace("ml/items/" + Sql("SELECT Valor FROM M3PRDADICIONALES WHERE IdKatios = 'DEMO' AND SKP1 = @p0 AND Atributo = 'FFML_ID'", sSkp1), "Authorization")["price"]);

            foreach (var (sFecha, iPrecio) in new[] { ("FECHA", 125), ("FECHAPROD", 115) })
            {
                System.Threading.Thread.Sleep(1000); // the journal keeps the sale's time to the second
                Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "M3/M3/RegistroEventoM3/DEMO/1000000001/1", "{\"IdM3\":\"\",\"Fecha\":\"" + DateTime.Now.ToString("s") +
                    "\",\"TipoTercero\":1,\"TDoc\":\"CC\",\"NDoc\":\"" + gsId + "\",\"Ubic1\":2,\"ValorNeto\":135,\"Valor\":135,\"IDDiario\":\"\",\"EstadoAnt\":\"\",\"SubEstadoAnt\":\"\"," +
                    "\"EstadoDes\":\"Activo\",\"SubEstadoDes\":\"Venta\",\"TMIdProceso\":\"TicketVenta\",\"IDHub\":1,\"M3FTrabajo\":{\"IdUbic\":2,\"IdHub\":1,\"IdUbicPre\":-1,\"IdHubPre\":-1}," +
                    "\"M3ENC\":[{\"IdProducto\":\"" + sSku + "\",\"Lote\":\"1\",\"ID\":1,\"Nombre\":\"Prueba\",\"IdEnvio\":1,\"M3DET\":[{\"NombreConcepto\":\"CANTIDAD\",\"Valor\":\"1\"},{\"NombreConcepto\":\"PRECIO\",\"Valor\":\"135\"}]}]}").Status);
                Sql("UPDATE M3PRDLISTA SET PRECIO = @p1 WHERE IdKatios = 'DEMO' AND SKU = @p0", sSku, iPrecio);
                Assert.Equal("OK", (string)Llamar(HttpMethod.Post, "actualizarOferta/DEMO/FFWOO/WOO", "{PRDS: [{SKU: '" + sFecha + "'}]}")["RESPUESTA"]);
                Assert.Equal(iPrecio + ".00", (string)fWoo()["price"]);
            }
            Assert.StartsWith("No se han movido", (string)Llamar(HttpMethod.Post, "actualizarOferta/DEMO/FFWOO/WOO", "{PRDS: [{SKU: 'FECHA'}]}")["RTA"]);

            // By UPC, a family whose SKU is its SKP1 and one with variants (SKP2 R and A, SKP3 M): each SKU in the store,
            // also the variant whose SKU is another family's code.
            string sUnico = "U" + gsId, sFamilia = "V" + gsId;
            Sql("INSERT INTO M3PRDGRP (IdKatios, SKP1, Tipo, Nombre) VALUES ('DEMO', @p0, 'PRD', @p0), ('DEMO', @p1, 'PRD', @p1), ('DEMO', @p2, 'PRD', @p2)", sUnico, sFamilia, sFamilia + "RM");
            Sql("INSERT INTO M3PRDGENERAL (IdKatios, SKU, Lote, NOMBRE1, SKP1, SKP2, SKP3, Tipo) VALUES ('DEMO', @p0, '1', @p0, @p0, '', '', 'PRD'), " +
                "('DEMO', @p2, '1', @p2, @p1, 'R', 'M', 'PRD'), ('DEMO', @p3, '1', @p3, @p1, 'A', 'M', 'PRD'), ('DEMO', @p4, '1', @p4, @p2, 'X', '', 'PRD')", sUnico, sFamilia, sFamilia + "RM", sFamilia + "AM", sFamilia + "RMX");
            Sql("INSERT INTO M3PRDLISTA (IdKatios, IDLISTA, SKU, Lote, PRECIO) VALUES ('DEMO', '1', @p0, '1', 90), ('DEMO', '1', @p1, '1', 60), ('DEMO', '1', @p2, '1', 70)", sUnico, sFamilia + "RM", sFamilia + "AM");
            Sql("INSERT INTO M3SaldosItemUb (IdKatios, Ubicacion, Item, Lote, Concepto, Valor) VALUES ('DEMO', '1', @p0, '1', 'CANTIDAD', '4'), ('DEMO', '1', @p1, '1', 'CANTIDAD', '2'), ('DEMO', '1', @p2, '1', 'CANTIDAD', '3')", sUnico, sFamilia + "RM", sFamilia + "AM");
            Sql("INSERT INTO M3CodsXPRD (IdKatios, IdCodigo, SKU, Lote, Valor) VALUES ('DEMO', 'UPC', @p0, '1', '075000000017'), ('DEMO', 'UPC', @p1, '1', '075000000024'), ('DEMO', 'UPC', @p2, '1', '075000000031')", sUnico, sFamilia + "RM", sFamilia + "AM");
            Sql("INSERT INTO M3PRDADICIONALES (IdKatios, SKP1, Atributo, Valor, Tipo) VALUES ('DEMO', @p0, 'FFWOO_PB', '*', 'PRD'), ('DEMO', @p0, 'SHPF_PB', '*', 'PRD'), ('DEMO', @p1, 'FFWOO_PB', '*', 'PRD')", sUnico, sFamilia);
            Assert.Equal("OK", (string)Llamar(HttpMethod.Post, "enviarProductos/DEMO/FFWOO/WOO", "{PRDS: [{SKP1: '*'}], METODO: 'UPC'}")["RESPUESTA"]);
            JToken jTienda = Llamar(HttpMethod.Get, "traerProductos/DEMO/FFWOO/WOO")["RESPUESTA"];
            Assert.Equal(new[] { "90.00:4", "60.00:2", "70.00:3" }, new[] { sUnico, sFamilia + "RM", sFamilia + "AM" }.Select(s => jTienda.Where(p => (string)p["sku"] == s).Select(p => p["price"] + ":" + p["stock_quantity"]).Single()));
            Assert.Equal(0, (int)Llamar(HttpMethod.Post, "enviarProductos/DEMO/FFSHOPIFY/SHOPIFY", "{PRDS: [{SKP1: '*'}], METODO: 'SKP1'}")["error"]);
            Sql("DELETE FROM M3PRDADICIONALES WHERE IdKatios = 'DEMO' AND SKP1 = @p0 AND Atributo = 'SHPF_PB'", sUnico);
            Assert.Contains(Marketplace("shopify/admin/api/2023-10/products.json", "X-Shopify-Access-Token")["products"], p => (string)p["variants"][0]["sku"] == sUnico);

            Assert.Equal("OK", (string)Llamar(HttpMethod.Post, "limpiarProducto/DEMO/FFWOO/WOO", sPrds)["RESPUESTA"]);
            Assert.Null(fWoo());
        }

        // On CouchDB: the COUCH offer keeps the SKU in its package's database with that package's
        // price list only (list 2 is NORTE's), and the audit lists it from there.
        [Fact]
        public void LaOfertaDeUnPaqueteLlegaACouchDB()
        {
            string sSku = Producto() + "UN";
            Sql("INSERT INTO M3PRDLISTA (IdKatios, IDLISTA, SKU, Lote, PRECIO) VALUES ('DEMO', '2', @p0, '1', 120)", sSku);
            Assert.Equal("ACTUALIZO", (string)Llamar(HttpMethod.Post, "actualizarOferta/DEMO/COUCH/COUCH", "{PRDS: [{SKU: '" + sSku + "', PAQUETE: 'norte', TIPO: 'PRD'}]}")["PRDS"][0]["RESP"]);
            JToken jDoc = Llamar(HttpMethod.Post, "auditPrds/DEMO/COUCH/COUCH", "{PAQUETE: 'norte'}")["Respuesta"].Single(d => (string)d["_id"] == sSku);
            Assert.Equal(new[] { "2:NORTE:120" }, jDoc.SelectTokens("$..LoM3ListaPrecio[*]").Select(l => l["IDLISTA"] + ":" + l["IDPAQUETE"] + ":" + l["PRECIO"]));
        }

        // On the delivery apps: Rappi's menu of a brand from its products and prices (an unknown
        // brand has no store: Rappi's refusal), and each SKU's availability at location 1.
        [Fact]
        public void ElMenuYLaDisponibilidadLleganALasApps()
        {
            string sSku = Producto() + "UN";
            Llamar(HttpMethod.Get, "token/DEMO/FFRAPPI/RAPPI");
            Llamar(HttpMethod.Get, "token/DEMO/FFIFOOD/IFOOD");
            Assert.Equal("OK", (string)Llamar(HttpMethod.Post, "Menu/DEMO/FFRAPPI/RAPPI", "{marca: 'Finca Demo', skp2: ''}")["RESPUESTA"]);
            JToken jMenu = Marketplace("rappi/api/v2/restaurants-integrations-public-api/menu/900100", "x-authorization", "FFRAPPI");
            Assert.Equal(new[] { "CAF250:120.00", "PAQ001:180.00" }, jMenu["items"].Select(i => i["sku"] + ":" + ((decimal)i["price"]).ToString("0.00")));
            Assert.Contains("storeId", (string)Llamar(HttpMethod.Post, "Menu/DEMO/FFRAPPI/RAPPI", "{marca: 'Sin tienda', skp2: ''}")["RESPUESTA"]);

            string sPrds = "{PRDS: [{SKU: '" + sSku + "'}, {SKU: 'TAZ350'}]}";
            Llamar(HttpMethod.Post, "actualizarOferta/DEMO/FFRAPPI/RAPPI", sPrds);
            Assert.Equal("OK", (string)Llamar(HttpMethod.Post, "actualizarOferta/DEMO/FFIFOOD/IFOOD", sPrds)["RESPUESTA"]);
            JToken jRappi = Marketplace("rappi/api/v2/restaurants-integrations-public-api/availability/stores/items", "x-authorization", "FFRAPPI")["900100"];
            JToken jIfood = Marketplace("ifood/catalog/v1.0/merchants/ifood-demo-001/products/status", "x-authorization", "FFIFOOD");
            Assert.Equal(new[] { "ON", "OFF", "AVAILABLE", "UNAVAILABLE" }, new[] { jRappi[sSku], jRappi["TAZ350"], jIfood[sSku], jIfood["TAZ350"] }.Select(j => (string)j));
        }

        // Each app's order moves on as the store answers it; iFood's orders, placed and cancelled,
        // are polled and pushed to ServGenerales' importarData; a step an app doesn't offer is the code's refusal.
        [Fact]
        public void LosPedidosDeLasAppsAvanzan()
        {
            foreach (string sCanal in new[] { "FFRAPPI/RAPPI", "FFIFOOD/IFOOD", "FFUBER/UBER" })
                Llamar(HttpMethod.Get, "token/DEMO/" + sCanal);
            string[] aPasos = { "rappi:FFRAPPI/RAPPI:TAKEN:READY_FOR_PICKUP", "ifood:FFIFOOD/IFOOD:CONFIRMED:DISPATCHED", "didi:FFDIDI/DIDI:CONFIRMED:READY", "justo:FFJUSTO/JUSTO:ACCEPTED:DELIVERED", "uber:FFUBER/UBER:ACCEPTED:" };
            foreach (string[] a in aPasos.Select(s => s.Split(':')))
            {
                string sPedido = "{id: '" + a[0] + gsId + "', shop_id: 'didi-100', merchant: 'ifood-demo-001', total: 250}";
                goHost.Client.PostAsync("http://127.0.0.1:8151/" + a[0] + "/_pedidos", new StringContent(JObject.Parse(sPedido).ToString())).Wait();
                Llamar(HttpMethod.Post, "confirmarPedido/DEMO/" + a[1], sPedido);
                Assert.Equal(a[2], (string)Marketplace(a[0] + "/_pedidos/" + a[0] + gsId)["estado"]);
                JObject jEntrega = Llamar(HttpMethod.Post, "entregarPedido/DEMO/" + a[1], sPedido);
                Assert.Equal(a[3] == "" ? "ACCEPTED" : a[3], (string)Marketplace(a[0] + "/_pedidos/" + a[0] + gsId)["estado"]);
                Assert.Equal(a[3] == "" ? "NO SE ENCONTRO IDCONEXION" : "OK", (string)jEntrega["RESPUESTA"]);
            }

            goHost.Client.PostAsync("http://127.0.0.1:8151/ifood/_pedidos", new StringContent("{\"id\": \"can" + gsId + "\", \"merchant\": \"ifood-demo-001\"}")).Wait();
            Assert.Equal("OK", (string)Llamar(HttpMethod.Post, "cancelarOrden/DEMO/FFIFOOD/IFOOD", "{id: 'can" + gsId + "'}")["RESPUESTA"]);
            Assert.Equal("CANCELLED", (string)Marketplace("ifood/_pedidos/can" + gsId)["estado"]);
            Llamar(HttpMethod.Get, "traerProductos/DEMO/FFIFOOD/IFOOD");
            string[] aSpool = Directory.GetFiles("/tmp/sistema/ftp", "*.json").Select(File.ReadAllText).ToArray();
            Assert.Contains(aSpool, s => s.Contains("\"ifood" + gsId + "\"") && s.Contains("250"));
            Assert.Contains(aSpool, s => JObject.Parse(s)["idOrden"]?.ToString() == "can" + gsId);
        }

        // The payment link is NIETO's (BANORTE): its gateway's page (stubs/PagoBanorte) shows the
        // amount asked, unpaid, and ValPago answers it pending; a malformed id is an error.
        [Fact]
        public void ElPagoDeUnPedidoQuedaPendiente()
        {
            JObject jLink = Llamar(HttpMethod.Get, "getLinkPago/NIETO/BANORTE/" + gsId + "/250.00/3005551234");
            string sId = (string)jLink["IDNHUBEX"];
            Assert.EndsWith("_NIETO-M3ECC-M3E999001" + gsId, sId);
            JObject jPagina = JObject.Parse(goHost.Client.GetStringAsync((string)jLink["LINK"]).Result);
            Assert.Equal("PENDIENTE:250.00", jPagina["estado"] + ":" + jPagina["solicitud"]["Respuesta"]["Importe"]);
            Assert.Equal("Pendiente", (string)Llamar(HttpMethod.Get, "ValPago/NIETO/BANORTE/" + sId)["ESTADO"]);
            Assert.Equal("ERROR", (string)Llamar(HttpMethod.Get, "ValPago/NIETO/BANORTE/" + gsId)["RESPUESTA"]);
        }

        [Fact]
        public void CadaCanalEntregaSuToken()
        {
            foreach (string sCanal in new[] { "FFRAPPI/RAPPI", "FFIFOOD/IFOOD", "FFUBER/UBER", "FFDIDI/DIDI" })
                Assert.Equal("OK", (string)Llamar(HttpMethod.Get, "token/DEMO/" + sCanal)["RESPUESTA"]);
            Assert.Equal("NO SE ENCONTRO IDCONEXION", (string)Llamar(HttpMethod.Get, "token/DEMO/FFJUSTO/JUSTO")["RESPUESTA"]);
        }

        [Fact]
        public void LaTiendaDeIfoodDiceSiEstaAbiertaYQuienEs()
        {
            Llamar(HttpMethod.Get, "token/DEMO/FFIFOOD/IFOOD");
            int nHora = DateTime.Now.Hour;
            Assert.Equal(nHora >= 8 && nHora < 22, (bool)Llamar(HttpMethod.Get, "storeStatus/DEMO/FFIFOOD/IFOOD/100")["RESPUESTA"][0]["available"]);
            Assert.False((bool)Llamar(HttpMethod.Get, "storeStatus/DEMO/FFIFOOD/IFOOD/200")["RESPUESTA"][0]["available"]);
            Assert.Equal("Empresa Demo Centro", (string)Llamar(HttpMethod.Get, "infoMerchant/DEMO/FFIFOOD/IFOOD/100")["RESPUESTA"]["name"]);
            Assert.Equal("NO HICE NADA", (string)Llamar(HttpMethod.Get, "infoMerchant/DEMO/FFIFOOD/IFOOD/999")["RESPUESTA"]);
        }

        [Fact]
        public void DiagnosticoTrazaElWebhookYLeeMySQL()
        {
            Assert.Equal(gsId, (string)Llamar(HttpMethod.Post, "testWebHook/DEMO", "{pedido: '" + gsId + "'}")["pedido"]);
            Assert.Contains(gsId, File.ReadAllText("/tmp/sistema/trace/Trace-" + DateTime.Now.ToString("yyyyMMdd") + ".txt"));

            JObject jProductos = Llamar(HttpMethod.Post, "funcionaMySQL", "{query: 'SELECT * FROM productos WHERE cantidad > 10'}");
            Assert.Equal(new[] { "CAM-001" }, jProductos.Properties().Select(p => (string)p.Value["SKU"]));
            Assert.NotNull(Llamar(HttpMethod.Post, "funcionaMySQL", "{query: 'SELECT * FROM noexiste'}")["error"]);
            // A read that fails on a repeated key leaves the next query working.
            Assert.NotNull(Llamar(HttpMethod.Post, "funcionaMySQL", "{query: 'SELECT * FROM productos UNION ALL SELECT * FROM productos'}")["error"]);
            Assert.Equal(2, Llamar(HttpMethod.Post, "funcionaMySQL", "{query: 'SELECT * FROM productos'}").Count);
        }

        // The transactions API's replacement (stubs/TransaccionesApi) holds the sale; its lines go to
        // the Helisa sheet under pathBase, net of tax, the shipping line as TRANSPORTE.
        [Fact]
        public void LaVentaSeExportaAHelisa()
        {
            JObject jVenta = JObject.Parse("{number: 'FV-" + gsId + "', date_calendar: '2026-12-10', id: 'H" + gsId + "', idLocation: '1', persons: [{id: '900100200', name: 'Ana Gomez'}],"
                + "data: [{name: 'Comentarios', value: 'Urgente'}, {name: 'UbicDestino', value: 'CC01'}], items: [{id: 'CAF250', total: 238, punit: 119, tax: '19', name: 'CAF250-Cafe de altura',"
                + "helCod: '4101', quantity: 2}, {id: '90050', total: 50, punit: 50, tax: '0', name: 'Envio', helCod: '4105', quantity: 1}]}");
            goHost.Client.PostAsync("http://127.0.0.1:8155/Transactions/Helisa/H" + gsId + "?IDKATIOS=DEMO", new StringContent(jVenta.ToString())).Wait();
            Assert.Equal("Ok", goHost.Call(HttpMethod.Post, "WebSites/Websites/GenerarHelisa/DEMO?trx=H" + gsId).Body.Trim('"'));

            string sHoja = System.Text.Encoding.GetEncoding("ISO-8859-1").GetString(File.ReadAllBytes("/tmp/sistema/files/helisa/H" + gsId + "-Ana Gomez.xls"));
            foreach (string sCelda in new[] { "FV-" + gsId, "10/12/2026", "CAF250-Cafe de altura", "TRANSPORTE", "CC01 - Urgente", "200" })
                Assert.Contains(sCelda, sHoja);
            // A transaction the API doesn't hold writes no file.
            goHost.Call(HttpMethod.Post, "WebSites/Websites/GenerarHelisa/DEMO?trx=X" + gsId);
            Assert.Empty(Directory.GetFiles("/tmp/sistema/files/helisa", "X" + gsId + "-*"));
        }
    }
}
