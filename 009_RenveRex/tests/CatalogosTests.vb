Imports System.Data.SqlClient
Imports RenveRex

' Holidays, associates, persons and the journal's extra data of the demo company (NFestivos,
' NAsociado, NPersona, NDiario), the document store's listing and a statement read into a DataSet
' (GSQL), through the SQL Server stand-in.
Public Class CatalogosTests

    Private Shared ReadOnly gsConexion As String = New FRNKatios("DEMO").getEmpresaBDat()

    <Fact>
    Public Sub Festivos_ListaLosDiasConSuFecha()
        Dim lFestivos As List(Of PrisaDex.Festivos) = New NFestivos(gsConexion, "DEMO").get_Festivos()
        Dim oNavidad As PrisaDex.Festivos = lFestivos.Find(Function(f) f.Anio = "2026" AndAlso f.Mes = "12" AndAlso f.Dia = "25")
        Assert.Equal(#12/25/2026#, oNavidad.Fecha)
        Assert.Equal("Navidad", oNavidad.Descripcion)
        Assert.True(lFestivos.Count > 1)
    End Sub

    <Fact>
    Public Sub Asociados_DelGrupoConSuPlantillaYLaPersonaDeCadaUno()
        Dim oAsociado As New NAsociado(gsConexion, "DEMO")
        Dim lAsociados = oAsociado.AsociadosxGrupo("1")
        Assert.True(lAsociados.Count >= 2)
        Assert.Equal(2500000D, lAsociados.Find(Function(a) a.NoDoc = "79000001").DN1)
        Assert.Equal("Aporte mensual", oAsociado.PlantillasXAsociado("1").Find(Function(t) t.Campo = "DN1").Descripcion)
        Assert.Empty(oAsociado.AsociadosxGrupo("99"))

        Dim oPersonas As New NPersona(gsConexion, "DEMO")
        Assert.Equal("Medellin", CType(oPersonas.empresa_get_AsociadoxID("CC", "52000002"), PrisaDex.Asociados).DS1)
        Assert.Equal("Carlos", oPersonas.get_PersonaxIDGeneralN("CC", "79000001").Nombre1)
    End Sub

    <Fact>
    Public Sub Fondeadores_LaListaElDeUnDocumentoYSusPlantillas()
        Dim oFondeadores As New NFondeador(gsConexion, "DEMO")
        Assert.True(oFondeadores.Fondeadores.Count >= 2)
        Dim oAndino As PrisaDex.Fondeador = oFondeadores.FondeadoreXDocumento("NIT-900100200")
        Assert.Equal("Fondo Inversor Andino", oAndino.Nombre)
        Assert.Equal(1.45D, oAndino.Tasa)
        Assert.True(oAndino.Habiles)
        Assert.Equal("Certificado de cartera", oFondeadores.getPlantillasFondeador("NIT-900100200").SelectSingleNode("//PLANTILLA[@Nombre='CERTIFICADO']/@Descripcion").Value)
        Assert.Null(oFondeadores.FondeadoreXDocumento("NIT-1").NoDoc)
    End Sub

    <Fact>
    Public Sub DetalleDelDiario_SeGuardaSoloParaUnaTransaccionQueExiste()
        Dim oLista As New ListaCuentas(gsConexion, "DEMO")
        Dim oMov As New Movimiento(gsConexion, oLista, "DEMO", Now, "CC", "1000", "0004", "1001", 0, "Aviso", "Cliente", New XmlDocument, 1)
        Dim lIdDiario As Long = CLng(oMov.Ejecutar().SelectSingleNode("//TRANSACCION/@IdDiario").Value)

        Dim oGSQL As New GSQL(gsConexion)
        Dim lError As Long, sError As String = ""
        Dim oCmd = oGSQL.crearComando(lError, sError)
        Dim oDetalle As New PrisaDex.DetalleRegistroTRX With {.IdDiario = lIdDiario, .Data1 = "Entrega de pagare", .Data2 = "", .Data3 = "", .Data4 = "",
            .Data5 = "", .Ref1 = "", .Ref2 = "", .ValorR1 = 1500, .Tipo = "DOCUMENTO", .Fecha1 = Today, .Fecha2 = Today, .Fecha3 = Today}
        Dim oDiario As New NDiario(gsConexion, "DEMO")
        oDiario.registrarDetalleTRX(oCmd, oDetalle, lError, sError)
        Assert.Equal(0L, lError)
        Dim oLeer As New GSQL(gsConexion)
        Dim oCmdLeer = oLeer.crearComando()
        oCmdLeer.Parameters.Add("@IdDiario", SqlDbType.BigInt).Value = lIdDiario
        Assert.Equal("Entrega de pagare", oLeer.sql_SeleccionValor("SELECT DIDesc1 FROM DetalleRegistroTRX WHERE IdDiario = @IdDiario", oCmdLeer))
        oLeer.closeConnection()

        oDetalle.IdDiario = -1
        oDiario.registrarDetalleTRX(oCmd, oDetalle, lError, sError)
        Assert.NotEqual(0L, lError)
        Assert.Contains("No existe la transaccion -1 del diario", sError)
        oGSQL.closeConnection()
    End Sub

    ' A loan's detail line keeps its decimals under a culture whose decimal separator is a comma.
    <Fact>
    Public Sub DetalleDelPrestamo_GuardaLosDecimalesEnCulturaConComa()
        Dim sIdPrestamo As String = "D" & (DateTime.Now.Ticks Mod 100000000L)
        EnCulturaDiaMesAnio(Sub() Assert.Equal("0", New FRNKatios("DEMO").prestamosDetalle_add("SEGURO", "DB", "1500,5", "", "1", "2027/01/15", sIdPrestamo, "0810").SelectSingleNode("//ERROR").InnerText))
        Dim oLeer As New GSQL(gsConexion)
        Dim oCmdLeer = oLeer.crearComando()
        oCmdLeer.Parameters.Add("@IdPrestamo", SqlDbType.VarChar, 30).Value = sIdPrestamo
        Assert.Equal(1500.5D, CDec(oLeer.sql_SeleccionValor("SELECT Debito FROM PrstmsDetalle WHERE IdPrestamo = @IdPrestamo", oCmdLeer)))
        oLeer.closeConnection()
    End Sub

    <Fact>
    Public Sub DataSet_EjecutaLaSentenciaUnaSolaVez()
        Dim lError As Long, sError As String = ""
        Assert.True(New GSQL(gsConexion).SQL_EjecutaSentencia("SET IDENTITY_INSERT FileSystem ON INSERT INTO FileSystem(IdKatios,Codigo,Nombre) VALUES('DEMO',-46,'a') SET IDENTITY_INSERT FileSystem OFF", lError, sError), sError)
        Dim oGSQL As New GSQL(gsConexion)
        Dim oCmd As SqlCommand = oGSQL.crearComando(lError, sError)
        oCmd.CommandText = "UPDATE FileSystem SET Nombre = Nombre + 'x' WHERE IdKatios = 'DEMO' AND Codigo = -46 SELECT Nombre FROM FileSystem WHERE IdKatios = 'DEMO' AND Codigo = -46"
        Dim oDatos As DataSet = oGSQL.sql_SeleccionRegistrosDataSet(oCmd, lError, sError)
        oGSQL.closeConnection()
        Dim sNombre As String = New GSQL(gsConexion).sql_SeleccionValor("SELECT Nombre FROM FileSystem WHERE IdKatios = 'DEMO' AND Codigo = -46")
        Call New GSQL(gsConexion).SQL_EjecutaSentencia("DELETE FROM FileSystem WHERE IdKatios = 'DEMO' AND Codigo = -46", lError, sError)
        Assert.Equal("ax", sNombre)
        Assert.Equal("ax", CStr(oDatos.Tables(0).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub FileSystemLista_ListaLosArchivosDeUnProducto()
        Dim lError As Long, sError As String = ""
        Assert.True(New GSQL(gsConexion).SQL_EjecutaSentencia("SET IDENTITY_INSERT FileSystem ON INSERT INTO FileSystem(IdKatios,Codigo,Nombre,Acceso,NProducto,Ctivo) VALUES('DEMO',-47,'contrato.pdf','PRODUCTO','LIBRANZA','4601') SET IDENTITY_INSERT FileSystem OFF", lError, sError), sError)
        Dim xLista As XmlDocument = New FRNKatios("DEMO").FileSystem_lista("4601", "PRODUCTO", "LIBRANZA")
        Call New GSQL(gsConexion).SQL_EjecutaSentencia("DELETE FROM FileSystem WHERE IdKatios = 'DEMO' AND Codigo = -47", lError, sError)
        Assert.Equal("contrato.pdf", xLista.SelectSingleNode("/RESPUESTA/FileSystem/@Nombre").Value)
    End Sub

    ' A company file's modification date is written on the company's row.
    <Fact>
    Public Sub UpdateArchivo_CambiaLaFechaDelArchivoDeLaEmpresa()
        Dim lError As Long, sError As String = ""
        Assert.True(New GSQL(gsConexion).SQL_EjecutaSentencia("SET IDENTITY_INSERT FileSystem ON INSERT INTO FileSystem(IdKatios,Codigo,Acceso,Tipo,Memo,Extension,IdUsuario) VALUES('DEMO',-48,'PRODUCTO','PDF','acta','pdf','u1') SET IDENTITY_INSERT FileSystem OFF", lError, sError), sError)
        Dim xRta As XmlDocument = New FRNKatios("DEMO").empresa_UpdateArchivo("DEMO", "acta", "pdf", "u1", "PDF", #2/20/2024#)
        Dim sFechaMod As String = New GSQL(gsConexion).sql_SeleccionValor("SELECT FechaMod FROM FileSystem WHERE IdKatios = 'DEMO' AND Codigo = -48")
        Call New GSQL(gsConexion).SQL_EjecutaSentencia("DELETE FROM FileSystem WHERE IdKatios = 'DEMO' AND Codigo = -48", lError, sError)
        Assert.Equal("0", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Assert.StartsWith("2024", If(sFechaMod, ""))
    End Sub

End Class
