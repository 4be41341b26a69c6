using System;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using Xunit;

namespace Host.Tests
{
    /// <summary>Prestamos' jobs through the running app, for the demo company.</summary>
    [Collection("Host")]
    public class PrestamosTests
    {
        private readonly HostFixture goHost;

        public PrestamosTests(HostFixture oHost) { goHost = oHost; }

        // The usury rate in force today comes from the Usura table.
        [Fact]
        public void UsuraActualReadsTheRateInForce()
        {
            var oAnswer = goHost.Call(HttpMethod.Get, "Prestamos/PRSTMS/getUsuraActual/DEMO");

            Assert.Equal(HttpStatusCode.OK, oAnswer.Status);
            Assert.Equal("\"3.23\"", oAnswer.Body);
        }

        // A product's documents for one form, and its disbursement filter, from ProductosxFondo.
        [Fact]
        public void ProductConfigurationIsReadFromTheProduct()
        {
            var oDocs = goHost.Call(HttpMethod.Get, "Prestamos/PRSTMS/getDocumentosxProducto?idkatios=DEMO&producto=LIBRANZA&forma=WEB");
            var oFiltro = goHost.Call(HttpMethod.Get, "Prestamos/PRSTMS/getFiltroXMLCC/DEMO/LIBRANZA");

            Assert.Contains("DESPRENDIBLE", oDocs.Body);
            Assert.DoesNotContain("PAGARE", oDocs.Body);
            Assert.Contains("AHORROS", oFiltro.Body);
        }

        // The simulation computes the instalment and the total interest from the caller's
        // capital, rate and term, with the product's instalment concepts.
        [Fact]
        public void SimulationComputesTheInstalmentFromTheInput()
        {
            var oAnswer = goHost.Call(HttpMethod.Post, "Prestamos/PRSTMS/prestamo_simulacion/sIdKatios/sUsuarioActivo?sIdKatios=DEMO&sUsuarioActivo=1-900",
                "{\"IdKatios\":\"DEMO\",\"Producto\":\"LIBRANZA\",\"IdTipoPrestamo\":\"FIJA\",\"CapitalSolicitado\":2000000,\"CapitalInicial\":2000000,\"Interes\":2,\"Plazo\":12,\"TDoc\":\"1\",\"NDoc\":\"77\",\"FechaCreacion\":\"2026-12-15T00:00:00\",\"FechaInicial\":\"2027-01-15T00:00:00\",\"PrestamosCargos\":[]}");

            Assert.Equal(HttpStatusCode.OK, oAnswer.Status);
            Assert.Contains("\\\"VCuotaCorriente\\\": \\\"189119\\\"", oAnswer.Body);
            Assert.Contains("\\\"InteresesT\\\": \\\"269428\\\"", oAnswer.Body);
            // The company and the user may also come as the route's segments.
            Assert.Contains("\\\"VCuotaCorriente\\\": \\\"189119\\\"", goHost.Call(HttpMethod.Post, "Prestamos/PRSTMS/prestamo_simulacion/DEMO/1-900",
                "{\"IdKatios\":\"DEMO\",\"Producto\":\"LIBRANZA\",\"IdTipoPrestamo\":\"FIJA\",\"CapitalSolicitado\":2000000,\"CapitalInicial\":2000000,\"Interes\":2,\"Plazo\":12,\"TDoc\":\"1\",\"NDoc\":\"77\",\"FechaCreacion\":\"2026-12-15T00:00:00\",\"FechaInicial\":\"2027-01-15T00:00:00\",\"PrestamosCargos\":[]}").Body);
        }

        // Creates a loan for a demo debtor through prestamo_add and answers its id.
        private string CrearPrestamo(int iCapital)
        {
            var oAnswer = goHost.Call(HttpMethod.Post, "Prestamos/PRSTMS/prestamo_add/DEMO/1-80000001/ADD",
                "{\"oSol\":{},\"oPrestamo\":{\"IdKatios\":\"DEMO\",\"Producto\":\"LIBRANZA\",\"IdTipoPrestamo\":\"FIJA\",\"CapitalSolicitado\":" + iCapital
                + ",\"CapitalInicial\":" + iCapital + ",\"Interes\":2,\"Plazo\":12,\"TDoc\":\"1\",\"NDoc\":\"1030405060\",\"Descripcion\":\"Prueba\",\"Solicitud\":\"\",\"PrestamosCargos\":[]},"
                + "\"sAdicionales\":\"null\",\"sFechas\":\"{\\\"FechaCreacion\\\":\\\"2026/12/15\\\",\\\"FechaInicial\\\":\\\"2027/01/15\\\"}\",\"sGrupoADC\":\"\",\"sSolidarios\":\"[]\"}");
            Assert.Contains("\\\"ERROR\\\": \\\"00000\\\"", oAnswer.Body);
            return Regex.Match(oAnswer.Body, "IDPRESTAMO\\\\\": \\\\\"(\\d+)").Groups[1].Value;
        }

        // The loan is written with the caller's conditions and read back (get_OPrestamoXML).
        [Fact]
        public void LoanIsCreatedAndReadBack()
        {
            int iCapital = new Random().Next(100, 999) * 10000;
            string sId = CrearPrestamo(iCapital);

            var oLoan = goHost.Call(HttpMethod.Get, "Prestamos/PRSTMS/get_OPrestamoXML/DEMO/" + sId);

            Assert.Contains("\\\"CapitalSolicitado\\\": \\\"" + iCapital + "\\\"", oLoan.Body);
            Assert.Contains("1030405060", oLoan.Body);
        }

        // The created loan's schedule, its 12 instalments computed from its conditions.
        [Fact]
        public void LoanScheduleHasTheInstalmentsOfItsTerm()
        {
            string sId = CrearPrestamo(1200000);

            var oPlan = goHost.Call(HttpMethod.Get, "Prestamos/PRSTMS/get_Amortizacion/DEMO/" + sId);

            Assert.Contains("\\\"NoCuota\\\": \\\"12\\\"", oPlan.Body);
            Assert.Contains("\\\"CuotaCorriente\\\": \\\"113472\\\"", oPlan.Body);
        }

        // Disburses the whole of a loan from the demo bank account 1002; answers the route's reply.
        private string Desembolsar(string sId, int iValor)
        {
            return goHost.Call(HttpMethod.Post, "Prestamos/PRSTMS/Desembolsar/DEMO", "{\"IdKatios\":\"DEMO\",\"IdPrestamo\":\"" + sId
                + "\",\"IdCuentaOrigen\":\"1002\",\"UsuarioActivo\":\"1-80000001\",\"FechaDesembolso\":\"2026-12-15\",\"CtivoCredito\":\"1\","
                + "\"IntruccionGiro\":{\"IdGiroDetalle\":\"1\",\"Valor\":" + iValor + ",\"Canal\":\"TRANSFERENCIA\",\"DescripcionInstruccion\":\"Desembolso\",\"TDoc\":\"1\"}}").Body;
        }

        // A web payment of a loan's instalment into the demo bank account 1002.
        private static string Pago(string sId, int iValor)
        {
            return "{\"IdPrestamo\":\"" + sId + "\",\"Referencia\":\"WEB-" + sId + "\",\"FechaPago\":\"2027-01-15T00:00:00\",\"ValorPago\":" + iValor
                + ",\"oCuentas\":[{\"Idcuenta\":\"1002\",\"Valor\":" + iValor + "}],\"TDocUsuarioActivo\":\"1\",\"IdUsuarioActivo\":\"80000001\"}";
        }

        // The loan's JSON (a JSON string of the XML) without its escapes and spaces.
        private string Leer(string sRuta)
        {
            return goHost.Call(HttpMethod.Get, sRuta).Body.Replace("\\n", "").Replace("\\\"", "\"").Replace(" ", "");
        }

        // The loan created is disbursed whole, so its balance is the capital given and it is active;
        // LIBRANZA disburses with a portfolio sale, MICROCREDITO does not; an unknown loan answers ERROR.
        [Fact]
        public void LoanIsDisbursedAndOwesTheCapitalGiven()
        {
            string sId = CrearPrestamo(1300000);

            Assert.Equal("\"0K\"", Desembolsar(sId, 1300000));
            string sLoan = Leer("Prestamos/PRSTMS/get_OPrestamoXML/DEMO/" + sId);

            Assert.Contains("\"SaldoDesembolsado\":\"1300000.00\"", sLoan);
            Assert.Contains("\"IdEstado\":\"ACTIVO\"", sLoan);
            Assert.Equal("\"true\"", goHost.Call(HttpMethod.Get, "Prestamos/PRSTMS/DesembolsoconVenta/DEMO/LIBRANZA").Body);
            Assert.Equal("\"false\"", goHost.Call(HttpMethod.Get, "Prestamos/PRSTMS/DesembolsoconVenta/DEMO/MICROCREDITO").Body);
            Assert.Equal("\"ERROR\"", Desembolsar("999999", 1000));
        }

        // An instalment paid on the web is applied to the loan's first instalment (its interest,
        // then its capital) and journal, and what exceeds it is owed back to the debtor (a payable, CXPSF);
        // a loan not yet disbursed answers the code's error.
        [Fact]
        public void WebPaymentPaysTheFirstInstalment()
        {
            string sId = CrearPrestamo(1200000);
            Desembolsar(sId, 1200000);

            var oPago = goHost.Call(HttpMethod.Post, "Prestamos/PAGOS/procesarPagoWeb/DEMO", Pago(sId, 113480));
            string sPlan = Leer("Prestamos/PRSTMS/get_Amortizacion/DEMO/" + sId);
            string sLoan = Leer("Prestamos/PRSTMS/get_OPrestamoXML/DEMO/" + sId);
            var oSinDesembolso = goHost.Call(HttpMethod.Post, "Prestamos/PAGOS/procesarPagoWeb/DEMO", Pago(CrearPrestamo(1200000), 113471));

            Assert.Equal(HttpStatusCode.OK, oPago.Status);
            Assert.Contains("{\"Estado\":\"2\",\"NoCuota\":\"1\"", sPlan);
            Assert.Contains("\"NombreCuenta\":\"IPAGADO\",\"Debito\":\"24000.00\"", sPlan);
            Assert.Contains("\"NombreCuenta\":\"KPAGADO\",\"Debito\":\"89471.00\"", sPlan);
            Assert.Contains("\"SaldoAFavor\":\"9\"", sLoan);
            Assert.Contains("{\"NOMBRE\":\"CXPSF\",\"SIGLA\":\"CXPSF\",\"SC\":\"0.00\",\"PAGADO\":\"9.00\"", sLoan);
            Assert.Equal(HttpStatusCode.BadRequest, oSinDesembolso.Status);
            Assert.Contains("Error actualizando la base de datos", oSinDesembolso.Body);
        }

        // The engine's reversal of a journal entry (ServGenerales' journal, procesarReversoXIDDiario): the
        // web payment reversed gives the loan back its capital and its first instalment unpaid, and the
        // reversal's posting header, read through the journal, takes back from the bank account what the
        // payment put in; a reversal is not reversed again (the code's "ya reversada").
        [Fact]
        public void ReversedPaymentGivesTheLoanItsBalanceBack()
        {
            string sId = CrearPrestamo(1200000);
            Desembolsar(sId, 1200000);
            goHost.Call(HttpMethod.Post, "Prestamos/PAGOS/procesarPagoWeb/DEMO", Pago(sId, 113471));
            string sDiario = Regex.Match(Leer("Prestamos/PRSTMS/get_Amortizacion/DEMO/" + sId), "\"IdDiario\":\"(\\d+)\",\"IdTrx\":\"0810\"").Groups[1].Value;

            var oReverso = goHost.Call(HttpMethod.Post, "ServGenerales/Diario/reversarDiariobyIdDiario/DEMO", "{\"idDiario\":\"" + sDiario + "\",\"uActivo\":\"1-80000001\"}");
            string sLoan = Leer("Prestamos/PRSTMS/get_OPrestamoXML/DEMO/" + sId);
            string sRV = Regex.Match(oReverso.Body, "IdDiario\\W+(\\d+)").Groups[1].Value;
            string sEnc = Regex.Match(Leer("ServGenerales/Diario/getDiarioEnc/DEMO/" + sRV + "/1"), "\"CONTAENC\",\"IdEncabezado\":\"(\\d+)").Groups[1].Value;
            string sLineas = Leer("ServGenerales/Diario/getEncDetalle/DEMO/" + sRV + "/" + sEnc + "/1");
            var oOtraVez = goHost.Call(HttpMethod.Post, "ServGenerales/Diario/reversarDiariobyIdDiario/DEMO", "{\"idDiario\":\"" + sRV + "\",\"uActivo\":\"1-80000001\"}");

            Assert.Equal(HttpStatusCode.OK, oReverso.Status);
            Assert.Contains("\"Cpagadas\":\"0\"", sLoan);
            Assert.Contains("\"SaldoCapital\":\"1200000\"", sLoan);
            Assert.Contains("\"Referencia\":\"RV", sLineas);
            Assert.Contains("\"IdCuenta\":\"1002\",\"NombreCuenta\":\"BancoDemoAhorros\",\"CuentaContable\":\"111005\",\"Debito\":\"0.00\",\"Credito\":\"113471.00\"", sLineas);
            Assert.Equal(HttpStatusCode.BadRequest, oOtraVez.Status);
        }

        // The payments of several loans are applied in one transaction.
        [Fact]
        public void WebPaymentsOfSeveralLoansAreAppliedTogether()
        {
            string sUno = CrearPrestamo(1200000), sDos = CrearPrestamo(1200000);
            Desembolsar(sUno, 1200000);
            Desembolsar(sDos, 1200000);

            var oPagos = goHost.Call(HttpMethod.Post, "Prestamos/PAGOS/procesarNPagosWeb/DEMO", "[" + Pago(sUno, 113471) + "," + Pago(sDos, 113471) + "]");

            Assert.Equal(HttpStatusCode.OK, oPagos.Status);
            Assert.Contains("\"Cpagadas\":\"1\"", Leer("Prestamos/PRSTMS/get_OPrestamoXML/DEMO/" + sUno));
            Assert.Contains("\"Cpagadas\":\"1\"", Leer("Prestamos/PRSTMS/get_OPrestamoXML/DEMO/" + sDos));
        }

        // The variable schedule of the caller's capital, rate and term from its first date.
        [Fact]
        public void VariableScheduleIsComputedFromTheConditions()
        {
            string sPlan = goHost.Call(HttpMethod.Post, "Prestamos/PRSTMS/calcularAmortizacionVar", "{\"oPrstms\":{\"IdKatios\":\"DEMO\",\"Producto\":\"LIBRANZA\","
                + "\"CapitalInicial\":600000,\"CapitalSolicitado\":600000,\"Interes\":2,\"Plazo\":3},\"sFechas\":\"{\\\"FECHAS\\\":{\\\"FechaInicial\\\":\\\"2027-01-15\\\"}}\"}").Body;

            Assert.Contains("\"ValorCuotaCorriente\":208053.0", sPlan);
            Assert.Contains("{\"NoCuota\":3,\"FechaVencimiento\":\"2027/04/15\",\"conceptos\":[{\"concepto\":\"Capital\",\"valor\":\"203974\"}", sPlan);
        }

        // A loan with an instalment paid is given new conditions: its balance is planned again
        // over the new term from the new date, after the paid instalment; an unknown loan is refused.
        [Fact]
        public void ChangedConditionsPlanTheBalanceAgain()
        {
            string sId = CrearPrestamo(1200000);
            Desembolsar(sId, 1200000);
            goHost.Call(HttpMethod.Post, "Prestamos/PAGOS/procesarPagoWeb/DEMO", Pago(sId, 113471));

            var oCambio = goHost.Call(HttpMethod.Post, "Prestamos/PRSTMS/cambioCondicionesAmortVarible/DEMO/" + sId, "{\"Plazo\":6,\"Fecha\":\"2027-02-15\"}");
            var oDesconocido = goHost.Call(HttpMethod.Post, "Prestamos/PRSTMS/cambioCondicionesAmortVarible/DEMO/999999", "{\"Plazo\":6}");

            Assert.Contains("\"ValorCuotaCorriente\":198258.0", oCambio.Body);
            Assert.Contains("{\"NoCuota\":2,\"FechaVencimiento\":\"2027/03/15\",\"conceptos\":[{\"concepto\":\"Capital\",\"valor\":\"176047\"}", oCambio.Body);
            Assert.Contains("\"Plazo\":\"7\"", Leer("Prestamos/PRSTMS/get_OPrestamoXML/DEMO/" + sId));
            Assert.Equal(HttpStatusCode.BadRequest, oDesconocido.Status);
        }

        // The loan's state and substate change as asked, read back with the loan.
        [Fact]
        public void LoanStateChangesAsAsked()
        {
            string sId = CrearPrestamo(1400000);

            goHost.Call(HttpMethod.Post, "Prestamos/PRSTMS/cambioEstadoCredito", "{\"idKatios\":\"DEMO\",\"idPrestamo\":\"" + sId
                + "\",\"tDocUActivo\":\"1\",\"nDocUActivo\":\"80000001\",\"CONSECUTIVO\":\"1\",\"ESTADO\":\"VIGENTE\",\"SUBESTADO\":\"APROBADO\"}");
            var oLoan = goHost.Call(HttpMethod.Get, "Prestamos/PRSTMS/get_OPrestamoXML/DEMO/" + sId);

            Assert.Contains("\\\"IdEstado\\\": \\\"VIGENTE\\\"", oLoan.Body);
            Assert.Contains("\\\"SubEstadoPR\\\": \\\"APROBADO\\\"", oLoan.Body);
        }

        // The debtor's home lists the loan just created, with its totals and its journal entry.
        [Fact]
        public void HomeDashboardsShowTheDebtorsLoans()
        {
            string sId = CrearPrestamo(1500000);

            var oHome = goHost.Call(HttpMethod.Get, "Prestamos/PRSTMS/Prestamo_GetHomePrstmsP1/DEMO/1030405060/1/Prueba");
            var oSaldos = goHost.Call(HttpMethod.Get, "Prestamos/PRSTMS/Prestamo_getEncabezadoHomeP1/DEMO/1030405060/1/Prueba");
            var oEventos = goHost.Call(HttpMethod.Get, "Prestamos/PRSTMS/Prestamo_getEventosHomeP1/DEMO/1030405060/1/Prueba");

            Assert.Contains("\\\"IdPrestamo\\\": \\\"" + sId + "\\\"", oHome.Body);
            Assert.Contains("\\\"SubEstado\\\": \\\"CREADO\\\"", oHome.Body);
            Assert.Matches("Prestamos\\\\\":\\\\\"[1-9]", oSaldos.Body);
            Assert.Contains("\\\"IdPrestamo\\\":\\\"" + sId + "\\\"", oEventos.Body);
        }

        // A loan's payment references come from its product; an unknown loan answers the code's error.
        [Fact]
        public void PaymentReferencesComeFromTheLoansProduct()
        {
            string sId = CrearPrestamo(1100000);

            var oRefs = goHost.Call(HttpMethod.Get, "Prestamos/PAGOS/getReferenciasPago/DEMO/" + sId);
            var oNone = goHost.Call(HttpMethod.Get, "Prestamos/PAGOS/getReferenciasPago/DEMO/999999");

            Assert.Contains("7701234", oRefs.Body);
            Assert.Contains("10004", oNone.Body);
        }

        // Registers an application for a demo debtor with a disbursement instruction; answers its id.
        private string CrearSolicitud(string sPalabra)
        {
            var oAnswer = goHost.Call(HttpMethod.Post, "Prestamos/SOLICITUD/adicionarSolicitud/DEMO/1-80000001/ADD",
                "{\"oSol\":{\"TDoc\":\"1\",\"NDoc\":\"1030405060\",\"Descripcion\":\"" + sPalabra + " {ctivo}\",\"Comercial\":\"1-80000001\",\"OFCodigo\":\"0\",\"Producto\":\"LIBRANZA\",\"Valor\":2000000,\"Plazo\":24,\"Interes\":2,\"PGCodigo\":\"\",\"KAsociada\":\"\"},"
                + "\"sAdicionales\":\"[]\",\"sSolidarios\":\"[]\",\"sGrupoADC\":\"\",\"olCargos\":[],\"oInstruccionGiro\":[{\"IdGiroDetalle\":\"1\",\"Valor\":2000000,\"Canal\":\"TRANSFERENCIA\"}]}");
            Assert.Contains("\\\"ERROR\\\": \\\"0\\\"", oAnswer.Body);
            return Regex.Match(oAnswer.Body, "Dato2\\\\\": \\\\\"(\\d+)").Groups[1].Value;
        }

        // An application is registered in its first state, read whole and found by a word.
        [Fact]
        public void ApplicationIsRegisteredReadAndFound()
        {
            string sPalabra = "Sol" + Guid.NewGuid().ToString("N").Substring(0, 8);
            string sId = CrearSolicitud(sPalabra);

            var oSol = goHost.Call(HttpMethod.Get, "Prestamos/SOLICITUD/getSolicitud/DEMO/1-80000001/" + sId);
            var oFind = goHost.Call(HttpMethod.Get, "Prestamos/SOLICITUD/FindSolicitud/DEMO/" + sPalabra);
            var oLoan = goHost.Call(HttpMethod.Get, "Prestamos/SOLICITUD/TienePrestamoSolicitud/DEMO/" + sId);

            Assert.Contains("\\\"Estado\\\": \\\"RADICADA\\\"", oSol.Body);
            Assert.Contains(sPalabra, oSol.Body);
            Assert.Contains("\\\"IdSolicitud\\\":\\\"" + sId + "\\\"", oFind.Body);
            Assert.Equal("\"\"", oLoan.Body);
        }

        // GARRIREX's loans are queued as an import process with the caller's data, and an
        // application's capture form writes its owner, co-debtors and captures; an unknown one answers
        // the procedure's error.
        [Fact]
        public void GarrirexLoansAreQueuedAndTheirCapturesEdited()
        {
            string sDoc = new Random().Next(10000000, 99999999).ToString();
            string sProceso = goHost.Call(HttpMethod.Post, "Prestamos/PRSTMS/add_PrestamosGARRIREX", "{\"idKatios\":\"DEMO\",\"tDocUActivo\":\"1\",\"nDocUActivo\":\"80000001\","
                + "\"oCreditos\":\"{\\\"CREDITO\\\":{\\\"NDoc\\\":\\\"" + sDoc + "\\\",\\\"Valor\\\":\\\"500000\\\"}}\"}").Body.Trim('"');
            string sSol = CrearSolicitud("Garrirex");
            string Captura(string sId) => "{\"ENCABEZADO\":{\"Ctivo\":\"" + sId + "\",\"SOLIDARIOS\":{\"Row\":[{\"TDoc\":\"1\",\"NDoc\":\"1020304050\",\"Tipo\":\"PROPIETARIO\",\"Nombre\":\"Ana\"},"
                + "{\"TDoc\":\"1\",\"NDoc\":\"" + sDoc + "\",\"Tipo\":\"CODEUDOR\",\"Nombre\":\"Luis\"}]}},\"ADICIONALESGRUPO\":[{\"ADICIONALES\":{"
                + "\"ESTRUCTURA\":[{\"ID\":\"1\",\"EST1\":{\"DATA\":[{\"Item\":\"1\",\"Nombre\":\"Luis\",\"Parentesco\":\"Hermano\"}]}}],"
                + "\"GRUPO\":{\"ADCN\":[{\"codigo\":\"EMPRESA\",\"TIPO\":\"TXT\",\"descripcion\":\"Empresa\",\"Valor\":\"Acme\"}]}}}]}";

            var oCaptura = goHost.Call(HttpMethod.Post, "Prestamos/PRSTMS/modificar_cap_garrirex/DEMO", Captura(sSol));
            string sLeida = Leer("Prestamos/SOLICITUD/getSolicitud/DEMO/1-80000001/" + sSol);
            var oDesconocida = goHost.Call(HttpMethod.Post, "Prestamos/PRSTMS/modificar_cap_garrirex/DEMO", Captura("999999"));

            Assert.Contains("<NDoc>" + sDoc + "</NDoc>", goHost.Call(HttpMethod.Get, "ServGenerales/ProcesosEA/getProcesosEAbyId/DEMO/" + sProceso + "/1").Body);
            Assert.Equal(HttpStatusCode.OK, oCaptura.Status);
            Assert.Contains("\"NDoc\":\"1020304050\"", sLeida);
            Assert.Contains("<Documento>" + sDoc + "</Documento>", sLeida);
            Assert.Contains("{\"IdCaptura\":\"EST_1_1\",\"ValorVCD\":\"Hermano\",\"DescripcionVCD\":\"Parentesco\"}", sLeida);
            Assert.Contains("La solicitud 999999 no existe", oDesconocida.Body);
        }

        // The credit desk and the applicant get their mails (through the notification engine
        // to the SMTP server, maildev) and the applicant's mobile the verification code by SMS.
        [Fact]
        public void ApplicationMailsReachTheDeskAndTheApplicant()
        {
            string sValor = new Random().Next(1000, 9999) + "000", sCelular = "31" + new Random().Next(10000000, 99999999);
            var oEnvio = goHost.Call(HttpMethod.Post, "Prestamos/SOLICITUD/enviar_correos_solicitud_credito/DEMO", "{\"Solicitud\":\"{\\\"Producto\\\":\\\"LIBRANZA\\\",\\\"Valor\\\":\\\""
                + sValor + "\\\",\\\"Plazo\\\":\\\"24\\\"}\",\"Persona\":\"{\\\"TipoDoc\\\":\\\"1\\\",\\\"NoDoc\\\":\\\"1030405060\\\",\\\"Nombres\\\":\\\"Carlos\\\","
                + "\\\"Email\\\":\\\"c" + sValor + "@cliente.example\\\",\\\"Celular\\\":\\\"" + sCelular + "\\\"}\"}");

            string sCorreos = "", sSms = "";
            for (int i = 0; i < 30 && !(sCorreos.Contains("c" + sValor + "@cliente.example") && sSms.Contains(sCelular)); i++, System.Threading.Thread.Sleep(500))
            {
                sCorreos = goHost.Client.GetStringAsync("http://127.0.0.1:1080/api/email").Result;
                sSms = goHost.Client.GetStringAsync("http://127.0.0.1:8131/messages?telefono=" + sCelular).Result;
            }

            Assert.Equal(HttpStatusCode.OK, oEnvio.Status);
            Assert.Contains("Producto LIBRANZA, valor " + sValor, sCorreos);
            Assert.Contains("recibimos tu solicitud de credito por", sCorreos);
            Assert.Contains("Codigo de verificacion de solicitud de credito", sSms);
        }

        // The disbursement instruction registered with the application is read by the application.
        [Fact]
        public void DisbursementInstructionIsReadByItsApplication()
        {
            string sId = CrearSolicitud("Giro");

            var oGiro = goHost.Call(HttpMethod.Get, "Prestamos/PRSTMS/getInstruccionGirobySolicitud/DEMO/" + sId + "/SOLICITUD");

            Assert.Contains("\\\"IdEntidad\\\":\\\"" + sId + "\\\"", oGiro.Body);
            Assert.Contains("TRANSFERENCIA", oGiro.Body);
        }

        // A loan for a debtor who is not registered answers the code's own error.
        [Fact]
        public void LoanForAnUnknownDebtorAnswersTheCodesError()
        {
            var oAnswer = goHost.Call(HttpMethod.Post, "Prestamos/PRSTMS/prestamo_add/DEMO/1-900/ADD",
                "{\"oSol\":{},\"oPrestamo\":{\"IdKatios\":\"DEMO\",\"Producto\":\"LIBRANZA\",\"IdTipoPrestamo\":\"FIJA\",\"CapitalInicial\":1000000,\"Interes\":2,\"Plazo\":12,\"TDoc\":\"1\",\"NDoc\":\"99999999\",\"Solicitud\":\"\",\"PrestamosCargos\":[]},"
                + "\"sAdicionales\":\"null\",\"sFechas\":\"{}\",\"sGrupoADC\":\"\",\"sSolidarios\":\"[]\"}");

            Assert.Contains("El deudor registrado, est", oAnswer.Body);
        }

        // A user's simulator configuration is written with its details and read back by e-mail.
        [Fact]
        public void SimulatorConfigurationIsSavedAndReadByMail()
        {
            string sMail = "sim" + Guid.NewGuid().ToString("N").Substring(0, 8) + "@demo.co";
            var oUser = goHost.Call(HttpMethod.Get, "Prestamos/simulador/GetConfiguracionesByCorreo?mail=" + sMail);
            string sId = System.Text.RegularExpressions.Regex.Match(oUser.Body, "\"ID\":(\\d+)").Groups[1].Value;

            var oNew = goHost.Call(HttpMethod.Post, "Prestamos/simulador/PostEncabezadoConfiguracion",
                "{\"idUsuario\":" + sId + ",\"descripcion\":\"Libranza 36\",\"SimDetConfiguraciones\":[{\"nValor\":36,\"maxValor\":72,\"minValor\":6,\"stepValor\":6,\"sigla\":\"PLAZO\",\"nPrec\":0,\"metodologia\":\"FIJA\",\"valorCargo\":0,\"descripcion\":\"Plazo\",\"bActivo\":true}]}");
            var oRead = goHost.Call(HttpMethod.Get, "Prestamos/simulador/GetConfiguracionesByCorreo?mail=" + sMail);

            Assert.Equal(HttpStatusCode.OK, oNew.Status);
            Assert.Contains("Libranza 36", oRead.Body);
            Assert.Contains("\"sigla\":\"PLAZO\"", oRead.Body);
        }
    }
}
