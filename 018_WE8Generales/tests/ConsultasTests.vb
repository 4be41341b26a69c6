Imports WE8Generales

' Runs against the SQL Server stand-in (bash stubs/SqlServerStandIn/start.sh) and the demo company
' DEMO of db/: the generic query, a profile's update (UpdPerfil) and the company's parameters.
Public Class ConsultasTests

    Private Shared ReadOnly gsConexion As String = New WE8Persistencia.conectBD("DEMO").getEmpresaBDat()

    <Fact>
    Public Sub EjecutarQueryGenerico_ReadsAValueFromTheCompanyDatabase()
        Dim oRNGeneral As New RNGeneral("DEMO")

        Assert.Equal("Empresa Demo", oRNGeneral.ejecutarQueryGenerico("SELECT Empresa FROM Katios WHERE IdKatios='DEMO'", "2", "0"))

        Dim xRespuesta As XmlDocument = oRNGeneral.ejecutarQueryGenerico("SELECT IdKatios FROM Katios WHERE IdKatios='DEMO' FOR XML RAW, TYPE", "1", "1")
        Assert.Equal("0", xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
    End Sub

    ' A profile's type is changed by UpdPerfil, like its levels.
    <Fact>
    Public Sub UpdPerfil_CambiaElTipoDelPerfil()
        Dim sPerfil As String = "G8P" & (DateTime.Now.Ticks Mod 100000000L)
        Dim lError As Long, sError As String = ""
        Assert.True(New WE8Persistencia.GSQL(gsConexion).SQL_EjecutaSentencia("INSERT INTO Perfiles (IdKatios, NomPerfil, Nivel, TipoPerfil) VALUES ('DEMO', '" & sPerfil & "', 1, '1')", lError, sError), sError)
        Try
            Dim oPerfil As New WE8Generales.Perfil(gsConexion, "DEMO") With {.NomPerfil = sPerfil, .Nivel = "2", .TipoPerfil = "2"}
            Assert.Equal("0", oPerfil.UpdPerfil().SelectSingleNode("/RESPUESTA/ERROR").InnerText)
            Assert.Equal("2", New WE8Persistencia.GSQL(gsConexion).sql_SeleccionValor("SELECT TipoPerfil FROM Perfiles WHERE IdKatios = 'DEMO' AND NomPerfil = '" & sPerfil & "'"))
        Finally
            Call New WE8Persistencia.GSQL(gsConexion).SQL_EjecutaSentencia("DELETE FROM Perfiles WHERE IdKatios = 'DEMO' AND NomPerfil = '" & sPerfil & "'", lError, sError)
        End Try
    End Sub

    ' Without a group, the parameters listed are still only the company's own.
    <Fact>
    Public Sub GetParametros_SinGrupo_DaSoloLosDeLaEmpresa()
        Dim xParametros As XmlDocument = New TblParametros("DEMO").getParametros("", False, False)

        Assert.NotEqual(0, xParametros.SelectNodes("//*[@IdKatios='DEMO']").Count)
        Assert.Equal(0, xParametros.SelectNodes("//*[@IdKatios!='DEMO']").Count)
    End Sub

End Class
