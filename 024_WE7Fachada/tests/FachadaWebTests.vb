' The in-house web facade as Motor2 calls it, over RenveRex and the demo company of db/.
Public Class FachadaWebTests

    ' The demo application 910001 (db/013_Motor2.sql) whole: its state, its payroll payer, its
    ' holder with her work contract, and the company that originates it.
    <Fact>
    Public Sub GetXmlSolicitud_DaLaSolicitudConSusPersonasYSuOrigen()
        Dim xSolicitud As XmlDocument = New FachadaWeb("DEMO", "DEMO").getXmlSolicitud("910001")
        Assert.Equal("Activo/PostRadicacion", xSolicitud.SelectSingleNode("/SolicitudesxFondo/@EstadoP").Value & "/" & xSolicitud.SelectSingleNode("/SolicitudesxFondo/@Estado").Value)
        Assert.Equal("899999001", xSolicitud.SelectSingleNode("/SolicitudesxFondo/@NDocJuridico").Value)
        Assert.Equal("PATRULLERO (PAT)", xSolicitud.SelectSingleNode("//PER[@NDoc='80123456']/PERT/PContratos[@PCNDocEmpresa='899999001']/@PCEscalafonNivel2").Value)
        Assert.Equal("Empresa Demo S.A.S.", xSolicitud.SelectSingleNode("/SolicitudesxFondo/ORIGEN/Empresa/Nombre").InnerText)
    End Sub

End Class
