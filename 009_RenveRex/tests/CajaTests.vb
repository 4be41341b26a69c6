Imports System.Net
Imports RenveRex

' The cash desk (Caja) and the accounts it posts on (Cuenta, ListaCuentas, Movimiento), on the demo
' company through the SQL Server stand-in; the SMS it sends goes to the SMS stand-in on 8131.
Public Class CajaTests

    Private Shared ReadOnly gsConexion As String = New FRNKatios("DEMO").getEmpresaBDat()

    Shared Sub New()
        ConservarAppSettings()
    End Sub

    ' A new account of the demo company, so that each run sees its own balance.
    Private Shared Function NuevaCuenta(ByVal sNombre As String, ByVal sCategoria As String) As Cuenta
        Dim sId As String = (DateTime.Now.Ticks Mod 900000000000L + 100000000000L).ToString()
        Return New Cuenta(gsConexion, "DEMO", sId, sNombre & " " & sId, sCategoria, 0, Today, 0, "", "", "", "COPESO", "", "CAJA", 1,
                          "", "", "", "CC", "1000", True, sCategoria & "05", "", sId)
    End Function

    Private Shared Function Categorias(ByVal sXml As String) As XmlDocument
        Dim xCat As New XmlDocument
        xCat.LoadXml("<RESPUESTA>" & sXml & "</RESPUESTA>")
        Return xCat
    End Function

    <Fact>
    Public Sub Deposito_SubeElSaldoDeLaCajaYUnTotalQueNoCuadraDa10000()
        Dim oCaja As Cuenta = NuevaCuenta("Caja deposito", "1105")
        Dim oLista As New ListaCuentas(gsConexion, "DEMO")
        Dim oDesk As New Caja(oLista, gsConexion, "DEMO", "CC", "1000", "127.0.0.1")

        Dim xRta = oDesk.Deposito(Now, "Cliente", "Venta de contado", Categorias("<CATEGORIAS Categoria=""1003"" Valor=""125000""/>"), 125000, oCaja.IdCuenta, "Varios", 1)
        Assert.Equal("0", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Assert.Equal("0004", xRta.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdTrx").Value)
        Assert.Equal(125000D, oLista.Item(oCaja.IdCuenta).Saldo)

        xRta = oDesk.Deposito(Now, "Cliente", "Venta de contado", Categorias("<CATEGORIAS Categoria=""1003"" Valor=""100""/>"), 125000, oCaja.IdCuenta, "Varios", 1)
        Assert.Equal("10000", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Assert.Equal("La suma de las categorias no coincide con el total", xRta.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText)
        Assert.Equal(125000D, oLista.Item(oCaja.IdCuenta).Saldo)

        ' A line on an account that doesn't exist refuses the deposit, even when its amount fits the tolerance.
        xRta = oDesk.Deposito(Now, "Cliente", "Venta de contado", Categorias("<CATEGORIAS Categoria=""1003"" Valor=""125000""/><CATEGORIAS Categoria=""999999999999"" Valor=""3""/>"), 125000, oCaja.IdCuenta, "Varios", 1)
        Assert.Equal("10008", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Assert.Equal(125000D, oLista.Item(oCaja.IdCuenta).Saldo)
    End Sub

    ' A disbursement income on an account with no loan: an extra amount is posted for that amount,
    ' and without one the answer is 10010.
    <Fact>
    Public Sub CRIngresoDesembolso_SinPrestamoAsientaElValorAdicionalOResponde10010()
        Dim oCredito As Cuenta = NuevaCuenta("Credito sin prestamo", "1405")
        Dim oDestino As Cuenta = NuevaCuenta("Destino desembolso", "1105")
        Dim oDesk As New Caja(New ListaCuentas(gsConexion, "DEMO"), gsConexion, "DEMO", "CC", "1000", "127.0.0.1")
        Dim xRta = oDesk.CRIngresoDesembolso(Now, oCredito.IdCuenta, oDestino.IdCuenta, 5000D)
        Assert.Equal("0", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Dim sIdDiario As String = xRta.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").Value
        Assert.Equal(5000D, CDec(New FRNKatios("DEMO").get_DetalleDiario(sIdDiario).SelectSingleNode("/RESPUESTA/DIARIO/@Valor").Value))

        xRta = oDesk.CRIngresoDesembolso(Now, oCredito.IdCuenta, oDestino.IdCuenta, 0D)
        Assert.Equal("10010", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
    End Sub

    ' Debits of 0.10 and 0.20 against a credit of 0.30 balance.
    <Fact>
    Public Sub Transferencia_CentavosQueCuadranSeAsientan()
        Dim oCaja As Cuenta = NuevaCuenta("Caja centavos", "1105")
        Dim oSocio As Cuenta = NuevaCuenta("Socio centavos", "3105")
        Dim oDesk As New Caja(New ListaCuentas(gsConexion, "DEMO"), gsConexion, "DEMO", "CC", "1000", "127.0.0.1")
        Dim xRta = oDesk.SaldoInicial(Now, "Socio", "Apertura", Categorias("<CATEGORIAS Categoria=""" & oCaja.IdCuenta & """ Valor=""0.1"" Operacion=""DB"" NDocT=""1000"" TDocT=""CC""/>" &
            "<CATEGORIAS Categoria=""" & oCaja.IdCuenta & """ Valor=""0.2"" Operacion=""DB"" NDocT=""1000"" TDocT=""CC""/>" &
            "<CATEGORIAS Categoria=""" & oSocio.IdCuenta & """ Valor=""0.3"" Operacion=""CR"" NDocT=""1000"" TDocT=""CC""/>"), 0.3, oCaja.IdCuenta, 1)
        Assert.Equal("0", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
    End Sub

    <Fact>
    Public Sub AvisoDePago_EnviaElSmsAlNumeroSinEspaciosNiGuiones()
        Dim sTelefono As String = "31" & (DateTime.Now.Ticks Mod 100000000L).ToString("00000000")
        Dim oDesk As New Caja(New ListaCuentas(gsConexion, "DEMO"), gsConexion, "DEMO", "CC", "1000", "127.0.0.1")
        Dim xRta = oDesk.AdministrativoProyVentasMGR(Now, "CC", "1000", "Su pago fue recibido", Categorias(""), 0, "1001", 1, "0031", "", "",
                                                     sTelefono.Substring(0, 3) & "-" & sTelefono.Substring(3, 3) & " " & sTelefono.Substring(6))
        Assert.Equal("0", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Dim sMensajes As String = New WebClient().DownloadString("http://127.0.0.1:8131/messages?telefono=" & sTelefono)
        Assert.Contains("""mensaje"":""Su pago fue recibido""", sMensajes)
        ' The notice's movement is worth what the SMS service answered: the id of the message.
        Assert.Contains("""id"":" & xRta.SelectSingleNode("/RESPUESTA/TRANSACCION/@Valor").Value & ",", sMensajes)
    End Sub

    <Fact>
    Public Sub AdministrativoTrx_AsientaEnLaTransaccionDelLlamadorYSeDeshaceConElla()
        Dim oDesk As New Caja(New ListaCuentas(gsConexion, "DEMO"), gsConexion, "DEMO", "CC", "1000", "127.0.0.1")
        For Each bConfirmar As Boolean In {False, True}
            Dim oGSQL As New GSQL(gsConexion)
            Dim oCmd = oGSQL.crearTransaccion()
            Dim sMemo As String = "Gestion " & DateTime.Now.Ticks
            Dim xRta = oDesk.AdministrativoTrx(Now, "CC", "79000001", sMemo, Categorias(""), 25000, "1001", 1, "0004", "", "", "", Nothing, Nothing, oCmd)
            Dim sIdDiario As String = xRta.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").Value
            If bConfirmar Then oCmd.Transaction.Commit() Else oCmd.Transaction.Rollback()
            oGSQL.closeConnection()
            Dim xLeido As XmlNode = New FRNKatios("DEMO").get_DetalleDiario(sIdDiario).SelectSingleNode("/RESPUESTA/DIARIO/@Memo")
            Assert.Equal(If(bConfirmar, sMemo, ""), If(xLeido Is Nothing, "", xLeido.Value))
        Next
    End Sub

    ' A credit request (0022) that no row holds answers error 1 and posts nothing.
    <Fact>
    Public Sub CajaAdmin_UnaSolicitudQueNoExisteRespondeError1()
        Dim xRta = New FRNKatios("DEMO").caja_Admin("DEMO", "CC", "1000", "127.0.0.1", Now, "CC", "79000001", "Solicitud", "<CATEGORIAS/>", 0, "1001", "", "", 0, "0022", "999999999", Nothing)
        Assert.Equal("1", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
    End Sub

    ' An instalment of a loan that the engine made and disbursed, paid at the cash desk: the cash
    ' account takes the instalment, the loan's account its capital and the interest account the rest;
    ' the loan's header moves to the next instalment with its balance lowered. Lines that don't
    ' balance answer 10000 and change nothing.
    <Fact>
    Public Sub CRIngresoPagoCuota_PagaLaCuotaYLlevaElPrestamoALaSiguiente()
        Dim sId As String = PrestamoMotorTests.PrestamoDesembolsado()
        Dim oLista As New ListaCuentas(gsConexion, "DEMO")
        Dim oDesk As New Caja(oLista, gsConexion, "DEMO", "CC", "1000", "127.0.0.1")
        Dim oAntes As New Prestamo(gsConexion, "DEMO", sId)
        Dim dSaldoCuenta As Decimal = oLista.Item(sId).Saldo
        Dim dInteres As Decimal = oAntes.ValorCuota - oAntes.ValorCapitalCuota
        Dim xPago As XmlDocument = Categorias("<CATEGORIAS Categoria=""1001"" Valor=""" & oAntes.ValorCuota & """ Operacion=""DB"" NDocT=""1030405060"" TDocT=""1"" IDProducto=""" & sId & """ Memo=""Cuota""/>" &
            "<CATEGORIAS Categoria=""" & sId & """ Valor=""" & oAntes.ValorCapitalCuota & """ Operacion=""CR"" NDocT=""1030405060"" TDocT=""1"" IDProducto=""" & sId & """ Memo=""Capital""/>" &
            "<CATEGORIAS Categoria=""1101"" Valor=""" & dInteres & """ Operacion=""CR"" NDocT=""1030405060"" TDocT=""1"" IDProducto=""" & sId & """ Memo=""Interes""/>")
        xPago.DocumentElement.SetAttribute("ModeloVenta", "") : xPago.DocumentElement.SetAttribute("Tipo", "") : xPago.DocumentElement.SetAttribute("CuentaFondo", "")

        Dim xRta = oDesk.CRIngresoPagoCuota(Now, "Ana Ruiz", "Pago Cuota " & oAntes.NumeroCuota, xPago, oAntes.ValorCuota, sId, "", "", "0810")
        Dim oDespues As New Prestamo(gsConexion, "DEMO", sId)
        Assert.Equal("00000", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Assert.Equal({1, 113471D, 89471D}, {oAntes.NumeroCuota, oAntes.ValorCuota, oAntes.ValorCapitalCuota})
        Assert.Equal(2, oDespues.NumeroCuota)
        Assert.Equal(dSaldoCuenta - oAntes.ValorCapitalCuota, oLista.Item(sId).Saldo)
        Assert.Equal(1200000D - 89471D, oDespues.ValorSaldoPrestamo)

        xPago.DocumentElement.FirstChild.Attributes("Valor").Value = "1"
        Assert.Equal("10000", oDesk.CRIngresoPagoCuota(Now, "Ana Ruiz", "Pago", xPago, 1, sId, "", "", "0810").SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Assert.Equal(oDespues.NumeroCuota, New Prestamo(gsConexion, "DEMO", sId).NumeroCuota)
    End Sub

    <Fact>
    Public Sub Movimiento_AsientaEnLaCuentaQueLuegoSeMueveSolaYUnaCuentaQueNoExisteDa10001()
        Dim oLista As New ListaCuentas(gsConexion, "DEMO")
        Dim oIngresos As Cuenta = NuevaCuenta("Ingresos", "4295")
        Dim oMov As New Movimiento(gsConexion, oLista, "DEMO", Now, "CC", "1000", "0004", CStr(oIngresos.IdCuenta), 70000, "Venta", "Cliente", Categorias(""), 1)
        oMov.AdicionarContabilidad(oLista.Item(oIngresos.IdCuenta), "CR", 70000)
        Dim xRta = oMov.Ejecutar()
        Assert.Equal("0", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Dim lIdDiario As Long = CLng(xRta.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").Value)

        ' The account read back holds the posting; a debit of its own (nature C, category 4) lowers it.
        Dim oCuenta As Cuenta = oLista.Item(oIngresos.IdCuenta)
        Assert.Equal(70000D, oCuenta.Saldo)
        Assert.Equal("00000", oCuenta.Debito(20000D, lIdDiario).SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Assert.Equal(50000D, oLista.Item(oIngresos.IdCuenta).Saldo)
        Assert.Equal(lIdDiario, oCuenta.IdDiarioUltimaTransaccion())

        oMov = New Movimiento(gsConexion, oLista, "DEMO", Now, "CC", "1000", "0004", "999999999999", 5, "Venta", "Cliente", Categorias(""), 1)
        xRta = oMov.Ejecutar()
        Assert.Equal("10001", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Assert.Equal("La cuenta no existe", xRta.SelectSingleNode("/RESPUESTA/TECNICA").InnerText)
    End Sub

    ' A customer whose name holds an ampersand is posted, by Ejecutar and by crearTransaccionDiario,
    ' and the summary gives the name, the document type and the document number each in its place.
    <Fact>
    Public Sub Movimiento_UnNombreConAmpersandSeAsientaConSuTipoYNumeroDeDocumento()
        For Each bDiario As Boolean In {False, True}
            Dim oMov As New Movimiento(gsConexion, New ListaCuentas(gsConexion, "DEMO"), "DEMO", Now, "CC", "1000", "0004", "1001", 0, "Venta", "Perez & Cia", New XmlDocument, 1)
            Dim xRta As XmlDocument = If(bDiario, oMov.crearTransaccionDiario(), oMov.Ejecutar())
            Assert.Equal("0", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
            Assert.Equal("Perez & Cia", xRta.SelectSingleNode("/RESPUESTA/TRANSACCION/@Nombre").Value)
            Assert.Equal("CC", xRta.SelectSingleNode("/RESPUESTA/TRANSACCION/@UsuTDoc").Value)
            Assert.Equal("1000", xRta.SelectSingleNode("/RESPUESTA/TRANSACCION/@UsuNDoc").Value)
        Next
    End Sub

End Class
