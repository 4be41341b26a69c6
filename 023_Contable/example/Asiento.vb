Imports RenveRex

' The posting of a loan's disbursement through Contable, as the loan engine makes it; used by the
' README's example and by the tests (linked there).
Friend Module Asiento

    ' A LIBRANZA loan of Luisa (db/013_Motor2.sql) for dValor in six months, made by the engine.
    Friend Function Prestamo(dValor As Double) As PRSTSM
        Dim p As New PRSTSM With {.CapitalInicial = dValor, .CapitalSolicitado = dValor, .Interes = 2, .Plazo = 6, .TDoc = "1", .NDoc = "52987654",
            .Descripcion = "Libranza Luisa Martinez", .IdLorrinix = "DEMO", .Producto = "LIBRANZA", .IdTipoPrestamo = "FIJA", .FechaCreacion = Today, .FechaInicial = Today}
        Dim oCredito As New PRSTSM("DEMO", "1", "80000001", "", p.TraerPlanXML(False).OuterXml, False) With {.CrearCuenta = 1, .IdPrestamo = "0"}
        Call New FRNKatios("DEMO").prestamos_add(oCredito, 0)
        Return oCredito
    End Function

    ' LIBRANZA's own DESEMBOLSO transaction (the product's Trxs) posted by RNContable for the loan
    ' under a new journal entry (sIdDiario), paid from the account sCuenta; answers RNContable's answer.
    ' A posting refused is undone with its entry.
    Friend Function Desembolso(oCredito As PRSTSM, dValor As Double, sCuenta As String, ByRef lError As Long, ByRef sIdDiario As String) As XmlDocument
        Dim oKatios As New FRNKatios("DEMO")
        Dim xTrx As New XmlDocument
        xTrx.LoadXml(oKatios.empresa_DProductosxFondo("LIBRANZA").SelectSingleNode("/RESPUESTA/row/@Trxs").Value)
        xTrx.LoadXml(xTrx.SelectSingleNode("/TRXS/TRX[@TRX='DESEMBOLSO']").OuterXml)
        ' As one level (NIVEL 1): the engine's path that answers a refused posting with its error; without
        ' it an account that does not exist ends in an exception that the engine's callers catch.
        xTrx.DocumentElement.SetAttribute("NIVEL", "1")
        Dim xPlan As XmlDocument = oCredito.TraerPlanXML(False)
        xPlan.DocumentElement.AppendChild(xPlan.CreateElement("DIARIO")).Attributes.Append(xPlan.CreateAttribute("IDCUENTADDESEMBOLSO")).Value = sCuenta
        Dim sError As String = ""
        Dim oGsql As New GSQL(oKatios.Conexion)
        Dim oCmd As SqlClient.SqlCommand = oGsql.crearTransaccion(lError, sError)
        sIdDiario = oKatios.crearTransaccionDiario("0805", dValor, "1-52987654", "Desembolso", oCredito.IdPrestamo, "", "", oCmd).SelectSingleNode("//TRANSACCION/@IdDiario").Value
        Dim xRespuesta As XmlDocument = New Contable.Negocio.RNContable("DEMO", "1", "80000001").AplicarContabilidadTotal(xTrx, "Desembolso", xPlan, oCmd, lError,
            dValor, "Desembolso", 0, "", "", sIdDiario, oCredito.IdPrestamo, "1-52987654")
        If lError = 0 Then oCmd.Transaction.Commit() Else oCmd.Transaction.Rollback()
        oGsql.closeConnection()
        Return xRespuesta
    End Function

    ' The lines (ContaDetalle) posted under the journal entry sIdDiario, as RESPUESTA/row.
    Friend Function Asientos(sIdDiario As String) As XmlDocument
        Dim oGsql As New GSQL(New FRNKatios("DEMO").Conexion)
        Dim oCmd As SqlClient.SqlCommand = oGsql.crearComando()
        oCmd.CommandText = "SELECT IdCuenta, NombreCuenta, Debito, Credito FROM ContaDetalle WHERE IdKatios='DEMO' AND IdDiario=@IdDiario FOR XML RAW, TYPE"
        oCmd.Parameters.Add("@IdDiario", System.Data.SqlDbType.BigInt).Value = CLng(sIdDiario)
        Dim xAsientos As XmlDocument = oGsql.sql_SeleccionRegistrosXMLExplicit(oCmd, 0, "", True)
        oGsql.closeConnection()
        Return xAsientos
    End Function

End Module
