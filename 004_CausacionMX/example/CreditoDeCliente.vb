Imports RenveRex

' A promoter's customer's loan as the accrual takes it, made by the loan engine; used by the
' README's example and by the tests (linked there).
Friend Module CreditoDeCliente

    ' Luisa's loan (db/013_Motor2.sql) for the promoter sComercial: 1,200,000 in three monthly
    ' installments from dInicio with a blindaje of 15,000, disbursed on dInicio.
    Friend Function Credito(sComercial As String, dInicio As Date) As PRSTSM
        Dim oFrn As New FRNLorrinix("DEMO")
        Dim oCondiciones As New PRSTSM With {.Producto = "CREDITO-PROMOTORA", .IdTipoPrestamo = "VAR", .IdPrestamo = "", .CapitalInicial = 1200000,
            .CapitalSolicitado = 1200000, .Interes = 2, .Plazo = 3, .FechaInicial = dInicio}
        oCondiciones.PrestamosCargos.Add(New PrisaDex.PrestamosCargos With {.TipoCargo = "ADMIN", .Nombre = "BLINDAJE", .Metodo = "FIJO", .Valor = 15000})
        Dim xSimulacion As XmlDocument = New Prestamos.Negocio.RNPrestamo("DEMO").prestamo_simulacionXML("1-79000001", oCondiciones)
        Dim oPrestamo As New PRSTSM(xSimulacion) With {.TDoc = "1", .NDoc = "52987654", .Descripcion = "Credito de Luisa Martinez",
            .Comercial = sComercial, .IdEstado = "ACTIVO", .FechaCreacion = Today, .FechaInicial = dInicio, .CrearCuenta = 1, .IdPrestamo = "0"}
        oPrestamo.Adicionales.LoadXml("<ADICIONALES/>")
        oPrestamo.calcularAmortizacionVariable()
        Dim lError As Long, sError As String = ""
        Dim oGsql As New GSQL(oFrn.Conexion)
        Dim oCmd As SqlClient.SqlCommand = oGsql.crearTransaccion(lError, sError)
        oFrn.addPrestamos(oPrestamo, oCmd, lError, xSimulacion)
        oPrestamo.addAmortizacionVarFromDetalleVar(lError, oCmd, oFrn)
        oCmd.Transaction.Commit()
        oGsql.closeConnection()
        Call New FRNKatios("DEMO").prestamos_Desembolso("1", "80000001", "", oPrestamo.IdPrestamo, 1200000, dInicio, "Desembolso",
            sXMLGiro:="<RESPUESTA IDCUENTA=""1002""><CUENTA VALOR=""1200000"" IDCUENTADDESEMBOLSODESTINO=""1002""/></RESPUESTA>", dFechaInicial:=dInicio)
        Return oPrestamo
    End Function

End Module
