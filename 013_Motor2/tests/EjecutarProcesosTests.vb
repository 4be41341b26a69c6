' The batch runner of the demo company's processes (EjecutarProcesos), through the origination
' engine and the in-house facade, against the SQL Server stand-in.
Public Class EjecutarProcesosTests

    Private Shared Function Xml(ByVal sXml As String) As XmlDocument
        Dim xDoc As New XmlDocument
        xDoc.LoadXml(sXml)
        Return xDoc
    End Function

    ' A new application of 5,000,000 over 24 months, created through the facade (CRSL) and sent into
    ' the engine: the bureau (its stand-in) does not answer, a cause whose group goes to the committee.
    <Fact>
    Public Sub LaSolicitudPasaAlComiteConSusCausales()
        ConservarAppSettings()
        Dim oFachada As New WE7Fachada.FachadaWeb("DEMO", "79000001")
        Dim oSolicitud As New PrisaDex.Solicitud With {
            .IdSolicitud = New RenveRex.FRNLorrinix("DEMO").get_CtivoFondo("0055", False).Split("-"c)(0), .Fecha = Now,
            .Valor = 5000000, .Plazo = 24, .Interes = 2.1, .Producto = "LIBRANZA", .TDoc = "1", .NDoc = "80123456",
            .Descripcion = "Libranza Ana Maria Perez", .Solidarios = "<SOLIDARIOS/>", .Adicionales = "<ADICIONALES/>", .PGCodigo = "6268",
            .OFCodigo = "1", .KAsociada = "", .Comercial = "1-79000001", .EstadoP = "RADICACION", .Estado = "RADICADA", .EstadoGeneral = "PROCESO",
            .EstadoPA = "", .EstadoA = "", .TDocFuncionarioA = "1", .NDocFuncionarioA = "79000001"}
        oFachada.caja_AdministrativoSolicitud(Now, "1", "80123456", oSolicitud.Descripcion, Xml("<CATEGORIAS/>"), 0, "6901", "DEMO", "CRSL", 0, "0055",
                                              oSolicitud.IdSolicitud, oSolicitud, Nothing, True)
        Call New RenveRex.RNProceso("DEMO", "1", "79000001").cambiarEstado("DEMO", "SOLICITUDES", oSolicitud.IdSolicitud, "Activo", "Prevalidacion", "RADICACION", "RADICADA", "PROCESO")

        Dim xRespuesta As XmlDocument = New EjecutarProcesos().ejecutarLogicaProcesosORG("SOLICITUDES", oSolicitud.IdSolicitud,
            Xml("<CAUSALES><CAUSAL ID='131' Descripcion='Buro no disponible' Grupo='2'/></CAUSALES>"),
            Xml("<RESPUESTA><PRS EPPAL='VERIFICACION' EORIGEN='ACTIVO' SORIGEN='PREVALIDACION' DESTINO='COMITE' TRX='0056'/></RESPUESTA>"),
            Xml("<ACCIONESGRUPO><GRUPO ID='2' ESTADO='Verificacion' SUBESTADO='Comite'/><PRIORIZACION/></ACCIONESGRUPO>"),
            Xml("<RESPUESTA/>"), Xml("<ADICIONALES><IDKATIOS>DEMO</IDKATIOS></ADICIONALES>"))

        Assert.Equal("0056", xRespuesta.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdTrx").Value)
        Dim xSolicitud As XmlDocument = oFachada.getXmlSolicitud(oSolicitud.IdSolicitud)
        Assert.Equal("Verificacion/Comite", xSolicitud.SelectSingleNode("/SolicitudesxFondo/@EstadoP").Value & "/" & xSolicitud.SelectSingleNode("/SolicitudesxFondo/@Estado").Value)
        Assert.Equal("131,121", String.Join(",", xSolicitud.SelectNodes("/SolicitudesxFondo/CAUSALES/CAUSALES/@NoCausal").Cast(Of XmlNode).Select(Function(n) n.Value)))
    End Sub

    <Fact>
    Public Sub UnProcesoQueNoEsDeSolicitudesDevuelveElErrorDelMotor()
        Dim xParam As XmlDocument = Xml("<RESPUESTA/>")
        Dim xRespuesta As XmlDocument = New EjecutarProcesos().ejecutarLogicaProcesosORG("PRESTAMOS", "1", xParam, xParam, xParam, xParam, Xml("<ADICIONALES><IDKATIOS>DEMO</IDKATIOS></ADICIONALES>"))
        Assert.Equal("1", xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Assert.Equal("No se realizaron operaciones en el proceso", xRespuesta.SelectSingleNode("/RESPUESTA/DESC").InnerText)
    End Sub

End Class
