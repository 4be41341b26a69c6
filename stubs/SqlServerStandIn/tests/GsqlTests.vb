Imports WE8Persistencia

''' <summary>
''' WE8Persistencia's GSQL, reached through conectBD as the code does, against the SQL Server
''' stand-in and the demo company of db/.
''' </summary>
Public Class GsqlTests

    Private Shared Function Conexion() As String
        Return New conectBD("DEMO").getEmpresaBDat()
    End Function

    <Fact>
    Public Sub StoredProcedure_ReturnsXmlOutputParameter()
        Dim oGSQL As New GSQL(Conexion())
        Dim lError As Long, sError As String = ""
        Dim oCmd As SqlCommand = oGSQL.crearComando(lError, sError)
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "W9_GETXMLPREGUNTAS"
        oCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar).Value = "DEMO"
        oCmd.Parameters.Add("@respuesta", SqlDbType.Xml).Direction = ParameterDirection.Output
        oGSQL.sql_EjecutaSPQuery(oCmd, lError, sError)
        oGSQL.closeConnection()

        Assert.Equal(0L, lError)
        Dim xDoc As New XmlDocument
        xDoc.LoadXml(oCmd.Parameters("@respuesta").Value.ToString())
        Assert.Equal(2, xDoc.SelectNodes("/RESPUESTA/PREGUNTA").Count)
    End Sub

    <Fact>
    Public Sub StoredProcedure_ErrorReachesCallerAsSqlException()
        Dim oGSQL As New GSQL(Conexion())
        Dim lError As Long, sError As String = ""
        Dim oCmd As SqlCommand = oGSQL.crearComando(lError, sError)
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "W9_SETXMLPREGUNTAS"
        oCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar).Value = "NO-EXISTE"
        oCmd.Parameters.Add("@XMLPREGUNTAS", SqlDbType.VarChar).Value = "<PREGUNTAS/>"
        oGSQL.sql_EjecutaSPQuery(oCmd, lError, sError)
        oGSQL.closeConnection()

        Assert.Equal(50000L, lError)
        Assert.Contains("NO-EXISTE", sError)
    End Sub

    ' A parameter name's trailing space is not part of it, as SQL Server compares names.
    <Fact>
    Public Sub StoredProcedure_ParameterNameWithTrailingSpace()
        Dim lError As Long, sError As String = ""
        Dim oGSQL As New GSQL(Conexion())
        Dim oCmd As SqlCommand = oGSQL.crearComando(lError, sError)
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "W9_GETXMLPREGUNTAS"
        oCmd.Parameters.Add("@IDKATIOS ", SqlDbType.VarChar).Value = "DEMO"
        oCmd.Parameters.Add("@respuesta", SqlDbType.Xml).Direction = ParameterDirection.Output
        oGSQL.sql_EjecutaSPQuery(oCmd, lError, sError)
        oGSQL.closeConnection()

        Assert.Equal(0L, lError)
        Assert.Contains("PREGUNTA", oCmd.Parameters("@respuesta").Value.ToString())
    End Sub

    ' Katios and Lorrinix are one name: a procedure's @IDKATIOS may be passed as @IDLorrinix (as RNGeneral does).
    <Fact>
    Public Sub StoredProcedure_LorrinixNamesTheKatiosParameter()
        Dim oCmd As New SqlCommand("W9_GETXMLPREGUNTAS", New SqlConnection(Conexion())) With {.CommandType = CommandType.StoredProcedure}
        oCmd.Parameters.Add("@IDLorrinix", SqlDbType.VarChar).Value = "DEMO"
        oCmd.Parameters.Add("@respuesta", SqlDbType.Xml).Direction = ParameterDirection.Output
        oCmd.Connection.Open() : oCmd.ExecuteNonQuery() : oCmd.Connection.Close()
        Assert.Contains("PREGUNTA", oCmd.Parameters("@respuesta").Value.ToString())
    End Sub

    <Fact>
    Public Sub UnknownTable_GivesSqlServerErrorNumber()
        Dim lError As Long, sError As String = ""
        Dim sValor = New GSQL(Conexion()).sql_SeleccionValor("SELECT Nombre FROM TablaQueNoExiste WITH(NOLOCK)", lError, sError)
        Assert.Equal("", sValor)
        Assert.Equal(208L, lError)
    End Sub

    <Fact>
    Public Sub SetLanguageBeforeAStatement_RunsTheStatement()
        Dim lError As Long, sError As String = ""
        Dim sValor = New GSQL(Conexion()).sql_SeleccionValor("set language us_english SELECT Empresa FROM Katios WHERE IdKatios = 'DEMO'", lError, sError)
        Assert.Equal(0L, lError)
        Assert.StartsWith("Empresa Demo", sValor)
    End Sub

    <Fact>
    Public Sub ForXmlRaw_WritesADateColumnAsSqlServerDoes()
        Dim lError As Long, sError As String = ""
        Dim sXml = New GSQL(Conexion()).sql_SeleccionValor("SELECT FechaI FROM Usura WHERE IdKatios = 'DEMO' FOR XML RAW('U')", lError, sError)
        Assert.Contains("FechaI=""2020-01-01""", sXml)
    End Sub

    ' A row written under IDENTITY_INSERT, changed by UPDATE alias ... FROM its table and removed by
    ' DELETE without FROM, in the forms RenveRex writes them.
    <Fact>
    Public Sub IdentityInsert_UpdateOfAnAlias_DeleteWithoutFrom()
        Dim lError As Long, sError As String = ""
        Assert.True(New GSQL(Conexion()).SQL_EjecutaSentencia("SET IDENTITY_INSERT FileSystem ON INSERT INTO FileSystem(IdKatios,Codigo,Nombre) VALUES('DEMO',-7,'identidad.txt') SET IDENTITY_INSERT FileSystem OFF", lError, sError), sError)
        Assert.True(New GSQL(Conexion()).SQL_EjecutaSentencia("UPDATE F SET F.Nombre = 'cambiado.txt' FROM FileSystem F WITH(NOLOCK) WHERE Codigo = -7", lError, sError), sError)
        Assert.Equal("cambiado.txt", New GSQL(Conexion()).sql_SeleccionValor("SELECT Nombre FROM FileSystem WHERE Codigo = -7", lError, sError))
        Assert.True(New GSQL(Conexion()).SQL_EjecutaSentencia("DELETE FileSystem WHERE Codigo = -7", lError, sError), sError)
        Assert.Equal("0", New GSQL(Conexion()).sql_SeleccionValor("SELECT COUNT(*) FROM FileSystem WHERE Codigo = -7", lError, sError))
    End Sub

    ' CONVERT with a date style, DATEPART and DATEDIFF with a bare date part, a schema prefix, LIKE
    ' without case and an xml column's value(), as RenveRex's and M3's inline SQL write them.
    <Fact>
    Public Sub TSqlFunctionsAndLike_AnswerAsSqlServer()
        Dim lError As Long, sError As String = ""
        Dim xDoc = New GSQL(Conexion()).sql_SeleccionRegistros(
            "SELECT CONVERT(VARCHAR(10), U.FechaI, 111) AS F, FORMAT(U.FechaI, 'yyyy/MM/dd') AS D, DATEPART(year, U.FechaI) AS Y, DATEDIFF(HOUR, '2019-12-31', U.FechaI) AS H, " &
            "K.XMLPreguntas.value('(/RESPUESTA/PREGUNTA/@Texto)[1]', 'VARCHAR(100)') AS P FROM dbo.Usura U WITH(NOLOCK) " &
            "INNER JOIN Katios K ON K.IdKatios = U.IdKatios WHERE K.IdKatios LIKE 'demo' AND U.FechaI = '2020-01-01' FOR XML RAW('R')", lError, sError)
        Assert.Equal(0L, lError)
        Dim oFila = xDoc.SelectSingleNode("/RESPUESTA/R")
        Assert.Equal("2020/01/01", oFila.Attributes("F").Value)
        Assert.Equal("2020/01/01", oFila.Attributes("D").Value)
        Assert.Equal("2020", oFila.Attributes("Y").Value)
        Assert.Equal("24", oFila.Attributes("H").Value)
        Assert.Equal("Nombre de su primera mascota", oFila.Attributes("P").Value)
    End Sub

    <Fact>
    Public Sub ForXmlAutoType_NestsJoinedTablesUnderTheirAliases()
        Dim lError As Long, sError As String = ""
        Dim xDoc = New GSQL(Conexion()).sql_SeleccionRegistrosXMLTrx(
            "SELECT K.IdKatios, K.Empresa, A.BaseDatos FROM Katios K WITH(NOLOCK) INNER JOIN Katios A WITH(NOLOCK) ON A.IdKatios = K.IdKatios " &
            "WHERE K.IdKatios = 'DEMO' FOR XML AUTO, TYPE", lError, sError)
        Assert.Equal(0L, lError)
        Dim oNodo = xDoc.SelectSingleNode("/RESPUESTA/K[@IdKatios='DEMO']/A")
        Assert.NotNull(oNodo)
        Assert.Equal("sistema", oNodo.Attributes("BaseDatos").Value)
        Assert.Equal("Empresa Demo", xDoc.SelectSingleNode("/RESPUESTA/K/@Empresa").Value)
    End Sub

    ' Katios spells IdKatios, the journal (009_RenveRex.sql) IDKatios: each table's column is named
    ' as that table declares it.
    <Fact>
    Public Sub ColumnSpelledInOtherCasesByTwoTables_TakesEachTablesSpelling()
        Dim lError As Long, sError As String = ""
        Assert.Equal("Empresa Demo", New GSQL(Conexion()).sql_SeleccionValor("SELECT Empresa FROM Katios WHERE IDKATIOS = 'DEMO'", lError, sError))
        Assert.Equal("0", New GSQL(Conexion()).sql_SeleccionValor("SELECT COUNT(*) FROM Diario WITH(NOLOCK) WHERE idkatios = 'NO-EXISTE'", lError, sError))
        ' A qualified column takes the spelling of its qualifier's table (FRNKatios.empresa_SolicitudesSinAsignar).
        Assert.NotEqual("0", New GSQL(Conexion()).sql_SeleccionValor("SELECT COUNT(*) FROM Katios K INNER JOIN TProcesos T ON K.IdKatios = T.IDKatios WHERE T.IDKatios = 'DEMO'", lError, sError))
        Assert.Equal(0L, lError)
    End Sub

    ' ISNULL(number, '') gives the number as text (FRNKatios.get_ListaOficinas reads office codes so).
    <Fact>
    Public Sub IsNullOfANumberWithEmptyText_GivesTheNumber()
        Dim lError As Long, sError As String = ""
        Assert.Equal("7", New GSQL(Conexion()).sql_SeleccionValor("SELECT ISNULL(3 + 4, '') AS N FROM Katios WHERE IdKatios = 'DEMO'", lError, sError))
        Assert.Equal(0L, lError)
    End Sub

    ' FOR JSON PATH gives the rows as one JSON text; a FOR JSON subquery nests as JSON, not as a string.
    <Fact>
    Public Sub ForJsonPath_RootAndNestedSubquery()
        Dim lError As Long, sError As String = ""
        Assert.Equal("{""Empresas"":[{""Id"":""DEMO"",""BD"":[{""BaseDatos"":""sistema""}]}]}", New GSQL(Conexion()).sql_SeleccionValor(
            "SELECT K.IdKatios AS Id, (SELECT A.BaseDatos FROM Katios A WHERE A.IdKatios = K.IdKatios FOR JSON PATH) AS BD FROM Katios K WHERE K.IdKatios = 'DEMO' FOR JSON PATH, ROOT('Empresas')", lError, sError).Replace(" ", ""))
    End Sub

    ' A column named without an alias is named in the result as the query writes it, as SQL Server does,
    ' not in the case the table declares.
    <Fact>
    Public Sub ColumnWithoutAlias_KeepsTheQuerysSpelling()
        Dim lError As Long, sError As String = ""
        Dim sJson = New GSQL(Conexion()).sql_SeleccionValor("SELECT K.EMPRESA, IdKatios FROM Katios K WHERE IdKatios = 'DEMO' FOR JSON PATH", lError, sError)
        Assert.Contains("""EMPRESA""", sJson)
        Assert.Contains("""IdKatios""", sJson)
    End Sub

    ' A FOR XML RAW, AUTO or PATH subquery nests as XML in its outer FOR XML, its columns named as
    ' written (ServGenerales' catalogues with their extra data), and is NULL without rows.
    <Fact>
    Public Sub ForXmlSubquery_NestsAsXml()
        Dim lError As Long, sError As String = ""
        Dim xDoc = New GSQL(Conexion()).sql_SeleccionRegistros(
            "SELECT K.IdKatios, (SELECT A.BaseDatos FROM Katios A WHERE A.IdKatios = K.IdKatios FOR XML AUTO, TYPE), " &
            "(SELECT A.Empresa [@Nombre] FROM Katios A WHERE A.IdKatios = K.IdKatios FOR XML PATH('EMP'), TYPE), " &
            "CASE WHEN (SELECT A.BaseDatos FROM Katios A WHERE A.IdKatios = 'NOEXISTE' FOR XML RAW('X'), TYPE) IS NULL THEN 'vacio' END AS Ninguno " &
            "FROM Katios K WHERE K.IdKatios = 'DEMO' FOR XML AUTO", lError, sError)
        Assert.Equal("sistema", xDoc.SelectSingleNode("/RESPUESTA/K[@Ninguno='vacio']/A/@BaseDatos").Value)
        Assert.Equal("Empresa Demo", xDoc.SelectSingleNode("/RESPUESTA/K/EMP/@Nombre").Value)
    End Sub

    <Fact>
    Public Sub ForXmlRaw_LongResultSplitOverRowsIsJoinedAgain()
        Dim lError As Long, sError As String = ""
        Dim xDoc = New GSQL(Conexion()).sql_SeleccionRegistros(
            "SELECT TOP 1 IdKatios, N'" & New String("x"c, 5000) & "' AS Largo FROM Katios FOR XML RAW('EMP'), ROOT('EMPRESAS')", lError, sError)
        Assert.Equal(0L, lError)
        Assert.Equal(5000, xDoc.SelectSingleNode("/RESPUESTA/EMPRESAS/EMP/@Largo").Value.Length)
    End Sub

    <Fact>
    Public Sub ForXmlExplicit_BuildsElementsFromTagAndParent()
        Dim lError As Long, sError As String = ""
        Dim xDoc = New GSQL(Conexion()).sql_SeleccionRegistrosXMLExplicit(
            "SELECT 1 AS Tag, NULL AS Parent, IdKatios AS [EMPRESA!1!Id], NULL AS [BD!2!Nombre] FROM Katios WHERE IdKatios = 'DEMO' " &
            "UNION ALL SELECT 2, 1, IdKatios, BaseDatos FROM Katios WHERE IdKatios = 'DEMO' ORDER BY 3, 1 FOR XML EXPLICIT", lError, sError)
        Assert.Equal("sistema", xDoc.SelectSingleNode("/RESPUESTA/EMPRESA[@Id='DEMO']/BD/@Nombre").Value)
    End Sub

    <Fact>
    Public Sub ForXmlPathType_ReadThroughXmlReader()
        Dim lError As Long, sError As String = ""
        Dim xDoc = New GSQL(Conexion()).sql_SeleccionRegistrosXMLV2(
            "SELECT IdKatios AS [@Id], IUEmpresa '@IU', Empresa AS Nombre FROM Katios WHERE IdKatios = 'DEMO' FOR XML PATH('EMPRESA'), ROOT('RESPUESTA'), TYPE", lError, sError)
        Assert.Equal(0L, lError)
        Assert.Equal("Empresa Demo", xDoc.SelectSingleNode("/RESPUESTA/EMPRESA[@Id='DEMO'][@IU='900000001']/Nombre").InnerText)
    End Sub

    ' A FOR XML query wrapped in SELECT ( ... ) (Websites' Amazon offers) answers the inner query's XML.
    <Fact>
    Public Sub ForXmlInsideSelectOfASubquery()
        Dim lError As Long, sError As String = ""
        Dim xDoc = New GSQL(Conexion()).sql_SeleccionRegistrosXMLV2(
            "SELECT(SELECT IdKatios AS 'Id', Empresa FROM Katios WHERE IdKatios = 'DEMO' FOR XML RAW('K'), ROOT('RESPUESTA'), TYPE)", lError, sError)
        Assert.Equal("Empresa Demo", xDoc.SelectSingleNode("/RESPUESTA/K[@Id='DEMO']/@Empresa").Value)
    End Sub

    ' A declared variable keeps its type where PostgreSQL can't infer one (CONCAT), also when NULL.
    <Fact>
    Public Sub DeclaredVariable_IsTypedInConcat()
        Dim lError As Long, sError As String = ""
        Assert.Equal("DEMO-x", New GSQL(Conexion()).sql_SeleccionValor("DECLARE @K VARCHAR(20) SET @K = 'DEMO' DECLARE @S VARCHAR(100) " &
            "select @S = CONCAT(IdKatios, '-') from Katios where IdKatios = 'NO-EXISTE' SELECT CONCAT(@S, @K, '-x') AS V", lError, sError))
        Assert.Equal(0L, lError)
    End Sub

    ' The outer query of a derived table names its columns as the derived select writes them
    ' (RenveRex's settlements by document: ORDER BY over LIQ.FECHAVENCIMIENTO).
    <Fact>
    Public Sub DerivedTable_ColumnsAsItsSelectWritesThem()
        Dim lError As Long, sError As String = ""
        Dim xDoc = New GSQL(Conexion()).sql_SeleccionRegistrosXML("SELECT * FROM (SELECT K.IDKATIOS, K.Empresa Nombre FROM Katios K WHERE K.IdKatios = 'DEMO') AS EMP " &
            "ORDER BY IDKATIOS, NOMBRE FOR XML AUTO, TYPE", lError, sError)
        Assert.Equal("Empresa Demo", xDoc.SelectSingleNode("//EMP[@IDKATIOS='DEMO']/@Nombre").Value)
    End Sub

    ' UPDATE alias ... FROM a table and its inner join (M3's hub opening): the joined table stays in
    ' FROM and its condition joins the WHERE.
    <Fact>
    Public Sub UpdateOfAnAliasFromAnInnerJoin()
        Dim lError As Long, sError As String = ""
        Dim oGSQL As New GSQL(Conexion())
        Dim oCmd As SqlCommand = oGSQL.crearComando(lError, sError)
        Assert.True(oGSQL.SQL_EjecutaSentencia("update K set K.Empresa = A.Empresa FROM Katios K INNER JOIN Katios A ON A.IdKatios = K.IdKatios where K.IdKatios = 'DEMO' OR 1 = 0", oCmd, lError, sError), sError)
        oGSQL.closeConnection()
        Assert.Equal("Empresa Demo", New GSQL(Conexion()).sql_SeleccionValor("SELECT Empresa FROM Katios WHERE IdKatios = 'DEMO'", lError, sError))
    End Sub

    ' A statement read into a DataSet runs once; an XML read by query closes its connection, so the
    ' same GSQL reads again.
    <Fact>
    Public Sub DataSetRunsTheStatementOnce_XmlTrxReadsTwice()
        Dim lError As Long, sError As String = ""
        Assert.True(New GSQL(Conexion()).SQL_EjecutaSentencia("SET IDENTITY_INSERT FileSystem ON INSERT INTO FileSystem(IdKatios,Codigo,Nombre) VALUES('DEMO',-8,'a') SET IDENTITY_INSERT FileSystem OFF", lError, sError), sError)
        Dim oGSQL As New GSQL(Conexion())
        Dim oCmd As SqlCommand = oGSQL.crearComando(lError, sError)
        oCmd.CommandText = "UPDATE FileSystem SET Nombre = Nombre + 'x' WHERE Codigo = -8 SELECT Nombre FROM FileSystem WHERE Codigo = -8"
        Dim sNombre As String = CStr(oGSQL.sql_SeleccionRegistrosDataSet(oCmd, lError, sError).Tables(0).Rows(0)(0))
        oGSQL.closeConnection()
        Call New GSQL(Conexion()).SQL_EjecutaSentencia("DELETE FileSystem WHERE Codigo = -8", lError, sError)
        Assert.Equal("ax", sNombre)
        oGSQL = New GSQL(Conexion())
        For i As Integer = 1 To 2
            Assert.NotNull(oGSQL.sql_SeleccionRegistrosXMLTrx("SELECT IdKatios FROM Katios WHERE IdKatios = 'DEMO' FOR XML RAW, TYPE", lError, sError).SelectSingleNode("/RESPUESTA/row"))
        Next
    End Sub

    <Fact>
    Public Sub Transaction_RollbackUndoesAndCommitKeeps_AfterAFailedStatement()
        Dim sQuery As String = "SELECT Empresa FROM Katios WHERE IdKatios = 'DEMO'"
        Dim sOriginal As String = New GSQL(Conexion()).sql_SeleccionValor(sQuery)
        Dim lError As Long, sError As String = ""
        Try
            Dim oGSQL As New GSQL(Conexion())
            Dim oCmd As SqlCommand = oGSQL.crearTransaccion(lError, sError)
            Assert.True(oGSQL.SQL_EjecutaSentencia("UPDATE Katios SET Empresa = N'Deshecha' WHERE IdKatios = 'DEMO'", oCmd, lError, sError))
            oCmd.Transaction.Rollback()
            oGSQL.closeConnection()
            Assert.Equal(sOriginal, New GSQL(Conexion()).sql_SeleccionValor(sQuery))

            oGSQL = New GSQL(Conexion())
            oCmd = oGSQL.crearTransaccion(lError, sError)
            ' The statement takes the parameters its caller put on the command.
            oCmd.Parameters.AddWithValue("@EMPRESA", "Guardada")
            Assert.True(oGSQL.SQL_EjecutaSentencia("UPDATE Katios SET Empresa = @EMPRESA WHERE IdKatios = 'DEMO'", oCmd, lError, sError))
            ' SQL Server goes on after a failed statement; the transaction stays usable.
            Assert.False(oGSQL.SQL_EjecutaSentencia("UPDATE Katios SET Empresa = NULL WHERE IdKatios = 'DEMO'", oCmd, lError, sError))
            Assert.Equal(515L, lError)
            oCmd.Transaction.Commit()
            oGSQL.closeConnection()
            Assert.Equal("Guardada", New GSQL(Conexion()).sql_SeleccionValor(sQuery))
        Finally
            Dim oGSQLFin As New GSQL(Conexion())
            Dim oCmdFin As SqlCommand = oGSQLFin.crearComando(lError, sError)
            oCmdFin.CommandText = "UPDATE Katios SET Empresa = @EMPRESA WHERE IdKatios = 'DEMO'"
            oCmdFin.Parameters.Add("@EMPRESA", SqlDbType.NVarChar, 100).Value = sOriginal
            oGSQLFin.SQL_EjecutaSentencia(oCmdFin, lError, sError)
            oGSQLFin.closeConnection()
        End Try
    End Sub

End Class
