Imports System.IO
Imports RenveRex
Imports PrisaDex

' The loan engine over the demo company's database (the SQL Server stand-in that test.sh starts),
' also its administrative charges, the loan's documents (TraerPlanXML, the simulation's), the
' favourable-balance postings (CXP/CXC), the sale of its titles to a funder and a payment's reversal.
Public Class PrestamoMotorTests

    Private Shared ReadOnly gsConexion As String = New FRNKatios("DEMO").getEmpresaBDat()

    Shared Sub New()
        ConservarAppSettings()
    End Sub

    ' A LIBRANZA loan of 1,200,000 at 2% in 12 instalments made by the engine (prestamos_add) and
    ' disbursed whole from the bank account 1002 when asked; answers its id. (Also the cash desk's and
    ' the migration's loan, CajaTests and ProcesosTests.)
    Friend Shared Function PrestamoDesembolsado(Optional ByVal bDesembolsar As Boolean = True, Optional ByVal sCtivo As String = "0") As String
        Dim p As New PRSTSM() : p.CapitalInicial = 1200000 : p.Interes = 2 : p.Plazo = 12 : p.TDoc = "1" : p.NDoc = "1030405060" : p.Descripcion = "Prueba"
        p.IdLorrinix = "DEMO" : p.Producto = "LIBRANZA" : p.IdTipoPrestamo = "FIJA" : p.CapitalSolicitado = 1200000 : p.FechaCreacion = #12/15/2026# : p.FechaInicial = #1/15/2027#
        Dim oPrestamo As New PRSTSM("DEMO", "1", "80000001", "", p.TraerPlanXML(False).OuterXml, False)
        oPrestamo.CrearCuenta = 1 : oPrestamo.IdPrestamo = "0" : oPrestamo.Ctivo = CDec(sCtivo)
        Assert.Equal("00000", New FRNKatios("DEMO").prestamos_add(oPrestamo, 0).SelectSingleNode("//ERROR").InnerText)
        Dim sGiro As String = "<RESPUESTA IDCUENTA=""1002"" TIPO_COMPROBANTE=""PRESTAMO""><CUENTA CANAL=""TRANSFERENCIA"" MEMO=""Desembolso"" VALOR=""1200000"" " &
            "IDCUENTADDESEMBOLSODESTINO=""1002"" VALORPENDIENTE=""0"" TOTALRETANQUEOS=""0"" DII=""0""/></RESPUESTA>"
        If bDesembolsar Then Call New FRNKatios("DEMO").prestamos_Desembolso("1", "80000001", "", oPrestamo.IdPrestamo, 1200000, #12/15/2026#, "Desembolso", sXMLGiro:=sGiro, dFechaInicial:=#12/15/2026#)
        Return oPrestamo.IdPrestamo
    End Function

    ' The payment of an instalment of 113,471 (or of sValor) on 2027/01/15 into the bank account 1002.
    Private Shared Function Pagar(ByVal sId As String, ByVal oCmd As SqlClient.SqlCommand, ByRef lError As Long, Optional ByVal sValor As String = "113471") As XmlDocument
        Dim xPrestamo = New FRNKatios("DEMO").get_OPrestamoXML(sId, "", "1", False, "", True)
        Return New FRNKatios("DEMO").procesarPagoTrx("1", "80000001", "", xPrestamo.OuterXml, "<PARAMETROS><ATRIBUTO ID='VLR'>" & sValor & "</ATRIBUTO>" &
            "<ATRIBUTO ID='FPG'>2027/01/15</ATRIBUTO><ATRIBUTO ID='REF'>CAJA</ATRIBUTO><ATRIBUTO ID='APLContabilidad'>1</ATRIBUTO></PARAMETROS>",
            oCmd, lError, False, "", "", "", "1002", False)
    End Function

    ' The LIBRANZA loan of 1,200,000 at 2% in 12 instalments, not yet stored.
    Private Shared Function Plan() As PRSTSM
        Dim p As New PRSTSM() : p.CapitalInicial = 1200000 : p.Interes = 2 : p.Plazo = 12 : p.TDoc = "1" : p.NDoc = "1030405060" : p.Descripcion = "Prueba"
        p.IdLorrinix = "DEMO" : p.Producto = "LIBRANZA" : p.IdTipoPrestamo = "FIJA" : p.CapitalSolicitado = 1200000 : p.FechaCreacion = #12/15/2026# : p.FechaInicial = #1/15/2027#
        Return p
    End Function

    ' That loan built by the engine from its document with the administrative charges sAdms and
    ' iDias days of incorporation.
    Private Shared Function ConCargos(ByVal sAdms As String, Optional ByVal iDias As Integer = 0) As PRSTSM
        Dim p = Plan()
        p.DiasIncorporacion = iDias
        Dim xAdms As New XmlDocument
        xAdms.LoadXml("<RESPUESTA><row/></RESPUESTA>")
        CType(xAdms.DocumentElement.FirstChild, XmlElement).SetAttribute("Administrativos", sAdms)
        Return New PRSTSM("DEMO", "1", "80000001", "", p.TraerPlanXML(False).OuterXml, False, sAdministrativos:=xAdms.OuterXml)
    End Function

    ' A loan id of its own with the concepts sConceptos, written in a transaction that the test rolls
    ' back; the product's PagoCuota holds the CXCXCP accounts sCuentas.
    Private Shared Function PrestamoConConceptos(ByVal oCmd As SqlClient.SqlCommand, ByVal sConceptos As String, ByVal sCuentas As String) As PRSTSM
        Dim xProducto As New XmlDocument
        xProducto.LoadXml("<RESPUESTA><row/></RESPUESTA>")
        CType(xProducto.DocumentElement.FirstChild, XmlElement).SetAttribute("PagoCuota", "<PGCUOTA><CXCXCP>" & sCuentas & "</CXCXCP></PGCUOTA>")
        Dim p As New PRSTSM() : p.IdKatios = "DEMO" : p.IdLorrinix = "DEMO" : p.XProductoO = xProducto : p.PRSTMSSALDOS = New PrestamosSdos()
        p.IdPrestamo = (900000000L + DateTime.Now.Ticks Mod 90000000L).ToString()
        Assert.Equal("0", New FRNKatios("DEMO").prestamosConcepto_InsertUpdate(p.IdPrestamo, "<CONCEPTOS>" & sConceptos & "</CONCEPTOS>", oCmd, 0).SelectSingleNode("//ERROR").InnerText)
        Return p
    End Function

    Private Shared Function Parametros(ByVal sNombre As String, ByVal sValor As String, ByVal sModificaSF As String) As String
        Return "<PARAMETROS><PARAMETRO ID='NOMBRE'>" & sNombre & "</PARAMETRO><PARAMETRO ID='VALOR'>" & sValor & "</PARAMETRO>" &
            "<PARAMETRO ID='ENCPROPIO'>True</PARAMETRO><PARAMETRO ID='MODIFICASF'>" & sModificaSF & "</PARAMETRO></PARAMETROS>"
    End Function

    ' The sale of a loan's titles to a funder (registrarCuotasVendidas): a disbursed loan of 1,200,000 at
    ' 2% in 12 instalments whose instalment 2 (113,471) is sold on 2027/01/20 as one title due on the
    ' first payment date, 2027/02/15. Answers the sale project; sCuentas are the product's VENTA entries.
    Private Shared Function Vender(ByVal sMetodologia As String, ByVal sNDocF As String, ByVal iProceso As Integer, ByVal bAplica As Boolean,
                                   ByVal dCapitalVendido As Decimal, ByVal sCuentas As String) As ProyVentas
        Dim oKatios As New FRNKatios("DEMO")
        Dim oPrestamo As PRSTSM = oKatios.get_OPrestamoObj(PrestamoMotorTests.PrestamoDesembolsado(True, (DateTime.Now.Ticks Mod 100000000L).ToString()), "")
        Dim oVenta As New ProyVentas With {.TDocFondeador = "NIT", .NDocFondeador = sNDocF, .FPPago = #2/15/2027#, .FCompra = #1/20/2027#,
            .ValorAnualidad = 360, .Metodologia = sMetodologia, .Proceso = iProceso, .PTasa = 0.12, .PFR1 = 5}
        oVenta.Detalle = New List(Of ProyVentasDetalle) From {New ProyVentasDetalle With {.CapitalVendido = dCapitalVendido, .Tasa = 0.12D}}
        Dim xDefinicion As New XmlDocument
        xDefinicion.LoadXml("<Titulos><Titulo NoCheque='' Banco='' CuentaB='' CodBanco='' Cuota='2' Aplica='" & bAplica.ToString() & "'/>" &
                            "<Adicional ProcesoFR='1' ctaDestino='1002' ValorFR='0'/></Titulos>")
        Dim xTrx As New XmlDocument
        xTrx.LoadXml("<TRX TRX='VENTA'>" & sCuentas & "</TRX>")
        oPrestamo.registrarCuotasVendidas(oVenta, xDefinicion, oKatios.getEmpresaBDat(), xTrx.DocumentElement)
        Return oVenta
    End Function

    ' TRNPrestamosSdos: the loan's balances (PRSTMSSALDOS) as the engine fills them, after the
    ' disbursement and after an instalment paid (its interest first, then its capital), and its
    ' settlement (PrstmsLiquidaciones) made from them, read back by the debtor's document.
    <Fact>
    Public Sub Saldos_LlevanElDesembolsoYLaCuotaPagada()
        Dim sCtivo As String = (DateTime.Now.Ticks Mod 100000000L).ToString()
        Dim sId As String = PrestamoDesembolsado(True, sCtivo)
        Dim oSaldos As PrestamosSdos = New FRNKatios("DEMO").get_OPrestamoObj(sId, "").PRSTMSSALDOS
        Assert.Equal(1200000.0, oSaldos.SaldoCapital)
        Assert.Equal(0, oSaldos.Cpagadas)

        Dim oGSQL As New GSQL(New FRNKatios("DEMO").getEmpresaBDat())
        Dim oCmd = oGSQL.crearTransaccion()
        Pagar(sId, oCmd, 0)
        oCmd.Transaction.Commit() : oGSQL.closeConnection()
        oSaldos = New FRNKatios("DEMO").get_OPrestamoObj(sId, "").PRSTMSSALDOS
        Assert.Equal(1, oSaldos.Cpagadas)
        Assert.Equal(24000.0, oSaldos.IPAGADO)
        Assert.Equal(89471.0, oSaldos.KPAGADO)
        Assert.Equal(1200000.0 - 89471.0, oSaldos.SaldoCapital)

        Dim oKatios As New FRNKatios("DEMO")
        oKatios.agregarPrstmsLiquidacion(oKatios.get_OPrestamoXML(sId, "", "1", False, "", True), oSaldos.SaldoCapital, #2/15/2027#, "RETAN", "<SALDOSCORTE/>")
        Dim xLiquidacion = oKatios.SP_GetLiquidacionXDocumento("1", "1030405060", "RETAN").SelectSingleNode("//LIQUIDACION[@Ctivo='" & sCtivo & "']")
        Assert.Equal({sId, "1110529.00"}, {xLiquidacion.Attributes("IdPrestamo").Value, xLiquidacion.Attributes("VALOR").Value})
        Assert.True(oKatios.tieneFechasPosteriores(sCtivo, #1/31/2027#))
        Assert.False(oKatios.tieneFechasPosteriores(sCtivo, #2/15/2027#))
    End Sub

    ' ABCuotas.aplicarMetodologiaMoraC, late-interest methodology 1: a payment short of a concept's
    ' mora leaves that mora less the payment.
    <Fact>
    Public Sub MoraC_DejaLaMoraDelConceptoMenosElPago()
        Dim xProducto As New XmlDocument
        xProducto.LoadXml("<RESPUESTA><row/></RESPUESTA>")
        CType(xProducto.DocumentElement.FirstChild, XmlElement).SetAttribute("PagoCuota", "<PGCUOTA><PCUOTA NOMBRE=""Seguro"" SIGLA=""S"" REGLA=""MORA"" ACTIVO=""true""/></PGCUOTA>")
        Dim p As New PRSTSM() : p.IdKatios = "DEMO" : p.IdLorrinix = "DEMO" : p.XProductoO = xProducto
        Dim xCuota As New XmlDocument
        xCuota.LoadXml("<Cuota NoCuota=""1"" ValorMoraC=""0"" ValorMoraS=""100""/>")
        Dim xNodo As XmlNode = xCuota.DocumentElement
        Dim dPago As Decimal = 40, bCompleta As Boolean = True
        Call New ABCuotas(p).aplicarMetodologiaMoraC("1", xNodo, dPago, False, bCompleta, Nothing, Nothing, True, "<FLAGS><FLAG NOMBRE=""Seguro"" MORA=""true""/></FLAGS>")
        Assert.Equal({"60", "0", "False"}, {xCuota.DocumentElement.GetAttribute("ValorMoraS"), dPago.ToString(), bCompleta.ToString()})
    End Sub

    ' ABCuotas.pagar, the ESPECIFICO capital prepayment asked by the ABCAPITAL flag (one instalment
    ' of credit is enough): the whole capital of 1,200,000 paid closes the loan, and its 5003
    ' header carries the 1,200,000 paid.
    <Fact>
    Public Sub AbonoACapitalEspecifico_ElEncabezado5003LlevaElPago()
        Dim sId As String = PrestamoDesembolsado(True, (DateTime.Now.Ticks Mod 100000000L).ToString())
        Dim oPrestamo As PRSTSM = New FRNKatios("DEMO").get_OPrestamoObj(sId, "")
        Dim xProducto As New XmlDocument
        xProducto.LoadXml("<RESPUESTA><row/></RESPUESTA>")
        Dim xFila = CType(xProducto.DocumentElement.FirstChild, XmlElement)
        xFila.SetAttribute("xAPLPago", "<PAGOS ABONOACAPITAL=""ESPECIFICO""><VALORES><VALOR NOMBRE=""NOCUOTASFAVOR"" VALOR=""1""/></VALORES></PAGOS>")
        xFila.SetAttribute("Pagos", "<REGLAS/>")
        xFila.SetAttribute("Trxs", "<TRXS><TRX TRX=""PAGOCAPITALCLIENTE"" NIVEL=""1""/></TRXS>")
        oPrestamo.XProductoO = xProducto
        oPrestamo.xAmortizacionRPago.LoadXml("<PRESTAMO><AmortizacionAlDia/></PRESTAMO>")
        Dim xParametros As New XmlDocument
        xParametros.LoadXml("<ATRIBUTOS><ATRIBUTO ID='VLR'>1200000</ATRIBUTO><ATRIBUTO ID='FPG'>2027/01/20</ATRIBUTO><ATRIBUTO ID='NDOCACT'>80000001</ATRIBUTO>" &
            "<ATRIBUTO ID='TDOCACT'>1</ATRIBUTO><ATRIBUTO ID='IUEMP'></ATRIBUTO><ATRIBUTO ID='TDOCIUEMP'></ATRIBUTO><ATRIBUTO ID='CORIGEN'>1002</ATRIBUTO>" &
            "<ATRIBUTO ID='REF'>CAJA</ATRIBUTO><ATRIBUTO ID='LimitePagoTotal'>0</ATRIBUTO><ATRIBUTO ID='APLICAPAGOTOTAL'>0</ATRIBUTO>" &
            "<ATRIBUTO ID='FLAGS'><FLAG NOMBRE='AEX' APLICA='0'/><FLAG NOMBRE='ABCAPITAL' APLICA='1'/></ATRIBUTO></ATRIBUTOS>")
        Dim oGSQL As New GSQL(gsConexion)
        Dim oCmd = oGSQL.crearTransaccion()
        Try
            Dim xDiario = New FRNKatios("DEMO").crearTransaccionDiario("0810", 1200000, "1-1030405060", "Prueba", sId, "CAJA", "2027/01/20", oCmd)
            Dim lError As Long = 0
            Dim xPago = New ABCuotas(oPrestamo).pagar(xParametros, oCmd, lError, CLng(xDiario.SelectSingleNode("//TRANSACCION/@IdDiario").Value))
            Assert.Equal("TERMINADO", oPrestamo.IdEstado)
            Assert.Equal("1200000", xPago.SelectSingleNode("/DIARIO/TIPOTRX/ENCABEZADO[@IdTrx='5003']/@VALOR").Value)
        Finally
            oCmd.Transaction.Rollback() : oGSQL.closeConnection()
        End Try
    End Sub

    ' addPrestamos stores the loan with its account in its own transaction and answers its id.
    <Fact>
    Public Sub AddPrestamos_GuardaElPrestamoEnSuTransaccion()
        Dim p As New PRSTSM() : p.CapitalInicial = 1200000 : p.Interes = 2 : p.Plazo = 12 : p.TDoc = "1" : p.NDoc = "1030405060" : p.Descripcion = "Prueba"
        p.IdLorrinix = "DEMO" : p.Producto = "LIBRANZA" : p.IdTipoPrestamo = "FIJA" : p.CapitalSolicitado = 1200000 : p.FechaCreacion = #12/15/2026# : p.FechaInicial = #1/15/2027#
        Dim oPrestamo As New PRSTSM("DEMO", "1", "80000001", "", p.TraerPlanXML(False).OuterXml, False)
        oPrestamo.CrearCuenta = 1 : oPrestamo.IdPrestamo = "0" : oPrestamo.Ctivo = DateTime.Now.Ticks Mod 100000000L
        Dim xSolicitud As New XmlDocument : xSolicitud.LoadXml("<SOLICITUD/>")
        Dim xRta = New FRNKatios("DEMO").addPrestamos(oPrestamo, 0, xSolicitud)
        Assert.Equal({"0", oPrestamo.IdPrestamo}, {xRta.SelectSingleNode("//ERROR").InnerText, xRta.SelectSingleNode("//TECNICA").InnerText})
        Assert.Equal(1200000.0, New FRNKatios("DEMO").get_OPrestamoObj(oPrestamo.IdPrestamo, "").CapitalInicial)
    End Sub

    ' procesarPagoTrx posts the payment in the caller's transaction (its journal entry answered in
    ' TECNICA) and goes with it; a loan not disbursed answers 10003.
    <Fact>
    Public Sub ProcesarPagoTrx_PagaEnLaTransaccionDelLlamador()
        Dim sId As String = PrestamoDesembolsado()
        Dim sConexion As String = New FRNKatios("DEMO").getEmpresaBDat()
        For Each bConfirmar As Boolean In {False, True}
            Dim oGSQL As New GSQL(sConexion)
            Dim oCmd = oGSQL.crearTransaccion()
            Dim lError As Long
            Dim xRta = Pagar(sId, oCmd, lError)
            Assert.Equal("00000", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
            Dim sIdDiario As String = xRta.SelectSingleNode("/RESPUESTA/TECNICA").InnerText
            If bConfirmar Then oCmd.Transaction.Commit() Else oCmd.Transaction.Rollback()
            oGSQL.closeConnection()
            Dim xCuenta As XmlNode = New FRNKatios("DEMO").get_DetalleDiario(sIdDiario).SelectSingleNode("/RESPUESTA/DIARIO/@Cuenta")
            Assert.Equal(If(bConfirmar, sId, ""), If(xCuenta Is Nothing, "", xCuenta.Value.Trim()))
            Assert.Equal(If(bConfirmar, 1, 0), New FRNKatios("DEMO").get_OPrestamoObj(sId, "").PRSTMSSALDOS.Cpagadas)
        Next
        Dim oSinDesembolso As New GSQL(sConexion)
        Assert.Equal("10003", Pagar(PrestamoDesembolsado(False), oSinDesembolso.crearTransaccion(), 0).SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        oSinDesembolso.closeConnection()
    End Sub

    ' FRNKatiosMC: the statements of a batch of loans, run as processes of the company's templates
    ' (CargarPlantilla): the amortization tables (AMORTIZACIONES) and the account statements
    ' (EXTRACTOS), a page a loan from the company's stylesheets, zipped, a loan paid one peso over its
    ' instalment (the rest kept as a credit balance) among them; a batch without loans gives no file.
    ' On the second instalment's due date the statement asks that instalment (capital + interest).
    <Fact>
    Public Sub Extractos_DanLaTablaYElSaldoDelPrestamoPagado()
        Dim sCtivo As String = (DateTime.Now.Ticks Mod 100000000L).ToString()
        Dim sId As String = PrestamoDesembolsado(True, sCtivo)
        Dim sCtivoFavor As String = (CLng(sCtivo) + 1).ToString()
        Dim sIdFavor As String = PrestamoDesembolsado(True, sCtivoFavor)
        Dim oGSQL As New GSQL(New FRNKatios("DEMO").getEmpresaBDat())
        Dim oCmd = oGSQL.crearTransaccion()
        Pagar(sId, oCmd, 0)
        Pagar(sIdFavor, oCmd, 0, "113472")
        oCmd.Transaction.Commit() : oGSQL.closeConnection()
        Assert.Equal(1.0, New FRNKatios("DEMO").get_OPrestamoObj(sIdFavor, "").PRSTMSSALDOS.SaldoAFavor)
        Directory.CreateDirectory("Docs/PlantillaDC")
        Dim sLote As String = "Docs/PlantillaDC/lote" & sCtivo & ".xml"
        File.WriteAllText(sLote, "<XMLVALORES><PARAMETROS><ATR ID='FechaPago'>2027/02/15</ATR><ATR ID='FechaExpedicion'>2027/01/20</ATR><ATR ID='Prestamos'>" &
            "<RESPUESTA><PRESTAMOS NDOC='1030405060'><Prstms IdPrestamo='" & sId & "' Ctivo='" & sCtivo & "'/><Prstms IdPrestamo='" & sIdFavor & "' Ctivo='" & sCtivoFavor & "'/></PRESTAMOS></RESPUESTA></ATR></PARAMETROS></XMLVALORES>")
        File.WriteAllText("Docs/PlantillaDC/vacio.xml", "<XMLVALORES><PARAMETROS/></XMLVALORES>")

        ' Each file is looked at as it comes: a batch run in the same second takes the same folder.
        For Each sPlantilla As String In {"AMORTIZACIONES", "EXTRACTOS", "VACIO"}
            Dim oProceso As New PrisaDex.ProcesosEA With {.IdKatios = "DEMO", .TDoc = "CC", .NDoc = "1000", .Estado = "PENDIENTE", .TipoProceso = "EXPORTACION",
                .TipoServicio = "EXTRACTOS", .IdPlantilla = sPlantilla.Replace("VACIO", "AMORTIZACIONES"),
                .Data1 = "<RESPUESTA>LOTE_" & If(sPlantilla = "VACIO", "Docs/PlantillaDC/vacio.xml", sLote) & "</RESPUESTA>"}
            oProceso.IdProceso = New NExportarA(New FRNKatios("DEMO").getEmpresaBDat(), "DEMO").InsertProceso(oProceso)
            Dim sArchivo As String = New FRNKatios("DEMO").CargarPlantilla(oProceso, ".").SelectSingleNode("//LISTA").InnerText.Trim()
            Assert.Equal(sPlantilla <> "VACIO", File.Exists(sArchivo))
            If sPlantilla = "VACIO" Then Continue For
            ' A page a loan, the statements' PDFs in the zip of their batch within it.
            Using oZip = IO.Compression.ZipFile.OpenRead(sArchivo)
                Dim sNombres As String = String.Join("|", oZip.Entries.Select(Function(e) If(e.Name.EndsWith(".zip"),
                    String.Join("|", New IO.Compression.ZipArchive(e.Open()).Entries.Select(Function(i) i.Name)), e.Name)))
                For Each sPrestamo As String In {sCtivo, sCtivoFavor}
                    Assert.Contains("- " & sPrestamo & ".pdf", sNombres)
                Next
            End Using
        Next
        Dim sPaginas As String = String.Join("", Directory.GetFiles("LocalStorage", "*_" & sCtivo & ".html", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText))
        Assert.Contains("<td>1019267</td>", sPaginas)
        Assert.Contains("Saldo de capital 1019269, valor a pagar 113471", sPaginas)
        Assert.Contains("Vence el 2027/01/20", sPaginas)
    End Sub

    ' prestamo_AddMGR (raw XML) creates each loan of the file with its own charges: the first loan's
    ' charge is not written again for the second loan, which has none.
    <Fact>
    Public Sub MigracionPrestamos_CadaPrestamoLlevaSoloSusCargos()
        Dim sCtivo As String = (DateTime.Now.Ticks Mod 10000000L).ToString()
        Dim sEncabezado As String = "<IDPRESTAMO>0</IDPRESTAMO><TDOC>1</TDOC><NDOC>1030405060</NDOC><DESCRIPCION>Migrado</DESCRIPCION><IDTIPOPRESTAMO>FIJA</IDTIPOPRESTAMO><PRODUCTO>LIBRANZA</PRODUCTO>" &
            "<FECHACREACION>2026/12/15</FECHACREACION><FECHAINICIAL>2027/01/15</FECHAINICIAL><PLAZO>12</PLAZO><IDESTADO>ACTIVO</IDESTADO><CAPITALINICIAL>1200000</CAPITALINICIAL><CAPITALSOLICITADO>1200000</CAPITALSOLICITADO><INTERESES>2</INTERESES>"
        Dim xRta = New FRNKatios("DEMO").prestamo_AddMGR("<PRESTAMOS TIMPORTACION='CREACION'><PRESTAMO><ENCABEZADO><CTIVO>" & sCtivo & "1</CTIVO>" & sEncabezado & "</ENCABEZADO>" &
            "<CARGOS><CARGO TipoCargo='ADMIN' Nombre='ESTUDIO' Valor='50000' FinIncluido='0' Metodo='FIJO'/></CARGOS></PRESTAMO>" &
            "<PRESTAMO><ENCABEZADO><CTIVO>" & sCtivo & "2</CTIVO>" & sEncabezado & "</ENCABEZADO></PRESTAMO></PRESTAMOS>", False, "1", "80000001", "", "", "", "", "", Nothing, Nothing, False)
        Assert.Equal("0", xRta.SelectSingleNode("//ERROR").InnerText)
        Dim oGSQL As New GSQL(New FRNKatios("DEMO").getEmpresaBDat())
        Dim oCmd = oGSQL.crearComando()
        oCmd.Parameters.Add("@Ctivo", SqlDbType.VarChar, 30).Value = sCtivo & "_"
        Assert.Equal("1", oGSQL.sql_SeleccionValor("SELECT COUNT(*) FROM PrestamosCargos c JOIN Prestamos p ON p.IdKatios = c.IdKatios AND CAST(p.IdPrestamo AS VARCHAR) = c.IdPrestamo " &
            "WHERE p.IdKatios = 'DEMO' AND CAST(p.Ctivo AS VARCHAR) LIKE @Ctivo", oCmd))
        oGSQL.closeConnection()
    End Sub

    ' prestamos_Simulacion: the plan of the caller's capture, normalised by the company's product, nothing written.
    <Fact>
    Public Sub Simulacion_DaElPlanDelCapitalPedido()
        Dim p As New PRSTSM() : p.CapitalInicial = 2000000 : p.Interes = 2 : p.Plazo = 12
        p.IdLorrinix = "DEMO" : p.Producto = "LIBRANZA" : p.IdTipoPrestamo = "FIJA" : p.CapitalSolicitado = 2000000 : p.FechaInicial = #1/15/2027#
        Dim xPlan = New FRNKatios("DEMO").prestamos_Simulacion("1", "900", "", p.TraerPlanXML(False).OuterXml)
        ' Pmt(2%, 12, 2000000) = 189119.19, floored.
        Assert.Equal("189119", xPlan.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaCorriente").InnerText)
    End Sub

    ' getPersonasCTA finds the persons by document or name; get_PersonaxIDGeneralJ reads a legal person.
    <Fact>
    Public Sub Personas_SeEncuentranPorNombreYLaJuridicaConSuRepresentante()
        Dim xPersonas = New FRNKatios("DEMO").getPersonasCTA("Perez", "DEMO", False)
        Assert.NotNull(xPersonas.SelectSingleNode("//personas[@tndoc='CC-79000001' and @nombres='Carlos Perez']"))
        Dim oEmpresa = New NPersona(New FRNKatios("DEMO").getEmpresaBDat(), "DEMO").get_PersonaxIDGeneralJ("3", "900000001")
        Assert.Equal("Empresa Demo S.A.S.", oEmpresa.Nombre)
        Assert.Equal("79000001", oEmpresa.NumeroDocRepresentanteLegal)
    End Sub

    ' RNProceso.Ejecutar runs the caller's query in its own transaction and answers its rows.
    <Fact>
    Public Sub Proceso_EjecutarDaLasFilasDeLaConsulta()
        Dim oDatos = New RNProceso("DEMO", "1", "80000001").Ejecutar("SELECT Ctivo, TDoc, NDoc FROM TProcesos WHERE IDKatios = 'DEMO' AND Ctivo IN ('900001', '900002') ORDER BY Ctivo")
        Assert.Equal(2, oDatos.Tables(0).Rows.Count)
        Assert.Equal("52000002", oDatos.Tables(0).Rows(1)("NDoc"))
    End Sub

    ' insertUpdateArchivo through ElraZo (FRNGenerales.insertUpdateArchivoLocal): a person's upload gets the
    ' next name of its folder, is kept under SYNC, moved into the storage's spool and registered in FileSystem.
    <Fact>
    Public Sub Archivo_SeGuardaConElSiguienteNombreYSeRegistra()
        Dim sBase As String = Configuration.ConfigurationManager.AppSettings("pathBaseImg")
        Dim sCons As String = New GSQL(New FRNKatios("DEMO").getEmpresaBDat()).sql_SeleccionValor("SELECT ISNULL(MAX(Cons), 0) + 1 FROM FileSystem WHERE IdKatios = 'DEMO' AND NDoc = '52000002' AND TipoProd = 'Cliente'")
        IO.File.WriteAllText(IO.Directory.CreateDirectory(sBase).FullName & "/subida.pdf", "%PDF-1.4 cedula")
        Dim xRta = New FRNGenerales("DEMO").insertUpdateArchivoLocal("52000002", "DEMO", "CEDULA", "Cedula", "2026/12/15", "Persona\CC\52000002\Cliente\CEDULA", "subida.pdf", "Imagenes",
                                                                   "", ".pdf", "CC", "2026/12/15", "", "", "Cliente", "", "WEB", "1", "")
        Assert.Equal("0", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Dim sNombre As String = "CEDULA_52000002_" & sCons & ".pdf"
        Assert.True(IO.File.Exists(sBase & "/Imagenes/DEMO/Persona/CC/52000002/Cliente/CEDULA/" & sNombre))
        Assert.True(IO.File.Exists(sBase & "/SpoolImagenes/Imagenes-DEMO-Persona-CC-52000002-Cliente-CEDULA-" & sNombre))
        Dim oGSQL As New GSQL(New FRNKatios("DEMO").getEmpresaBDat())
        Dim oCmd = oGSQL.crearComando()
        oCmd.Parameters.Add("@Nombre", SqlDbType.VarChar, 200).Value = sNombre
        Assert.Equal("15", oGSQL.sql_SeleccionValor("SELECT fileSize FROM FileSystem WHERE IdKatios = 'DEMO' AND Nombre = @Nombre", oCmd))
        oGSQL.closeConnection()
    End Sub

    ' AddDiarioNotificacion: a mail's journal entry (0903) waiting for the mail engine, with its attachment
    ' under the entry's folder; a required attachment that isn't there answers the code's error.
    <Fact>
    Public Sub Notificacion_DejaLaEntradaEnEsperaConSuAdjunto()
        Dim sAdjunto As String = IO.Path.Combine(IO.Path.GetTempPath(), "Pagare" & DateTime.Now.Ticks & ".pdf")
        IO.File.WriteAllText(sAdjunto, "%PDF-1.4 pagare")
        Dim xRta = New FRNKatios("DEMO").AddDiarioNotificacion("MAIL", "1", "79000001", "990001", "ana@cliente.example", True, "Pagare", sAdjunto)
        Dim sIdDiario As String = xRta.SelectSingleNode("//TRANSACCION/@IdDiario").Value
        Dim xDiario As XmlNode = New FRNKatios("DEMO").get_DetalleDiario(sIdDiario).SelectSingleNode("/RESPUESTA/DIARIO")
        Assert.Equal({"0903", "ESPERA"}, {xDiario.Attributes("IdTrx").Value.Trim(), xDiario.Attributes("Ref2").Value})
        Assert.True(IO.File.Exists("/tmp/sistema/diario/DEMO/" & sIdDiario & "/ADJUNTO/" & IO.Path.GetFileName(sAdjunto)))
        Dim xSinAdjunto = New FRNKatios("DEMO").AddDiarioNotificacion("MAIL", "1", "79000001", "990001", "ana@cliente.example", True, "Pagare", "/tmp/no-existe.pdf")
        Assert.Equal("No se encuentra el archivo: /tmp/no-existe.pdf", xSinAdjunto.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText)
    End Sub

    ' A loan of 1,000 at 2% in 12 instalments of 94.56, with the instalment rounded to hundreds,
    ' gets an instalment of 100.
    <Fact>
    Public Sub Constructor_RedondeaUnaCuotaMenorQueElAjuste()
        Dim p As New PRSTSM() : p.CapitalInicial = 1000 : p.CapitalSolicitado = 1000 : p.Interes = 2 : p.Plazo = 12 : p.ValorCuotaCorriente = 94.56D
        p.TDoc = "1" : p.NDoc = "1030405060" : p.Descripcion = "Prueba" : p.IdLorrinix = "DEMO" : p.Producto = "LIBRANZA" : p.IdTipoPrestamo = "FIJA"
        p.FechaCreacion = #12/15/2026# : p.FechaInicial = #1/15/2027#
        Dim oPrestamo As New PRSTSM("DEMO", "1", "80000001", "", p.TraerPlanXML(False).OuterXml, False, iloParametros:=New PrisaDex.Parametros With {.AJCuota = 2})
        Assert.Equal(100D, oPrestamo.ValorCuotaCorriente)
    End Sub

    ' Charges given as percentages are priced on the rate without its sign: a SEGUROINICIALACU of
    ' 0.3% over 15 days gives 1,200,000 × 0.003 × 15/30 × 1.003 = 1,805, and a DIFTASAFZ of 3%
    ' keeps 3 as its rate.
    <Fact>
    Public Sub Administrativos_CargosEnPorcentaje()
        Dim oPrestamo = ConCargos("<Adms><Adm Metodo=""SEGUROINICIALACU"" Nombre=""SEGURO"" Valor=""0.3%""/><Adm Metodo=""DIFTASAFZ"" Nombre=""FIANZA"" Valor=""3%""/></Adms>", 15)
        Assert.Equal({1805D, 3D}, {oPrestamo.buscarCargo("SEGURO").Valor, CDec(oPrestamo.buscarCargo("FIANZA").ValorCargo)})
    End Sub

    ' An included INTINICIALES charge (15 days of interest) is added to the initial capital, where
    ' no file of fixed values exists.
    <Fact>
    Public Sub CapitalInicial_InteresesIniciales()
        Dim oPrestamo = ConCargos("<Adms><Adm Metodo=""INTINICIALES"" Nombre=""INTINICIALES"" Valor=""15"" IncluidoC=""1""/></Adms>")
        Assert.Equal(1212000D, oPrestamo.calcularCapitalInicial(True))
    End Sub

    ' An included DIFTASAFZ charge of 3 (74,905) is in the initial capital answered, and the
    ' loan's own capital stays as it was.
    <Fact>
    Public Sub CapitalInicial_FianzaIncluida()
        Dim oPrestamo = ConCargos("<Adms><Adm Metodo=""DIFTASAFZ"" Nombre=""FIANZA"" Valor=""3"" IncluidoC=""1""/></Adms>")
        Dim dCapital As Double = oPrestamo.CapitalInicial
        Assert.Equal(1274905D, oPrestamo.calcularCapitalInicial(True))
        Assert.Equal(dCapital, oPrestamo.CapitalInicial)
    End Sub

    ' A charge whose name and description hold an apostrophe keeps them in the loan document, and
    ' so does a cost-center entry whose names hold an apostrophe and a less-than sign.
    <Fact>
    Public Sub TraerPlanXML_CargoConApostrofo()
        Dim p = Plan()
        p.PrestamosCargos.Add(New PrestamosCargos With {.TipoCargo = "ADMIN", .Nombre = "SEGURO D'ALBA", .Descripcion = "Seguro D'Alba", .Metodo = "FIJO"})
        p.PRSTMSCC.Add(New PrstmsCC With {.Nombres = "D'Alba <1>"})
        Dim xPlan = p.TraerPlanXML(False)
        Dim xCargo As XmlNode = xPlan.SelectSingleNode("/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO")
        Assert.Equal({"SEGURO D'ALBA", "Seguro D'Alba"}, {xCargo.Attributes("NOMBRE").Value, xCargo.Attributes("Descripcion").Value})
        Assert.Equal("D'Alba <1>", xPlan.SelectSingleNode("//PRSTMSCC/PRSTMSCC/@Nombres").Value)
    End Sub

    ' A co-signer row without its Tipo leaves the co-signers out of the loan document, which is
    ' still made.
    <Fact>
    Public Sub TraerPlanXML_SolidarioSinTipo()
        Dim p = Plan()
        p.Solidarios = "<SOLIDARIOS><Row><TipoDoc>1</TipoDoc><Documento>1030405060</Documento></Row></SOLIDARIOS>"
        Dim xPlan = p.TraerPlanXML(False)
        Assert.Null(xPlan.SelectSingleNode("//SOLIDARIOS"))
        Assert.Equal("1030405060", xPlan.SelectSingleNode("/PRESTAMO/ENCABEZADO/NDOC").InnerText)
    End Sub

    ' A company's statute without a resolution is closed in its basic data.
    <Fact>
    Public Sub DatosBasicos_EstatutoSinResolucion()
        Dim oEmpresa As New PJuridica()
        oEmpresa.TipoDoc = "3" : oEmpresa.NoDoc = "900123456" : oEmpresa.Nombre = "Comercial Andina"
        oEmpresa.EstatutosReformas.Add(New PJuridica.EstatYReformas With {.pNDocEYR = "1", .pNumNotaria = "5"})
        Dim xEmpresa As New XmlDocument
        xEmpresa.LoadXml("<EMPRESA>" & Plan().InnerDatosBasicosXML(oEmpresa) & "</EMPRESA>")
        Assert.Equal("5", xEmpresa.SelectSingleNode("/EMPRESA/ESTATUTOS/ESTATUTO/NumNotaria").InnerText)
    End Sub

    ' GenCXPCXC: a value of 100 against a receivable of 40 credits the receivable its 40 and debits
    ' the payable the 60 left, as the balances it writes (0 and 60) say.
    <Fact>
    Public Sub GenCXPCXC_LosAsientosCuadranConLosSaldos()
        Dim oGSQL As New GSQL(New FRNKatios("DEMO").getEmpresaBDat())
        Dim oCmd = oGSQL.crearTransaccion()
        Try
            Dim p = PrestamoConConceptos(oCmd, "<CONCEPTO NOMBRE=""CXCXY"" SIGLA=""CXCXY"" SC=""0"" PAGADO=""40"" TOTAL=""40""/>", "<CUENTA NOMBRE=""XY"" TPPAL=""CXP""/>")
            Dim oDetalle As New ADetalle, lError As Long = 0
            Assert.Equal("0", p.GenCXPCXC(Parametros("XY", "100", "False"), oCmd, lError, oDetalle).SelectSingleNode("//ERROR").InnerText)
            Dim xDetalle = oDetalle.getXMLActualizacion()
            Assert.Equal({"CR 40.00", "DB 60.00"}, {"CXCXYPAGADO", "CXPXYPAGADO"}.Select(Function(s) xDetalle.SelectSingleNode("//DETALLE[@NOMBRE='" & s & "']/@ACCION").Value & " " & xDetalle.SelectSingleNode("//DETALLE[@NOMBRE='" & s & "']/@VALOR").Value))
        Finally
            oCmd.Transaction.Rollback() : oGSQL.closeConnection()
        End Try
    End Sub

    ' ReintegrarCXPCXC: a refund of 100 over a payable of 30 takes the 30 and adds the 70 left to
    ' the receivable of 20, which becomes 90.
    <Fact>
    Public Sub ReintegrarCXPCXC_LaCuentaPorCobrarCreceSoloPorLoQueFalta()
        Dim oGSQL As New GSQL(New FRNKatios("DEMO").getEmpresaBDat())
        Dim oCmd = oGSQL.crearTransaccion()
        Try
            Dim p = PrestamoConConceptos(oCmd, "<CONCEPTO NOMBRE=""CXPSF"" SIGLA=""CXPSF"" PAGADO=""30"" TOTAL=""30""/><CONCEPTO NOMBRE=""CXCSF"" SIGLA=""CXCSF"" PAGADO=""20"" TOTAL=""20""/>", "")
            Dim lError As Long = 0
            Assert.Equal("0", p.ReintegrarCXPCXC(Parametros("XY", "100", "True"), oCmd, lError, New ADetalle).SelectSingleNode("//ERROR").InnerText)
            Dim xConceptos = New FRNKatios("DEMO").get_VConceptosPrestamo(p.IdPrestamo, oCmd)
            Assert.Equal({"0.00", "90.00"}, {"CXPSF", "CXCSF"}.Select(Function(s) xConceptos.SelectSingleNode("//CONCEPTOSXFONDO[@NOMBRE='" & s & "']/@PAGADO").Value))
        Finally
            oCmd.Transaction.Rollback() : oGSQL.closeConnection()
        End Try
    End Sub

    ' ReintegrarCXPCXC: an SF refund of 50 passes over a first payable with nothing paid and takes
    ' it from the next one, whose paid 80 and total 100 both go down by 50.
    <Fact>
    Public Sub ReintegrarCXPCXC_SaltaLaCuentaSinSaldoYDescuentaDelTotal()
        Dim oGSQL As New GSQL(New FRNKatios("DEMO").getEmpresaBDat())
        Dim oCmd = oGSQL.crearTransaccion()
        Try
            Dim p = PrestamoConConceptos(oCmd, "<CONCEPTO NOMBRE=""CXPAA"" SIGLA=""CXPAA"" PAGADO=""0"" TOTAL=""0""/><CONCEPTO NOMBRE=""CXPBB"" SIGLA=""CXPBB"" PAGADO=""80"" TOTAL=""100""/>",
                                         "<CUENTA NOMBRE=""AA"" ORDEN=""1""/><CUENTA NOMBRE=""BB"" ORDEN=""2""/>")
            Dim lError As Long = 0
            Assert.Equal("0", p.ReintegrarCXPCXC(Parametros("SF", "50", "False"), oCmd, lError, New ADetalle).SelectSingleNode("//ERROR").InnerText)
            Dim xConceptos = New FRNKatios("DEMO").get_VConceptosPrestamo(p.IdPrestamo, oCmd)
            Assert.Equal({"0.00", "30.00", "50.00"}, {"CXPAA/@PAGADO", "CXPBB/@PAGADO", "CXPBB/@TOTAL"}.Select(Function(s) xConceptos.SelectSingleNode("//CONCEPTOSXFONDO[@NOMBRE='" & s.Replace("/", "']/")).Value))
        Finally
            oCmd.Transaction.Rollback() : oGSQL.closeConnection()
        End Try
    End Sub

    ' A sale simulation of reserve process 2 whose sale limit falls before the first due date keeps
    ' every instalment unsold: with none sold the reserve is 0, not NaN.
    <Fact>
    Public Sub VentaSimulacion_SinCuotasVendidasDejaLaReservaEnCero()
        Dim oPrestamo As New PRSTSM("DEMO", "1", "80000001", "", Plan().TraerPlanXML(False).OuterXml, False)
        Dim oProyecto As New PrisaDex.ProyVentas With {.Detalle = New List(Of PrisaDex.ProyVentasDetalle), .Proceso = 2, .PFR1 = 11.6, .PTasa = 0.12,
            .ValorAnualidad = 360, .FCompra = #12/20/2026#, .FPPago = #1/15/2027#, .FechaLimiteVTA = #1/1/2027#, .TDocFondeador = "NIT", .NDocFondeador = "900300400"}
        Dim xVenta As XmlDocument = oPrestamo.ventaSimulacion(oProyecto)
        Assert.Equal("0", xVenta.SelectSingleNode("//ProyVentasDetalle/@FReserva").Value)
    End Sub

    ' The loan of 1,200,000 at 2% in 12 instalments with its first instalment paid, sold from the
    ' second: the first title (instalment 2) takes the capital of instalment 2 of the plan, 91,260.
    <Fact>
    Public Sub XMLTrxVenta_ConUnaCuotaPagadaElTituloLlevaElCapitalDeSuCuota()
        Dim sId As String = PrestamoMotorTests.PrestamoDesembolsado(True, (DateTime.Now.Ticks Mod 100000000L).ToString())
        Dim oGSQL As New GSQL(gsConexion)
        Dim oCmd = oGSQL.crearTransaccion()
        Pagar(sId, oCmd, 0)
        oCmd.Transaction.Commit() : oGSQL.closeConnection()

        Dim oPrestamo As PRSTSM = New FRNKatios("DEMO").get_OPrestamoObj(sId, "")
        Dim oProyecto As New PrisaDex.ProyVentas With {.Detalle = New List(Of PrisaDex.ProyVentasDetalle), .Proceso = 5, .PTasa = 0.12,
            .ValorAnualidad = 360, .FCompra = #1/20/2027#, .FPPago = #2/15/2027#, .TDocFondeador = "NIT", .NDocFondeador = "900300400", .Metodologia = ""}
        Dim xNodo As New XmlDocument : xNodo.LoadXml("<TRX TRX='VENTA' IDTRX='6002'/>")
        Dim xVenta = oPrestamo.getXMLTrxVenta(gsConexion, oProyecto, "", xNodo.DocumentElement, New ListaCuentas(gsConexion, "DEMO"), 0, "", 0, False, False, False, "")
        Dim xTitulos As New XmlDocument : xTitulos.LoadXml(xVenta.SelectSingleNode("//ProyVentasDetalle/@XMLTrx").Value)
        Assert.Equal("91260", xTitulos.SelectSingleNode("/TITULOS/DPTitulos[@Cuota='2']/@Capital").Value)
    End Sub

    ' +INTERESPRE takes off the interest of the 5 days from 2027/01/15 to the purchase at the loan's
    ' 2% a month: 1,000,000 * 5 * 0.02 / 30 = 3,333.33 from the title's 113,471 / 1.01 = 112,348.
    <Fact>
    Public Sub VentaInteresPre_DescuentaLosDiasALaTasaDelPrestamo()
        Dim oVenta = Vender("+INTERESPRE", "900100200", 1, True, 1000000D, "")
        Assert.Equal(109014.67, Math.Round(oVenta.Detalle(0).VNegociadoV, 2))
    End Sub

    ' The funder 9002818503 carries no global reserve, so its AVALGLOBAL entry is not posted.
    <Fact>
    Public Sub VentaAlFondeadorSinReservaGlobal_NoLlevaReservaGlobal()
        Dim oVenta = Vender("TIR", "9002818503", 1, True, 0D, "<CTA IDREF='AVALGLOBAL' TERCERO='' OP='DB' IDCTA='1002'/>")
        Assert.Equal(112581.0, oVenta.Detalle(0).VNegociadoV)
        Assert.Empty(New XmlDocument() With {.InnerXml = oVenta.Detalle(0).XMLFlujos}.SelectNodes("//CATEGORIAS").Cast(Of XmlNode)())
    End Sub

    ' Proceso 2 with no title sold leaves no reserve (not NaN).
    <Fact>
    Public Sub VentaProceso2SinTitulosVendidos_NoLlevaReserva()
        Dim oVenta = Vender("TIR", "900100200", 2, False, 0D, "")
        Assert.Equal(0, oVenta.Detalle(0).CantidadVendidos)
        Assert.Equal(0.0, oVenta.Detalle(0).FReserva)
    End Sub

    ' A payment's reversal posts each line on the other side: the capital the payment credited
    ' (its line holds Debito 0 beside Credito 89,471) is debited back.
    <Fact>
    Public Sub Reverso_DebitaElCapitalQueElPagoAcredito()
        Dim sId As String = PrestamoMotorTests.PrestamoDesembolsado(True, (DateTime.Now.Ticks Mod 100000000L).ToString())
        Dim oGSQL As New GSQL(gsConexion)
        Dim oCmd = oGSQL.crearTransaccion()
        Dim xPago = Pagar(sId, oCmd, 0)
        oCmd.Transaction.Commit() : oGSQL.closeConnection()

        Dim sRV As String = New FRNKatios("DEMO").procesarReversoXIDDiario(xPago.SelectSingleNode("/RESPUESTA/TECNICA").InnerText).SelectSingleNode("//TRANSACCION/@IdDiario").Value
        oCmd = oGSQL.crearTransaccion()
        Dim xLineas = CType(New FRNKatios("DEMO").get_DetallePrestamo(sRV, "1", oCmd), XmlDocument)
        oCmd.Transaction.Rollback() : oGSQL.closeConnection()
        Dim xCapital As XmlNode = xLineas.SelectSingleNode("//PrstmsDetalle[@NombreCuenta='SaldoCapital']")
        Assert.Equal({"89471.00", "0.00"}, {xCapital.Attributes("Debito").Value, xCapital.Attributes("Credito").Value})
    End Sub

    ' A loan whose description is a single word still gives its simulation document, the
    ' description reduced to the negated Ctivo.
    <Fact>
    Public Sub XMLSimulacion_ConDescripcionDeUnaPalabra()
        Dim oPrestamo As New PRSTSM("DEMO", "1", "80000001", "", Plan().TraerPlanXML(False).OuterXml, False)
        oPrestamo.Ctivo = 12
        Dim xTRX As New XmlDocument : xTRX.LoadXml("<TRXS/>")
        Dim xSimulacion As XmlDocument = oPrestamo.getXMLSimulacion(New FRNKatios("DEMO"), xTRX)
        Assert.Equal("-12 ", xSimulacion.SelectSingleNode("/PRESTAMOS/PRESTAMO/ENCABEZADO/DESCRIPCION").InnerText)
    End Sub

    ' validarReglas: a condition on @VMINIMO reads the minimum value from the product's xAPLPago.
    <Fact>
    Public Sub ValidarReglas_VMinimoSaleDelProducto()
        Dim xProducto As New XmlDocument
        xProducto.LoadXml("<RESPUESTA><row/></RESPUESTA>")
        CType(xProducto.DocumentElement.FirstChild, XmlElement).SetAttribute("xAPLPago", "<PAGOS><VALORES><VALOR NOMBRE=""VMINIMO"" VALOR=""5000""/></VALORES></PAGOS>")
        Dim p As New PRSTSM() : p.IdKatios = "DEMO" : p.IdLorrinix = "DEMO" : p.XProductoO = xProducto : p.IdPrestamo = "0"
        Dim xReglas As New XmlDocument
        xReglas.LoadXml("<APLICACION><REGLAS><CONDICION VALOR1=""@VMINIMO"" OPERADOR=""="" VALOR2=""5000""/></REGLAS></APLICACION>")
        Dim xParametros As New XmlDocument
        xParametros.LoadXml("<PARAMETROS/>")
        Assert.True(p.validarReglas(xReglas, xParametros, Nothing))
    End Sub

End Class
