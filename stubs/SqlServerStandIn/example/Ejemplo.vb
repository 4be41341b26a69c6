Imports WE8Persistencia

''' <summary>
''' The README's example: finds the demo company through conectBD, then runs through GSQL a stored
''' procedure with an output parameter, a FOR XML AUTO, TYPE query, a FOR XML EXPLICIT query, and
''' one transaction rolled back and one committed. Needs stubs/SqlServerStandIn/start.sh first.
''' </summary>
Module Ejemplo

    Sub Main()
        Dim lError As Long, sError As String = ""
        Dim sConexion As String = New conectBD("DEMO").getEmpresaBDat()
        Console.WriteLine("Empresa DEMO: " & sConexion)

        Dim oGSQL As New GSQL(sConexion)
        Dim oCmd As SqlCommand = oGSQL.crearComando(lError, sError)
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "W9_GETXMLPREGUNTAS"
        oCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar).Value = "DEMO"
        oCmd.Parameters.Add("@respuesta", SqlDbType.Xml).Direction = ParameterDirection.Output
        oGSQL.sql_EjecutaSPQuery(oCmd, lError, sError)
        oGSQL.closeConnection()
        Console.WriteLine("W9_GETXMLPREGUNTAS @respuesta: " & oCmd.Parameters("@respuesta").Value.ToString())

        Dim xAuto = New GSQL(sConexion).sql_SeleccionRegistrosXMLTrx(
            "SELECT K.IdKatios, K.Empresa, A.BaseDatos FROM Katios K WITH(NOLOCK) INNER JOIN Katios A WITH(NOLOCK) ON A.IdKatios = K.IdKatios WHERE K.IdKatios = 'DEMO' FOR XML AUTO, TYPE", lError, sError)
        Console.WriteLine("FOR XML AUTO, TYPE: " & xAuto.OuterXml)

        Dim xExplicit = New GSQL(sConexion).sql_SeleccionRegistrosXMLExplicit(
            "SELECT 1 AS Tag, NULL AS Parent, IdKatios AS [EMPRESA!1!Id], NULL AS [BD!2!Nombre] FROM Katios WHERE IdKatios = 'DEMO' " &
            "UNION ALL SELECT 2, 1, IdKatios, BaseDatos FROM Katios WHERE IdKatios = 'DEMO' ORDER BY 3, 1 FOR XML EXPLICIT", lError, sError)
        Console.WriteLine("FOR XML EXPLICIT: " & xExplicit.OuterXml)

        Dim sEmpresa As String = "SELECT Empresa FROM Katios WHERE IdKatios = 'DEMO'"
        Dim sOriginal As String = New GSQL(sConexion).sql_SeleccionValor(sEmpresa)
        oGSQL = New GSQL(sConexion)
        oCmd = oGSQL.crearTransaccion(lError, sError)
        oGSQL.SQL_EjecutaSentencia("UPDATE Katios SET Empresa = 'Cambio deshecho' WHERE IdKatios = 'DEMO'", oCmd, lError, sError)
        Console.WriteLine("dentro de la transaccion: " & oGSQL.sql_SeleccionValor(sEmpresa, oCmd))
        oCmd.Transaction.Rollback()
        oGSQL.closeConnection()
        Console.WriteLine("tras Rollback: " & New GSQL(sConexion).sql_SeleccionValor(sEmpresa))

        oGSQL = New GSQL(sConexion)
        oCmd = oGSQL.crearTransaccion(lError, sError)
        oCmd.CommandText = "UPDATE Katios SET Empresa = @EMPRESA WHERE IdKatios = 'DEMO'"
        oCmd.Parameters.Add("@EMPRESA", SqlDbType.NVarChar, 100).Value = sOriginal & " (confirmada)"
        oGSQL.SQL_EjecutaSentencia(oCmd, lError, sError)
        oCmd.Transaction.Commit()
        oGSQL.closeConnection()
        Console.WriteLine("tras Commit: " & New GSQL(sConexion).sql_SeleccionValor(sEmpresa))
        oGSQL = New GSQL(sConexion)
        oCmd = oGSQL.crearComando(lError, sError)
        oCmd.CommandText = "UPDATE Katios SET Empresa = @EMPRESA WHERE IdKatios = 'DEMO'"
        oCmd.Parameters.Add("@EMPRESA", SqlDbType.NVarChar, 100).Value = sOriginal
        oGSQL.SQL_EjecutaSentencia(oCmd, lError, sError)
        oGSQL.closeConnection()
    End Sub

End Module
