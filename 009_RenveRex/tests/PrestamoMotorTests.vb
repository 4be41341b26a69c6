Imports System.IO
Imports RenveRex

' The loan engine over the demo company's database (the SQL Server stand-in that test.sh starts).
Public Class PrestamoMotorTests

    Shared Sub New()
        ConservarAppSettings()
    End Sub

    ' README's example: the plan of a capture normalised with the company's product LIBRANZA.
    <Fact>
    Public Sub Plan_CalculaLaCuotaConLaReglaDelProductoDeLaEmpresa()
        Dim p As New PRSTSM() : p.CapitalInicial = 1000000 : p.Interes = 2 : p.Plazo = 12
        p.IdLorrinix = "DEMO" : p.Producto = "LIBRANZA" : p.IdTipoPrestamo = "FIJA" : p.CapitalSolicitado = 1000000 : p.FechaInicial = #1/15/2027#
        Dim x = p.TraerPlanXML(False).OuterXml
        Dim o As New PRSTSM("DEMO", "1", "900", "", x, False)
        Dim xPlan As XmlDocument = If(o.CambiaValorCuota, o.TraerPlanXML(False), o.normalizacion(x))
        ' Pmt(2%, 12, 1000000) = 94559.60, floored without a company rounding rule.
        Assert.Equal("94559", xPlan.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaCorriente").InnerText)
        Assert.Equal("134708", xPlan.SelectSingleNode("/PRESTAMO/ENCABEZADO/InteresesT").InnerText)
    End Sub

    ' A LIBRANZA loan of 1,200,000 at 2% in 12 instalments made by the engine (prestamos_add) and
    ' disbursed whole from the bank account 1002 when asked; answers its id.
    Private Shared Function PrestamoDesembolsado(Optional ByVal bDesembolsar As Boolean = True, Optional ByVal sCtivo As String = "0") As String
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

    ' The payment of an instalment of 113,471 on 2027/01/15 into the bank account 1002.
    Private Shared Function Pagar(ByVal sId As String, ByVal oCmd As SqlClient.SqlCommand, ByRef lError As Long) As XmlDocument
        Dim xPrestamo = New FRNKatios("DEMO").get_OPrestamoXML(sId, "", "1", False, "", True)
        Return New FRNKatios("DEMO").procesarPagoTrx("1", "80000001", "", xPrestamo.OuterXml, "<PARAMETROS><ATRIBUTO ID='VLR'>113471</ATRIBUTO>" &
            "<ATRIBUTO ID='FPG'>2027/01/15</ATRIBUTO><ATRIBUTO ID='REF'>CAJA</ATRIBUTO><ATRIBUTO ID='APLContabilidad'>1</ATRIBUTO></PARAMETROS>",
            oCmd, lError, False, "", "", "", "1002", False)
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
            Assert.Equal(If(bConfirmar, sId, ""), New GSQL(sConexion).sql_SeleccionValor("SELECT Cuenta FROM Diario WHERE IdKatios = 'DEMO' AND IdDiario = " & sIdDiario))
            Assert.Equal(If(bConfirmar, 1, 0), New FRNKatios("DEMO").get_OPrestamoObj(sId, "").PRSTMSSALDOS.Cpagadas)
        Next
        Dim oSinDesembolso As New GSQL(sConexion)
        Assert.Equal("10003", Pagar(PrestamoDesembolsado(False), oSinDesembolso.crearTransaccion(), 0).SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        oSinDesembolso.closeConnection()
    End Sub

    ' FRNKatiosMC: the statements of a batch of loans, run as processes of the company's templates
    ' (CargarPlantilla): the amortization tables (AMORTIZACIONES) and the account statements
    ' (EXTRACTOS), a page a loan from the company's stylesheets, zipped; a batch without loans
    ' gives no file.
    <Fact>
    Public Sub Extractos_DanLaTablaYElSaldoDelPrestamoPagado()
        Dim sCtivo As String = (DateTime.Now.Ticks Mod 100000000L).ToString()
        Dim sId As String = PrestamoDesembolsado(True, sCtivo)
        Dim oGSQL As New GSQL(New FRNKatios("DEMO").getEmpresaBDat())
        Dim oCmd = oGSQL.crearTransaccion()
        Pagar(sId, oCmd, 0)
        oCmd.Transaction.Commit() : oGSQL.closeConnection()
        Directory.CreateDirectory("Docs/PlantillaDC")
        Dim sLote As String = "Docs/PlantillaDC/lote" & sCtivo & ".xml"
        File.WriteAllText(sLote, "<XMLVALORES><PARAMETROS><ATR ID='FechaPago'>2027/01/15</ATR><ATR ID='FechaExpedicion'>2027/01/20</ATR><ATR ID='Prestamos'>" &
            "<RESPUESTA><PRESTAMOS NDOC='1030405060'><Prstms IdPrestamo='" & sId & "' Ctivo='" & sCtivo & "'/></PRESTAMOS></RESPUESTA></ATR></PARAMETROS></XMLVALORES>")
        File.WriteAllText("Docs/PlantillaDC/vacio.xml", "<XMLVALORES><PARAMETROS/></XMLVALORES>")

        ' Each file is looked at as it comes: a batch run in the same second takes the same folder.
        For Each sPlantilla As String In {"AMORTIZACIONES", "EXTRACTOS", "VACIO"}
            Dim oProceso As New PrisaDex.ProcesosEA With {.IdKatios = "DEMO", .TDoc = "CC", .NDoc = "1000", .Estado = "PENDIENTE", .TipoProceso = "EXPORTACION",
                .TipoServicio = "EXTRACTOS", .IdPlantilla = sPlantilla.Replace("VACIO", "AMORTIZACIONES"),
                .Data1 = "<RESPUESTA>LOTE_" & If(sPlantilla = "VACIO", "Docs/PlantillaDC/vacio.xml", sLote) & "</RESPUESTA>"}
            oProceso.IdProceso = New NExportarA(New FRNKatios("DEMO").getEmpresaBDat(), "DEMO").InsertProceso(oProceso)
            Dim sArchivo As String = New FRNKatios("DEMO").CargarPlantilla(oProceso, ".").SelectSingleNode("//LISTA").InnerText.Trim()
            Assert.Equal(sPlantilla <> "VACIO", File.Exists(sArchivo))
        Next
        Dim sPaginas As String = String.Join("", Directory.GetFiles("LocalStorage", "*_" & sCtivo & ".html", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText))
        Assert.Contains("<td>1019267</td>", sPaginas)
        Assert.Contains("Saldo de capital 1110529", sPaginas)
        Assert.Contains("Vence el 2027/01/20", sPaginas)
    End Sub

End Class
