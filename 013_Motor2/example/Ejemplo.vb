Imports Motor2

''' <summary>
''' The README's example of Motor2, a library that no part calls: the origination engine on the
''' demo company's applications, the batch runner on a new one, and the loan document. Needs the
''' local servers first (tools/servers.sh) and runs from its output folder.
''' </summary>
Module Ejemplo

    ' The caller's catalog of causes with their groups, what each group does in each phase, and the
    ' process matrix of the runner (state, previous state and sub-state, next sub-state, transaction).
    Private Const CAUSALES As String = "<CAUSALES><CAUSAL ID='101' Descripcion='Monto fuera de rango' Grupo='1'/>" &
        "<CAUSAL ID='103' Descripcion='Plazo fuera de rango' Grupo='1'/><CAUSAL ID='131' Descripcion='Buro no disponible' Grupo='2'/>" &
        "<CAUSAL ID='422' Descripcion='Plazo mayor a 72 meses para la antiguedad' Grupo='2'/></CAUSALES>"
    Private Const ACCIONES As String = "<ACCIONESGRUPO>" &
        "<GRUPO ID='1' ESTADO='Rechazado' SUBESTADO='RechazoFabrica'/><GRUPO ID='2' ESTADO='Verificacion' SUBESTADO='Comite'/>" &
        "<PRIORIZACION/></ACCIONESGRUPO>"
    Private Const MATRIZ As String = "<RESPUESTA>" &
        "<PRS EPPAL='ACTIVO' EORIGEN='ACTIVO' SORIGEN='PREVALIDACION' DESTINO='RADICACION' TRX='0056'/>" &
        "<PRS EPPAL='RECHAZADO' EORIGEN='ACTIVO' SORIGEN='PREVALIDACION' DESTINO='RECHAZOFABRICA' TRX='0056'/>" &
        "<PRS EPPAL='VERIFICACION' EORIGEN='ACTIVO' SORIGEN='PREVALIDACION' DESTINO='COMITE' TRX='0056'/></RESPUESTA>"

    Private Function Xml(ByVal s As String) As XmlDocument
        Dim x As New XmlDocument
        x.LoadXml(s)
        Return x
    End Function

    Sub Main()
        ' 1. The engine on application 910001, after radication: the payroll payer's (the police)
        '    and the banks' rules over the applicant's contract and score.
        Dim oRN As New OriginarRN()
        Console.WriteLine("OriginarRN.procesar 910001: " & oRN.procesar("SOLICITUDES", "910001", Xml(CAUSALES), Xml(ACCIONES), Xml("<RESPUESTA/>"), "DEMO").OuterXml)

        ' 2. On application 910002, before radication: the bureau's check, whose reports it keeps as
        '    PDFs among the application's files.
        Console.WriteLine("OriginarRN.procesar 910002: " & oRN.procesar("SOLICITUDES", "910002", Xml(CAUSALES), Xml(ACCIONES), Xml("<RESPUESTA/>"), "DEMO").OuterXml)

        ' An application at a sub-state the engine has no phase for gets the engine's error 2.
        Console.WriteLine("OriginarRN.procesar 910003: " & oRN.procesar("SOLICITUDES", "910003", Xml(CAUSALES), Xml(ACCIONES), Xml("<RESPUESTA/>"), "DEMO").OuterXml)

        ' 3. The batch runner on a new application: created through the in-house facade (CRSL),
        '    sent into the engine, then moved on by the engine's answer.
        Dim oFachada As New WE7Fachada.FachadaWeb("DEMO", "79000001")
        Dim oSolicitud As New PrisaDex.Solicitud With {
            .IdSolicitud = New RenveRex.FRNLorrinix("DEMO").get_CtivoFondo("0055", False).Split("-"c)(0), .Fecha = Now,
            .Valor = 5000000, .Plazo = 24, .Interes = 2.1, .Producto = "LIBRANZA", .TDoc = "1", .NDoc = "80123456",
            .Descripcion = "Libranza Ana Maria Perez", .Solidarios = "<SOLIDARIOS/>", .Adicionales = "<ADICIONALES/>",
            .PGCodigo = "6268", .OFCodigo = "1", .KAsociada = "", .Comercial = "1-79000001", .EstadoP = "RADICACION", .Estado = "RADICADA", .EstadoGeneral = "PROCESO",
            .EstadoPA = "", .EstadoA = "", .TDocFuncionarioA = "1", .NDocFuncionarioA = "79000001"}
        Console.WriteLine("FachadaWeb CRSL " & oSolicitud.IdSolicitud & ": " & oFachada.caja_AdministrativoSolicitud(Now, "1", "80123456", oSolicitud.Descripcion,
            Xml("<CATEGORIAS/>"), 0, "6901", "DEMO", "CRSL", 0, "0055", oSolicitud.IdSolicitud, oSolicitud, Nothing, True).SelectSingleNode("/RESPUESTA/ERROR").OuterXml)
        Console.WriteLine("  a Prevalidacion: " & New RenveRex.RNProceso("DEMO", "1", "79000001").cambiarEstado("DEMO", "SOLICITUDES", oSolicitud.IdSolicitud, "Activo", "Prevalidacion", "RADICACION", "RADICADA", "PROCESO"))
        Console.WriteLine("EjecutarProcesos.ejecutarLogicaProcesosORG: " & New EjecutarProcesos().ejecutarLogicaProcesosORG("SOLICITUDES", oSolicitud.IdSolicitud,
            Xml(CAUSALES), Xml(MATRIZ), Xml(ACCIONES), Xml("<RESPUESTA/>"), Xml("<ADICIONALES><IDKATIOS>DEMO</IDKATIOS></ADICIONALES>")).OuterXml)
        Dim xSolicitud As XmlDocument = oFachada.getXmlSolicitud(oSolicitud.IdSolicitud)
        Console.WriteLine("  ahora: " & xSolicitud.SelectSingleNode("/SolicitudesxFondo/@EstadoP").Value & "/" & xSolicitud.SelectSingleNode("/SolicitudesxFondo/@Estado").Value &
            ", causas " & String.Join(",", xSolicitud.SelectNodes("/SolicitudesxFondo/CAUSALES/CAUSALES/@NoCausal").Cast(Of XmlNode).Select(Function(n) n.Value)))

        ' The facade refuses a change from a state the application is no longer in, with its own answer.
        oSolicitud.EstadoPA = "Activo" : oSolicitud.EstadoA = "Prevalidacion" : oSolicitud.EstadoP = "Activo" : oSolicitud.Estado = "Radicacion"
        Console.WriteLine("FachadaWeb ADSL desde Activo/Prevalidacion: " & oFachada.caja_AdministrativoSolicitud(Now, "1", "80123456", oSolicitud.Descripcion,
            Xml("<CATEGORIAS/>"), 0, "6901", "DEMO", "ADSL", 0, "0056", oSolicitud.IdSolicitud, oSolicitud, Nothing, True).OuterXml)

        ' 4. The loan document of a payroll loan for Ana Maria: her data and the company's.
        Dim oPrestamo As New CPRSTSM("DEMO", "79000001") With {.Producto = "LIBRANZA", .IdTipoPrestamo = "PFIJA", .TDoc = "1", .NDoc = "80123456",
            .CapitalInicial = 800000, .Plazo = 24, .Interes = 2.1}
        Dim xPlan As XmlDocument = oPrestamo.TraerPlanXML()
        Console.WriteLine("CPRSTSM.TraerPlanXML: " & xPlan.SelectSingleNode("/PRESTAMO/ENCABEZADO/DEUDOR").OuterXml & " " & xPlan.SelectSingleNode("/PRESTAMO/ENCABEZADO/ORIGEN/Empresa").OuterXml)
    End Sub

End Module
