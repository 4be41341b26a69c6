using System;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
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

        private static string Valor(string sBody, string sNombre) { return Regex.Match(sBody, sNombre + @"\\?""\s*:\s*\\?""([^""\\]*)").Groups[1].Value; }

        // A TicketVenta event of the demo store's location 2, hub iHub, for the customer sNDoc; sFinal
        // is the rest of the process (its items, payments, deliveries).
        private (HttpStatusCode Status, string Body) Evento(string sIdM3, string sIdDiario, string sDe, string sA, string sNDoc, string sFinal, int iHub = 1)
        {
            string[] aDe = sDe.Split('/'), aA = sA.Split('/');
            return goHost.Call(HttpMethod.Post, "M3/M3/RegistroEventoM3/DEMO/1000000001/1", "{\"IdM3\":\"" + sIdM3 + "\",\"Fecha\":\"" + DateTime.Now.ToString("s") +
                "\",\"TipoTercero\":1,\"TDoc\":\"CC\",\"NDoc\":\"" + sNDoc + "\",\"Ubic1\":2,\"ValorNeto\":160,\"Valor\":160,\"IDDiario\":\"" + sIdDiario +
                "\",\"EstadoAnt\":\"" + aDe[0] + "\",\"SubEstadoAnt\":\"" + aDe[1] + "\",\"EstadoDes\":\"" + aA[0] + "\",\"SubEstadoDes\":\"" + aA[1] +
                "\",\"TMIdProceso\":\"TicketVenta\",\"IDHub\":" + iHub + ",\"M3FTrabajo\":{\"IdUbic\":2,\"IdHub\":" + iHub + ",\"IdUbicPre\":-1,\"IdHubPre\":-1}," + sFinal + "}");
        }

        private const string Taza = "\"M3ENC\":[{\"IdProducto\":\"TAZ350\",\"Lote\":\"1\",\"ID\":1,\"Nombre\":\"Taza\",\"IdEnvio\":1,\"M3DET\":[{\"NombreConcepto\":\"CANTIDAD\",\"Valor\":\"2\"},{\"NombreConcepto\":\"PRECIO\",\"Valor\":\"80\"}]}]";

        // A sale of two mugs: answers its IdM3 and journal entry.
        private (string IdM3, string IdDiario) Venta(string sNDoc)
        {
            var oVenta = Evento("", "", "/", "Activo/Venta", sNDoc, Taza);
            Assert.Equal(HttpStatusCode.OK, oVenta.Status);
            return (Valor(oVenta.Body, "IDM3"), Valor(oVenta.Body, "IDDIARIO"));
        }

        private decimal Tazas() { return decimal.Parse(Valor(goHost.Call(HttpMethod.Get, "M3/M3Maestro/M3GetCantidadBySKP1/DEMO?UBICACION=2&SKP1=TAZA&TIPO=PRD").Body, "CANTIDAD"), System.Globalization.CultureInfo.InvariantCulture); }

        // A family with an item and a pack of it and a demo mug; the pack is read back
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

        // The ECOMMERCE tree and the families under one of its categories.
        [Fact]
        public void ClasificacionesYSusAtributos()
        {
            var oArbol = goHost.Call(HttpMethod.Get, "M3/M3Maestro/M3GetClasificacion/DEMO");
            Assert.Equal(HttpStatusCode.OK, oArbol.Status);
            Assert.Contains("ACCESORIOS", oArbol.Body);
            Assert.Contains("Taza de ceramica", goHost.Call(HttpMethod.Get, "M3/M3Maestro/M3GetListaProdByClasificacion/DEMO/ACCESORIOS").Body);
            Assert.Contains("No hay informacion", goHost.Call(HttpMethod.Get, "M3/M3Maestro/M3GetListaProdByClasificacion/DEMO/NOEXISTE").Body);
            Assert.Contains("No hay informacion", goHost.Call(HttpMethod.Get, "M3/M3Maestro/M3GetClasificacion/DEMO/NOEXISTE").Body);

            // The families of an attribute at one price list's prices (the mug costs 65 in list 2,
            // 80 in list 1); with the last filter left open, ranked by its value.
            string sFiltros = "M3/M3Maestro/Get_ListPRDFiltros/DEMO?Filtros=" + Uri.EscapeDataString("[{\"Atributo\":\"CATEGORIA\",\"Valor\":\"ACCESORIOS\"}]");
            string sLista2 = goHost.Call(HttpMethod.Get, sFiltros + "&IdLista=2").Body;
            Assert.Contains("65.00", sLista2);
            Assert.DoesNotContain("80.00", sLista2);
            Assert.Contains("REKT", goHost.Call(HttpMethod.Get, sFiltros.Replace("ACCESORIOS", "") + "&IdLista=-1&aplUltimoFiltro=false").Body);
        }

        // NIETO's stock is the one Comerssia holds for its store (stubs/Comerssia), not its database's.
        [Fact]
        public void ExistenciasDeNietoVienenDeComerssia()
        {
            int iCantidad = new Random().Next(100, 999);
            goHost.Client.PostAsync("http://127.0.0.1:8142/_inventario", new StringContent("{\"empresa\":\"NIETO\",\"almacen\":\"A12\",\"referencia\":\"SALA01\",\"cantidad\":" + iCantidad + "}")).Result.EnsureSuccessStatusCode();
            Assert.Equal(iCantidad.ToString(), Valor(goHost.Call(HttpMethod.Get, "M3/M3Maestro/M3GetCantidadBySKP1/NIETO?UBICACION=12&SKP1=SALA01&TIPO=PRD").Body, "CANTIDAD"));
        }

        // A hub added to the second location is read back with it; a hub of an unknown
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

        // A sale takes its items from the location's stock; its payment and its delivery
        // move it on through the configured actions. A change the process matrix doesn't hold
        // answers the engine's own error. A change set up through the generic table maintenance (a
        // duplicate when run again) to give the customer a role (CROL) gives it once; the next, 7007;
        // one without the role's extra rows (NEW_ROLE_ADIC) gives it too.
        [Fact]
        public void MotorRegistraVentaPagoYEntrega()
        {
            decimal dAntes = Tazas();
            var oVenta = Venta(Unico());
            Assert.Equal(dAntes - 2, Tazas());
            Assert.Equal(HttpStatusCode.OK, Evento(oVenta.IdM3, oVenta.IdDiario, "Activo/Venta", "Activo/Pagado", "1",
                "\"lM3PEncFP\":[{\"ID\":1,\"IdTipoPago\":1,\"Descripcion\":\"Efectivo\",\"Valor\":\"160\",\"Estado\":\"OK\",\"M3PDinamByActividad\":[]}]").Status);
            Assert.Equal(HttpStatusCode.OK, Evento(oVenta.IdM3, oVenta.IdDiario, "Activo/Pagado", "Cerrado/Entregado", "1",
                Taza + ",\"M3PEnvios\":[{\"IdEnvio\":1,\"IdFormaEnvio\":2,\"NombreFEnvio\":\"Envio a domicilio\",\"Direccion\":\"Av. Reforma 1\",\"M3PDinamByActividad\":[]}]").Status);
            Assert.Contains("\"EstadoDes\":\"Cerrado\"", goHost.Call(HttpMethod.Get, "M3/M3/getProceso/DEMO/TicketVenta/" + oVenta.IdM3).Body);
            Assert.Contains("MATRIZ DE PROCESO", Evento("", "", "/", "Activo/NoExiste", "1", Taza).Body);

            Action<string, string, string> fAlta = (sTabla, sCampos, sFilas) => goHost.Call(HttpMethod.Post, "M3/CRUD/UpdateTableGeneric/DEMO", "{\"Table\":\"" + sTabla +
                "\",\"COLS\":{\"Columnas\":{\"NOTNULL\":[" + Regex.Replace(sCampos, @"\w+", "{\"field\":\"$0\"}") + "]}},\"Data\":{\"Registros\":{\"Insert\":[" + sFilas + "]}}}");
            string sCambio = "\"IDProceso\":\"TicketVenta\",\"EstOrigen\":\"Activo\",\"SubEstadoOri\":\"Venta\",\"EstDestino\":\"Activo\",\"SubEstadoDes\":\"Socio\",\"Accion\":\"CROL\"";
            fAlta("TMatrizProceso", "IDKatios,IDProceso,EstOrigen,SubEstadoOri,EstDestino,SubEstadoDes,Accion,TRX", "{\"IDKatios\":\"DEMO\"," + sCambio + ",\"TRX\":\"3001\"}");
            fAlta("TAccionesProceso", "IdKatios,IdAccion,IDProceso,EstOrigen,SubEstadoOri,EstDestino,SubEstadoDes,Accion", "{\"IdKatios\":\"DEMO\",\"IdAccion\":\"90\"," + sCambio + "}");
            fAlta("TAccProcAdicionales", "IdKatios,IdAccion,Atributo,Valor", "{\"IdKatios\":\"DEMO\",\"IdAccion\":\"90\",\"Atributo\":\"NEW_ROLE\",\"Valor\":\"SOCIO\"}," +
                "{\"IdKatios\":\"DEMO\",\"IdAccion\":\"90\",\"Atributo\":\"NEW_ROLE_ADIC\",\"Valor\":\"@FECHA\"}");
            string sSocio = Unico();
            Func<(HttpStatusCode Status, string Body)> fSocio = () => { var o = Venta(sSocio); return Evento(o.IdM3, o.IdDiario, "Activo/Venta", "Activo/Socio", sSocio, "\"lM3PEncFP\":[]"); };
            Assert.Equal(HttpStatusCode.OK, fSocio().Status);
            Assert.Contains("YA TIENE ROL", fSocio().Body);

            // A role without NEW_ROLE_ADIC is given all the same.
            string sCliente = sCambio.Replace("Socio", "Cliente"), sNuevo = Unico();
            fAlta("TMatrizProceso", "IDKatios,IDProceso,EstOrigen,SubEstadoOri,EstDestino,SubEstadoDes,Accion,TRX", "{\"IDKatios\":\"DEMO\"," + sCliente + ",\"TRX\":\"3001\"}");
            fAlta("TAccionesProceso", "IdKatios,IdAccion,IDProceso,EstOrigen,SubEstadoOri,EstDestino,SubEstadoDes,Accion", "{\"IdKatios\":\"DEMO\",\"IdAccion\":\"91\"," + sCliente + "}");
            fAlta("TAccProcAdicionales", "IdKatios,IdAccion,Atributo,Valor", "{\"IdKatios\":\"DEMO\",\"IdAccion\":\"91\",\"Atributo\":\"NEW_ROLE\",\"Valor\":\"CLIENTE\"}");
            var oNuevo = Venta(sNuevo);
            Assert.Equal(HttpStatusCode.OK, Evento(oNuevo.IdM3, oNuevo.IdDiario, "Activo/Venta", "Activo/Cliente", sNuevo, "\"lM3PEncFP\":[]").Status);
        }

        // The sale is among the registrations of its process and is read whole by its IdM3.
        [Fact]
        public void ConsultaProcesosYRegistros()
        {
            var oVenta = Venta(Unico());
            Assert.Contains(oVenta.IdM3, goHost.Call(HttpMethod.Get, "M3/M3/get_RegistrosEnProceso/DEMO?idProceso=TicketVenta").Body);
            Assert.Contains("TAZ350", goHost.Call(HttpMethod.Get, "M3/M3/m3_detalleProcesoByProceso/DEMO?id_m3=" + oVenta.IdM3 + "&id_proceso=TicketVenta").Body);
            Assert.Contains("Proceso no encontrado", goHost.Call(HttpMethod.Get, "M3/M3/getProceso/DEMO/TicketVenta/NOEXISTE").Body);
        }

        // A payment shows in the cash closing of its location and day. Cash over a hub's
        // limit (EFECTIVOMAX) sends the push that the push server keeps.
        [Fact]
        public void CierreDeCajaSumaLosPagos()
        {
            string sHoy = DateTime.Now.ToString("yyyy-MM-dd"), sCierre = "M3/M3/getTotalesCierreXHub?idLorrinix=DEMO&ubicacion=2&fecha=" + sHoy;
            Func<decimal> fTarjeta = () => { var m = Regex.Match(goHost.Call(HttpMethod.Get, sCierre).Body, @"""IdFormaPago"":2,[^}]*""Valor"":([0-9.]+)"); return m.Success ? decimal.Parse(m.Groups[1].Value, System.Globalization.CultureInfo.InvariantCulture) : 0; };
            decimal dAntes = fTarjeta();
            var oVenta = Venta(Unico());
            Evento(oVenta.IdM3, oVenta.IdDiario, "Activo/Venta", "Activo/Pagado", "1",
                "\"lM3PEncFP\":[{\"ID\":1,\"IdTipoPago\":2,\"Descripcion\":\"Tarjeta\",\"Valor\":\"160\",\"Estado\":\"OK\",\"M3PDinamByActividad\":[]}]");
            Assert.Equal(dAntes + 160, fTarjeta());
            goHost.Call(HttpMethod.Post, "M3/M3Maestro/IU_Hub", "{\"idLorrinix\":\"DEMO\",\"uTActivo\":\"CC\",\"uNActivo\":\"1\",\"oHub\":{\"IDUbicacion\":\"2\",\"M3HUBS\":[{\"IdHub\":\"7\",\"Configuracion\":\"{\\\"EFECTIVOMAX\\\":100}\",\"Tipo\":\"HUB\",\"Estado\":1,\"Base\":0}]}}");
            Func<int> fLlenas = () => Regex.Matches(goHost.Client.GetStringAsync("http://127.0.0.1:8101/notificaciones").Result, "Caja llena![^}]*\"hub\":\"7\"").Count;
            int iLlenas = fLlenas();
            var oEnHub = Evento("", "", "/", "Activo/Venta", Unico(), Taza, 7);
            Evento(Valor(oEnHub.Body, "IDM3"), Valor(oEnHub.Body, "IDDIARIO"), "Activo/Venta", "Activo/Pagado", "1",
                "\"lM3PEncFP\":[{\"ID\":1,\"IdTipoPago\":1,\"Descripcion\":\"Efectivo\",\"Valor\":\"160\",\"Estado\":\"OK\",\"M3PDinamByActividad\":[]}]", 7);
            Assert.Equal(iLlenas + 1, fLlenas());
            Assert.Contains("CONSULTA SIN REGISTROS", goHost.Call(HttpMethod.Get, "M3/M3/getCierresxUbicacion?idLorrinix=DEMO&ubicacion=2&idProceso=TicketVenta&Fecha=1990-01-01").Body);
        }

        // The customer's processes, the stock of an item at every location, the sale's journal
        // entry found by its ticket (also within days up to today), the sale on the board of its
        // location's till and the sale that retook it (IdM3Retomado).
        [Fact]
        public void ReportesDeProcesosEInventario()
        {
            string sNDoc = Unico();
            var oVenta = Venta(sNDoc);
            Assert.Contains(oVenta.IdM3, goHost.Call(HttpMethod.Get, "M3/ProcesosM3/M3GetProcesoByPersona/DEMO?tdoc=CC&ndoc=" + sNDoc).Body);
            Assert.Contains("Tienda Norte", goHost.Call(HttpMethod.Get, "M3/M3Consultas/M3_GETINVENTARIOBYSKU/DEMO/TAZ350").Body);
            Assert.Contains("\"@IdM3\":\"" + oVenta.IdM3 + "\"", goHost.Call(HttpMethod.Get, "M3/M3Trx/M3_GetDiario/DEMO?BusquedaRapida=" + oVenta.IdM3).Body);
            string sDeAyerAHoy = Uri.EscapeDataString("{\"FechaDia\":{\"Inicio\":\"" + DateTime.Today.AddDays(-1).ToString("yyyy-MM-dd") + "\",\"Fin\":\"" + DateTime.Today.ToString("yyyy-MM-dd") + "\"}}");
            Assert.Contains("\"@IdM3\":\"" + oVenta.IdM3 + "\"", goHost.Call(HttpMethod.Get, "M3/M3Trx/M3_GetDiario/DEMO?BusquedaRapida=" + oVenta.IdM3 + "&Filtros=" + sDeAyerAHoy).Body);
            Assert.Contains(oVenta.IdM3, goHost.Call(HttpMethod.Get, "M3/ProcesosM3/M3Get_M3ProcesosByIdProceso/DEMO/TicketVenta?Ubicacion=2&DataSearch=%7B%22Hub%22:%221%22%7D").Body);
            var oRetoma = Evento("", "", "/", "Activo/Venta", sNDoc, Taza + ",\"lM3PDinamicas\":[{\"Nombre\":\"IdM3Retomado\",\"Valor\":\"" + oVenta.IdM3 + "\"}]");
            Assert.Contains("\"IdM3\":\"" + Valor(oRetoma.Body, "IDM3") + "\"", goHost.Call(HttpMethod.Get, "M3/ProcesosM3/getM3ProcesosByIdM3Retomado/DEMO?idM3Retomado=" + oVenta.IdM3).Body);
            Assert.Contains("Consulta sin registro", goHost.Call(HttpMethod.Get, "M3/ProcesosM3/M3GetProcesoByPersona/DEMO?tdoc=CC&ndoc=NOEXISTE").Body);
        }

        // A sale is reversed from its parent journal entry and its items go back to stock;
        // its child entry alone is refused.
        [Fact]
        public void ReversoDeUnaVenta()
        {
            decimal dAntes = Tazas();
            var oVenta = Venta(Unico());
            string sHija = Valor(goHost.Call(HttpMethod.Get, "M3/M3/getProceso/DEMO/TicketVenta/" + oVenta.IdM3).Body, "IDDiarioCierre");
            Assert.Contains("reverse la transacción papá", goHost.Call(HttpMethod.Post, "M3/M3Reverso/Reversar/DEMO/1000000001/1", "{\"IdDiario\":\"" + sHija + "\"}").Body);
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "M3/M3Reverso/Reversar/DEMO/1000000001/1", "{\"IdDiario\":\"" + oVenta.IdDiario + "\"}").Status);
            Assert.Equal(dAntes, Tazas());
        }
        // A wallet opened for a new document is credited by a movement of a sale's customer
        // and shows its balance and movement; a debit beyond the balance answers the procedure's error.
        [Fact]
        public void MonederoSaldosYMovimientos()
        {
            string s = Unico(), sProceso = "{\"IdM3\":\"\",\"TDoc\":\"CC\",\"NDoc\":\"" + s + "\",\"Ubic1\":2,\"IDHub\":1,\"IDDiario\":\"\",\"TMIdProceso\":\"TicketVenta\",\"lM3PDinamicas\":[]}";
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "M3/M3/m3InsertSaldoXCuenta/DEMO", "{\"Documento\":\"M" + s + "\",\"TDocTitular\":\"CC\",\"NDocTitular\":\"" + s + "\",\"NomCuenta\":\"MONEDERO\",\"ValCuenta\":10}").Status);
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "M3/M3/actualizar_saldo_fidelizacion/DEMO", "{\"valor_movimiento\":-32.5,\"documento\":\"M" + s + "\",\"nombre_cuenta\":\"MONEDERO\",\"proceso\":" + sProceso + "}").Status);
            Assert.Contains("42.50", goHost.Call(HttpMethod.Get, "M3/M3/validate_doc_fidelizacion/DEMO?documento=M" + s + "&nom_cuenta=MONEDERO").Body);
            Assert.Contains("-32.5", goHost.Call(HttpMethod.Get, "M3/M3/m3_get_movimientos_fidelizacion/DEMO?documento=M" + s + "&NomCuenta=MONEDERO").Body);
            Assert.Contains("Saldo insuficiente", goHost.Call(HttpMethod.Post, "M3/M3/actualizar_saldo_fidelizacion/DEMO", "{\"valor_movimiento\":50,\"documento\":\"M" + s + "\",\"nombre_cuenta\":\"MONEDERO\",\"proceso\":" + sProceso + "}").Body);
        }
        // A sale of mugs carrying the demo campaign gives two coupons, read by its process and
        // by their number; the payment of a second sale redeems one, and a third can't redeem it again.
        [Fact]
        public void CuponesGeneradosYRedimidos()
        {
            var oVenta = Evento("", "", "/", "Activo/Venta", Unico(), Taza.Replace("\"M3DET\"", "\"M3DetCupones\":[{\"IdCupon\":\"1\",\"Cantidad\":2}],\"M3DET\""));
            string sCupones = goHost.Call(HttpMethod.Get, "M3/M3/m3_get_cupones_generados_by_proceso/DEMO?id_proceso=TicketVenta&id_m3=" + Valor(oVenta.Body, "IDM3")).Body;
            Assert.Equal(2, Regex.Matches(sCupones, "IdDetCupon").Count);
            string sCupon = Valor(sCupones, "IdDetCupon");
            Assert.Contains("\"IdReporte\":\"CUPON\"", goHost.Call(HttpMethod.Get, "M3/M3/getCuponByIdDet/DEMO?idDetCupon=" + sCupon).Body);
            string sPago = "\"lM3PDinamicas\":[{\"Nombre\":\"CUPON\",\"Valor\":\"" + sCupon + "\"}],\"lM3PEncFP\":[{\"ID\":1,\"IdTipoPago\":1,\"Descripcion\":\"Efectivo\",\"Valor\":\"160\",\"Estado\":\"OK\",\"M3PDinamByActividad\":[]}]";
            var oSegunda = Venta(Unico());
            Assert.Equal(HttpStatusCode.OK, Evento(oSegunda.IdM3, oSegunda.IdDiario, "Activo/Venta", "Activo/Pagado", "1", sPago).Status);
            var oTercera = Venta(Unico());
            Assert.Contains("ya fue redimido", Evento(oTercera.IdM3, oTercera.IdDiario, "Activo/Venta", "Activo/Pagado", "1", sPago).Body);
        }
        // A sale paid online by BBVA gets its link and waits (Espera); BBVA's verification of
        // the charge answers unpaid, and so does Mercado Pago's notice of the buyer's payment, which
        // sends the sale back to Pago. MIT's link is refused (its stand-in pays nothing).
        [Fact]
        public void PagosEnLineaNoPagadosVuelvenAPago()
        {
            Func<int, (string IdM3, (HttpStatusCode Status, string Body) Pago)> fEnLinea = iForma =>
            {
                var oVenta = Venta(Unico());
                return (oVenta.IdM3, Evento(oVenta.IdM3, oVenta.IdDiario, "Activo/Venta", "Activo/Espera", "1", "\"AplPagoEnLinea\":true,\"lM3PDinamicas\":[" +
                    "{\"Nombre\":\"ENV_EMAIL\",\"Valor\":\"ana@demo.mx\"},{\"Nombre\":\"ENV_FIRSTNAME\",\"Valor\":\"Ana\"},{\"Nombre\":\"ENV_LASTNAME\",\"Valor\":\"Ruiz\"}," +
                    "{\"Nombre\":\"ENV_DIRECCION\",\"Valor\":\"Reforma|1|Centro\"},{\"Nombre\":\"ENV_CIUDAD\",\"Valor\":\"CDMX\"},{\"Nombre\":\"ENV_PAIS\",\"Valor\":\"MX\"}]," +
                    "\"lM3PEncFP\":[{\"ID\":1,\"IdTipoPago\":" + iForma + ",\"Descripcion\":\"En linea\",\"Valor\":\"160\",\"Estado\":\"PD\",\"M3PDinamByActividad\":[]}]"));
            };
            var oBbva = fEnLinea(13);
            Assert.Equal(HttpStatusCode.OK, oBbva.Pago.Status);
            string sCargo = Regex.Match(oBbva.Pago.Body, @"\?id=([0-9a-f]+)").Groups[1].Value;
            Assert.Contains("\"status\":\"unpaid\"", goHost.Call(HttpMethod.Get, "M3/M3/VerificarPagoTarjetaBBVA?Idkatios=DEMO&idKey=" + sCargo).Body);

            string sPago;
            using (var oMP = new HttpClient())
            {
                oMP.DefaultRequestHeaders.Add("Authorization", "Bearer TEST-4829100000-DEMO");
                sPago = oMP.PostAsync("http://127.0.0.1:8141/v1/payments", new StringContent("{\"transaction_amount\":160,\"external_reference\":\"DEMO-TicketVenta-" + oBbva.IdM3 + "\"}")).Result.Content.ReadAsStringAsync().Result;
            }
            goHost.Call(HttpMethod.Post, "M3/M3/ValidacionPagoMP", "{\"data\":{\"id\":\"" + Regex.Match(sPago, @"""id"":(\d+)").Groups[1].Value + "\"},\"user_id\":\"482910\"}");
            Assert.Contains("\"SubEstadoDes\":\"Pago\"", goHost.Call(HttpMethod.Get, "M3/M3/getProceso/DEMO/TicketVenta/" + oBbva.IdM3).Body);

            Assert.Contains("ERROR AL PROCESAR PAGO ONLINE", fEnLinea(5).Pago.Body);
        }
        // A sale's payment is pushed to the ERP as it is recorded (its incoming payment
        // carries the sale); a payment the ERP refuses (no amount) stays pending, is listed and
        // retried; its order is pushed on demand; an unknown sale answers the webhook's error.
        [Fact]
        public void AccionesPendientesYEnvioAlErp()
        {
            Func<string, (string IdM3, string IdDiario)> fPagada = sValor =>
            {
                var oVenta = Venta(Unico());
                Evento(oVenta.IdM3, oVenta.IdDiario, "Activo/Venta", "Activo/Pagado", "1",
                    "\"lM3PEncFP\":[{\"ID\":1,\"IdTipoPago\":1,\"Descripcion\":\"Efectivo\",\"Valor\":\"" + sValor + "\",\"Estado\":\"OK\",\"M3PDinamByActividad\":[]}]");
                return oVenta;
            };
            var oPagada = fPagada("160");
            Assert.Contains(oPagada.IdM3, goHost.Client.GetStringAsync("http://127.0.0.1:8153/erp/IncomingPayments").Result);
            var oSinMonto = fPagada("0");
            string sPendientes = "M3/M3/getAccionesM3Pendientes/DEMO?estado=PENDIENTE&idM3=" + oSinMonto.IdM3;
            Assert.Contains("I-SHY-PAYMENT", goHost.Call(HttpMethod.Get, sPendientes).Body);
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Get, "M3/M3/procesarAccionM3Pendiente/DEMO?idM3=" + oSinMonto.IdM3).Status);
            Assert.Contains("I-SHY-PAYMENT", goHost.Call(HttpMethod.Get, sPendientes).Body);

            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "M3/M3/procesarAccionLantelio/DEMO", "{\"idM3\":\"" + oPagada.IdM3 + "\",\"idProceso\":\"TicketVenta\",\"accion\":\"ORDER\"}").Status);
            Assert.Contains(oPagada.IdM3, goHost.Client.GetStringAsync("http://127.0.0.1:8153/erp/Orders").Result);
            Assert.Contains("No hay informaci", goHost.Call(HttpMethod.Post, "M3/M3/procesarAccionLantelio/DEMO", "{\"idM3\":\"NO" + Unico() + "\",\"idProceso\":\"TicketVenta\",\"accion\":\"PAYMENT\"}").Body);
        }
        // A customer's billing data saved by RFC is read back, a malformed RFC answers the
        // procedure's error, an invoiced process offers the issuer's CFDI uses; a customer's new
        // neighbourhood is mailed to the store (maildev).
        [Fact]
        public void DatosDeFacturacionYRegistroDeColonia()
        {
            string s = Unico(), sRfc = "PRUE" + new Random().Next(100000, 999999) + "AB1";
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "M3/M3Maestro/actualizarRFC/DEMO", "{\"RFC\":\"" + sRfc + "\",\"RegFiscal\":\"605\",\"CodArea\":\"44100\",\"RazonSocial\":\"Cliente " + s + "\"}").Status);
            Assert.Contains("Cliente " + s, goHost.Call(HttpMethod.Get, "M3/M3Maestro/getDatosFacturacionFromRFC/DEMO?RFC=" + sRfc).Body);
            Assert.Contains("no es valido", goHost.Call(HttpMethod.Post, "M3/M3Maestro/actualizarRFC/DEMO", "{\"RFC\":\"X1\",\"RegFiscal\":\"605\",\"CodArea\":\"44100\",\"RazonSocial\":\"X\"}").Body);
            Assert.Contains("Gastos en general", goHost.Call(HttpMethod.Get, "M3/M3Maestro/getCFDIsXProceso/DEMO?IdProceso=TicketVenta").Body);

            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "M3/M3Maestro/registrarColonia/DEMO", "{\"sColonia\":\"Colonia " + s + "\",\"sCodPostal\":\"53120\",\"sTelefono\":\"5551234567\",\"ndoc\":\"52000111\",\"sLinea1\":\"Av. Lomas 10\",\"sCodestado\":\"MEX\"}").Status);
            // Personas' registrarColonia mails the store as well.
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "Personas/Personas/registrarColonia/DEMO", "{\"sColonia\":\"Colonia P" + s + "\",\"sCodPostal\":\"53120\"}").Status);
            string sId = "", sIdP = "";
            for (int i = 0; i < 40 && (sId == "" || sIdP == ""); i++, System.Threading.Thread.Sleep(250))
                foreach (Match m in Regex.Matches(goHost.Client.GetStringAsync("http://127.0.0.1:1080/api/email").Result, @"""id"":""([^""]+)"",""time""[^{]*?""subject"":""Registro de Colonia"""))
                {
                    string sHtml = goHost.Client.GetAsync("http://127.0.0.1:1080/api/email/" + m.Groups[1].Value + "/html").Result.Content.ReadAsStringAsync().Result;
                    if (sHtml.Contains("Colonia " + s)) sId = m.Groups[1].Value;
                    if (sHtml.Contains("Colonia P" + s)) sIdP = m.Groups[1].Value;
                }
            Assert.NotEqual("", sId);
            Assert.NotEqual("", sIdP);
        }
        // A sale moves the location's consecutive on, so a till still at the old one is
        // behind (the code's error) and one at the new is not; a stock concept set on an item is
        // read back.
        [Fact]
        public void ConsecutivosEInventario()
        {
            Func<string> fCtivo = () => goHost.Call(HttpMethod.Get, "M3/M3/GetCtivoBYProceso/DEMO?idproceso=TicketVenta&ubicacion=2&hub=1").Body.Trim('"');
            string sAntes = fCtivo();
            Venta(Unico());
            string sDespues = fCtivo();
            Assert.NotEqual(sAntes, sDespues);
            Func<string, string> fValidar = sCtivo => goHost.Call(HttpMethod.Post, "M3/M3/ValidarCtivosVSLocal/DEMO/2/1", "{\"Ctivos\":{\"IdProceso\":\"TicketVenta\",\"Ctivo\":\"" + sCtivo + "\"}}").Body;
            Assert.Contains("CTIVO LOCAL ES MENOS", fValidar(sAntes));
            Assert.Contains("\"ERROR\":\"0\"", fValidar(sDespues));

            string sMinimo = new Random().Next(2, 99).ToString();
            goHost.Call(HttpMethod.Post, "M3/M3/M3_actualizarConceptoSIU/DEMO", "{\"SKU\":\"TAZ350\",\"Ubicacion\":\"2\",\"Concepto\":\"MINIMO\",\"Valor\":\"" + sMinimo + "\"}");
            Assert.Equal("\"" + sMinimo + "\"", goHost.Call(HttpMethod.Get, "M3/M3/GetConceptoM3SaldosItemUb/DEMO?ubicacion=2&sku=TAZ350&lote=1&concepto=MINIMO").Body);
        }

        // The price lists each location sells at and the company's holidays.
        [Fact]
        public void ConfiguracionDeListasYFestivos()
        {
            string sListas = goHost.Call(HttpMethod.Get, "M3/M3/GetConfigLP/DEMO").Body;
            Assert.Contains("Lista general", sListas);
            Assert.Contains("Lista outlet Norte", sListas);
            Assert.Matches("\"Descripcion\":\"Navidad\",\"Fecha\":\"[0-9]{4}-12-25\"", goHost.Call(HttpMethod.Get, "M3/M3/DiasFestivos/DEMO").Body);
        }
        // Opening Tienda Norte's till with its float is kept and pushed to CouchDB, an unknown
        // location answers the code's error; a report's printing setup is saved and read back; a
        // shipping form added through the generic table maintenance is found (by its name and its
        // number), a bad column name is the code's refusal, and adding it again is refused.
        [Fact]
        public void OperarCajaImpresionYTablas()
        {
            int iBase = new Random().Next(100, 99999);
            string sUsuario = ",\"UserLogued\":{\"UsuarioSistema\":{\"TDOC\":\"1\",\"NDOC\":\"1000000001\"}}}";
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "M3/M3Trx/CambioEstadoHub/DEMO", "{\"Ubicacion\":{\"IDUbicacion\":\"2\",\"M3HUBS\":[{\"IdHub\":\"1\",\"Estado\":1,\"Base\":" + iBase + "}]}" + sUsuario).Status);
            string sCouch = "";
            for (int i = 0; i < 20 && !sCouch.Contains("\"Base\":" + iBase); i++, System.Threading.Thread.Sleep(250))
                sCouch = goHost.Client.GetAsync("http://127.0.0.1:5984/ubicaciones_demo/2").Result.Content.ReadAsStringAsync().Result;
            Assert.Contains("\"Base\":" + iBase, sCouch);
            Assert.Contains("filas afectadas 0", goHost.Call(HttpMethod.Post, "M3/M3Trx/CambioEstadoHub/DEMO", "{\"Ubicacion\":{\"IDUbicacion\":\"99\",\"M3HUBS\":[{\"IdHub\":\"1\",\"Estado\":1,\"Base\":1}]}" + sUsuario).Body);

            goHost.Call(HttpMethod.Post, "M3/M3NotifController/guardarCambiosConfiguracionImpresion/DEMO", "{\"hub\":\"1\",\"ubicacion\":\"2\",\"notificacionesXHub\":[{\"IdRep\":\"2\",\"ConfImp\":\"{\\\"COPIAS\\\":" + iBase + "}\"}]}");
            Assert.Contains("COPIAS\\\":" + iBase, goHost.Call(HttpMethod.Get, "M3/M3NotifController/m3_get_notificacion_x_hub_object/DEMO?id_rep=2&id_ubicacion=2&id_hub=1").Body);

            string sAlta = "{\"Table\":\"M3FormasEnvio\",\"COLS\":{\"Columnas\":{\"NOTNULL\":[{\"field\":\"IdKatios\"},{\"field\":\"IdFormaEnvio\"}],\"NULL\":[{\"field\":\"Nombre\"},{\"field\":\"Costo\"}]}}," +
                "\"Data\":{\"Registros\":{\"Insert\":[{\"IdKatios\":\"DEMO\",\"IdFormaEnvio\":\"" + iBase + "\",\"Nombre\":\"Envio " + iBase + "\",\"Costo\":\"45\"}]}}}";
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "M3/CRUD/UpdateTableGeneric/DEMO", sAlta).Status);
            Assert.Contains("\"Costo\": \"45.00\"", goHost.Call(HttpMethod.Get, "M3/CRUD/GetDataByTable/DEMO/M3FormasEnvio?Filtros=" + Uri.EscapeDataString("{\"Filtros\":[{\"Parametro\":\"Nombre\",\"Valor\":\"Envio " + iBase + "\"},{\"Parametro\":\"IdFormaEnvio\",\"Valor\":\"" + iBase + "\"}]}")).Body.Replace("\\", ""));
            Assert.Equal((HttpStatusCode.BadRequest, "{\"Message\":\"Nombre de tabla o columna no valido\"}"), goHost.Call(HttpMethod.Get, "M3/CRUD/GetDataByTable/DEMO/M3FormasEnvio?Filtros=" + Uri.EscapeDataString("{\"Filtros\":[{\"Parametro\":\"Nombre;--\",\"Valor\":\"x\"}]}")));
            Assert.Contains("duplicate key", goHost.Call(HttpMethod.Post, "M3/CRUD/UpdateTableGeneric/DEMO", sAlta).Body);

            // Another company's shipping form of the same number keeps its name when the form is
            // renamed by its number alone.
            Func<string, string> fFormas = sEmpresa => goHost.Call(HttpMethod.Get, "M3/CRUD/GetDataByTable/" + sEmpresa + "/M3FormasEnvio?Filtros=" + Uri.EscapeDataString("{\"Filtros\":[{\"Parametro\":\"IdFormaEnvio\",\"Valor\":\"" + iBase + "\"}]}")).Body;
            goHost.Call(HttpMethod.Post, "M3/CRUD/UpdateTableGeneric/NIETO", sAlta.Replace("\"IdKatios\":\"DEMO\"", "\"IdKatios\":\"NIETO\""));
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "M3/CRUD/UpdateTableGeneric/DEMO", sAlta.Replace("{\"field\":\"IdKatios\"},", "").Replace("Insert", "Update").Replace("Envio " + iBase, "Envio D" + iBase)).Status);
            Assert.Contains("Envio D" + iBase, fFormas("DEMO"));
            Assert.Contains("Envio " + iBase, fFormas("NIETO"));
        }
        // The picking (SURT): a web order whose two items are each stocked at one store only
        // gets a picking process per store (TIENDA_MAY_CANTIDAD), each spooled under pathFTP.
        [Fact]
        public void PedidoWebSeSurteDeCadaTienda()
        {
            string s = Unico(), sItems = "", sGenerales = "";
            string[] aSku = { "SA" + s, "SB" + s };
            for (int i = 0; i < 2; i++)
            {
                sGenerales += (i > 0 ? "," : "") + "{\"SKU\":\"" + aSku[i] + "\",\"LOTE\":\"1\",\"SKP1\":\"SU" + s + "\",\"LoM3PrdLista\":{\"IDLISTA\":\"1\",\"SKU\":\"" + aSku[i] + "\",\"LOTE\":\"1\",\"PRECIO\":10,\"M3Presentaciones\":[]}}";
                sItems += (i > 0 ? "," : "") + "{\"IdProducto\":\"" + aSku[i] + "\",\"Lote\":\"1\",\"ID\":" + (i + 1) + ",\"M3DET\":[{\"NombreConcepto\":\"CANTIDAD\",\"Valor\":\"1\"}]}";
            }
            goHost.Call(HttpMethod.Post, "M3/M3Maestro/addProducto/DEMO", "{\"sTdocUsuario\":\"CC\",\"sNdocUsuario\":\"1\",\"oM3PrdGrp\":{\"SKP1\":\"SU" + s + "\",\"TIPO\":\"PRD\",\"NOMBRE\":\"Surtido " + s + "\",\"ESTADO\":true,\"LoM3PrdGeneral\":[" + sGenerales + "]}}");
            for (int i = 0; i < 2; i++)
                goHost.Call(HttpMethod.Post, "M3/M3/M3_actualizarConceptoSIU/DEMO", "{\"SKU\":\"" + aSku[i] + "\",\"Ubicacion\":\"" + (i + 1) + "\",\"Concepto\":\"CANTIDAD\",\"Valor\":\"5\"}");
            string sPedido = "\"TMIdProceso\":\"PedidoWeb\",\"Ubic1\":1,\"IDHub\":1,\"M3FTrabajo\":{\"IdUbic\":1,\"IdHub\":1,\"IdUbicPre\":-1,\"IdHubPre\":-1},\"TDoc\":\"CC\",\"NDoc\":\"52000111\",\"ValorNeto\":20,\"lM3PDinamicas\":[],\"lM3PEncFP\":[],\"M3ENC\":[" + sItems + "]";
            var oPedido = goHost.Call(HttpMethod.Post, "M3/M3/RegistroEventoM3/DEMO/1000000001/1", "{\"IdM3\":\"\",\"IDDiario\":\"\",\"EstadoDes\":\"Activo\",\"SubEstadoDes\":\"Pedido\"," + sPedido + "}");
            string sIdM3 = Valor(oPedido.Body, "IDM3");
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "M3/M3/RegistroEventoM3/DEMO/1000000001/1", "{\"IdM3\":\"" + sIdM3 + "\",\"IDDiario\":\"" + Valor(oPedido.Body, "IDDIARIO") +
                "\",\"EstadoAnt\":\"Activo\",\"SubEstadoAnt\":\"Pedido\",\"EstadoDes\":\"Activo\",\"SubEstadoDes\":\"Surtido\"," + sPedido + "}").Status);
            string[] aSpool = System.IO.Directory.GetFiles("/tmp/sistema/ftp", "MIGPROCESOSM3_*_" + sIdM3 + "_*.xml");
            Assert.Equal(2, aSpool.Length);
            Assert.Contains(aSku[1], string.Concat(Array.ConvertAll(aSpool, System.IO.File.ReadAllText)));
        }
        // The engine's other entries: a web order tells the staff through ServGenerales'
        // messaging (the push server gets it) and, seen, marks it read through its procedure
        // gateway; a till's offline ticket is replayed up to paid; a carrier's notice delivers it,
        // and one of a ticket only sold (no matrix row to Entregado) takes the steps of M3EstadosXPasos.
        [Fact]
        public void MotorPedidoWebOfflineYAvisoExterno()
        {
            string sPedido = "\"TMIdProceso\":\"PedidoWeb\",\"Ubic1\":1,\"IDHub\":1,\"M3FTrabajo\":{\"IdUbic\":1,\"IdHub\":1,\"IdUbicPre\":-1,\"IdHubPre\":-1},\"TDoc\":\"CC\",\"NDoc\":\"52000111\",\"ValorNeto\":120,\"lM3PDinamicas\":[],\"lM3PEncFP\":[]";
            var oPedido = goHost.Call(HttpMethod.Post, "M3/M3/RegistroEventoM3/DEMO/1000000001/1", "{\"IdM3\":\"\",\"IDDiario\":\"\",\"EstadoDes\":\"Activo\",\"SubEstadoDes\":\"Pedido\"," + sPedido +
                ",\"M3ENC\":[{\"IdProducto\":\"CAF250\",\"Lote\":\"1\",\"ID\":1,\"M3DET\":[{\"NombreConcepto\":\"CANTIDAD\",\"Valor\":\"1\"}]}]}");
            string sIdM3 = Valor(oPedido.Body, "IDM3");
            Assert.Contains("la orden " + sIdM3, goHost.Client.GetStringAsync("http://127.0.0.1:8101/notificaciones").Result);
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "M3/M3/RegistroEventoM3/DEMO/1000000001/1", "{\"IdM3\":\"" + sIdM3 + "\",\"IDDiario\":\"" + Valor(oPedido.Body, "IDDIARIO") +
                "\",\"EstadoAnt\":\"Activo\",\"SubEstadoAnt\":\"Pedido\",\"EstadoDes\":\"Activo\",\"SubEstadoDes\":\"Visto\"," + sPedido + ",\"M3ENC\":[]}").Status);

            string sCliente = Unico();
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "M3/M3/RegistroEventoM3OffLine/DEMO/1000000001/1", "[{\"IdM3\":\"\",\"IDDiario\":\"\",\"TipoTercero\":1,\"TDoc\":\"CC\",\"NDoc\":\"" + sCliente +
                "\",\"Ubic1\":2,\"ValorNeto\":160,\"EstadoDes\":\"Activo\",\"SubEstadoDes\":\"Pagado\",\"TMIdProceso\":\"TicketVenta\",\"IDHub\":1,\"M3FTrabajo\":{\"IdUbic\":2,\"IdHub\":1,\"IdUbicPre\":-1,\"IdHubPre\":-1}," + Taza +
                ",\"lM3PDinamicas\":[],\"lM3PEncFP\":[{\"ID\":1,\"IdTipoPago\":1,\"Descripcion\":\"Efectivo\",\"Valor\":\"160\",\"Estado\":\"OK\",\"M3PDinamByActividad\":[]}]}]").Status);
            string sProcesos = "";
            for (int i = 0; i < 40 && !sProcesos.Contains("\"SubEstadoDes\":\"Pagado\""); i++, System.Threading.Thread.Sleep(250))
                sProcesos = goHost.Call(HttpMethod.Get, "M3/ProcesosM3/M3GetProcesoByPersona/DEMO?tdoc=CC&ndoc=" + sCliente).Body;
            string sTicket = Valor(sProcesos, "IdM3");
            Assert.Contains(sTicket, goHost.Call(HttpMethod.Get, "M3/ProcesosM3/M3GetProcesosOffLine/DEMO?FechaI=" + DateTime.Today.ToString("yyyy-MM-dd") + "&FechaF=" + DateTime.Today.ToString("yyyy-MM-dd")).Body);

            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "M3/M3/cambioDeEstadoExterno/DEMO/M3EXT", "{\"guias\":[{\"referencia\":\"" + sTicket + "\"}]}").Status);
            Assert.Contains("\"SubEstadoDes\":\"Entregado\"", goHost.Call(HttpMethod.Get, "M3/M3/getProceso/DEMO/TicketVenta/" + sTicket).Body);
            string sVendido = Venta(Unico()).IdM3;
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "M3/M3/cambioDeEstadoExterno/DEMO/M3EXTCE", "{\"guias\":[{\"referencia\":\"" + sVendido + "\"}]}").Status);
            Assert.Contains("\"SubEstadoDes\":\"Entregado\"", goHost.Call(HttpMethod.Get, "M3/M3/getProceso/DEMO/TicketVenta/" + sVendido).Body);
        }
    }
}
