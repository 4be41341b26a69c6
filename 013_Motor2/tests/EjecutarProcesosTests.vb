' The batch runner of the demo company's processes (EjecutarProcesos), through the origination
' engine and the in-house facade, against the SQL Server stand-in.
Public Class EjecutarProcesosTests

    <Fact>
    Public Sub UnProcesoQueNoEsDeSolicitudesDevuelveElErrorDelMotor()
        Dim xParam As New XmlDocument
        xParam.LoadXml("<RESPUESTA/>")
        Dim xAdicionales As New XmlDocument
        xAdicionales.LoadXml("<ADICIONALES><IDKATIOS>DEMO</IDKATIOS></ADICIONALES>")
        Dim xRespuesta As XmlDocument = New EjecutarProcesos().ejecutarLogicaProcesosORG("PRESTAMOS", "1", xParam, xParam, xParam, xParam, xAdicionales)
        Assert.Equal("1", xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Assert.Equal("No se realizaron operaciones en el proceso", xRespuesta.SelectSingleNode("/RESPUESTA/DESC").InnerText)
    End Sub

End Class
