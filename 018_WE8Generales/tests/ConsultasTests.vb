Imports WE8Generales

' Runs against the SQL Server stand-in (bash stubs/SqlServerStandIn/start.sh) and the demo company
' DEMO of db/.
Public Class ConsultasTests

    <Fact>
    Public Sub EjecutarQueryGenerico_ReadsAValueFromTheCompanyDatabase()
        Dim oRNGeneral As New RNGeneral("DEMO")

        Assert.Equal("Empresa Demo", oRNGeneral.ejecutarQueryGenerico("SELECT Empresa FROM Katios WHERE IdKatios='DEMO'", "2", "0"))

        Dim xRespuesta As XmlDocument = oRNGeneral.ejecutarQueryGenerico("SELECT IdKatios FROM Katios WHERE IdKatios='DEMO' FOR XML RAW, TYPE", "1", "1")
        Assert.Equal("0", xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
    End Sub

End Class
