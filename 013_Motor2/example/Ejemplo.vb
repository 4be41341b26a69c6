Imports Motor2

''' <summary>
''' The README's example of Motor2, a library that no part calls: the origination engine on the
''' demo company's applications and the loan document. Needs the local servers first
''' (tools/servers.sh) and runs from its output folder.
''' </summary>
Module Ejemplo

    ' The caller's catalog of causes with their groups, and what each group does in each phase.
    Private Const CAUSALES As String = "<CAUSALES><CAUSAL ID='101' Descripcion='Monto fuera de rango' Grupo='1'/>" &
        "<CAUSAL ID='103' Descripcion='Plazo fuera de rango' Grupo='1'/><CAUSAL ID='131' Descripcion='Buro no disponible' Grupo='2'/>" &
        "<CAUSAL ID='422' Descripcion='Plazo mayor a 72 meses para la antiguedad' Grupo='2'/></CAUSALES>"
    Private Const ACCIONES As String = "<ACCIONESGRUPO>" &
        "<GRUPO ID='1' ESTADO='Rechazado' SUBESTADO='RechazoFabrica'/><GRUPO ID='2' ESTADO='Verificacion' SUBESTADO='Comite'/>" &
        "<PRIORIZACION/></ACCIONESGRUPO>"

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

        ' 3. The loan document of a payroll loan for Ana Maria: her data and the company's.
        Dim oPrestamo As New CPRSTSM("DEMO", "79000001") With {.Producto = "LIBRANZA", .IdTipoPrestamo = "PFIJA", .TDoc = "1", .NDoc = "80123456",
            .CapitalInicial = 800000, .Plazo = 24, .Interes = 2.1}
        Dim xPlan As XmlDocument = oPrestamo.TraerPlanXML()
        Console.WriteLine("CPRSTSM.TraerPlanXML: " & xPlan.SelectSingleNode("/PRESTAMO/ENCABEZADO/DEUDOR").OuterXml & " " & xPlan.SelectSingleNode("/PRESTAMO/ENCABEZADO/ORIGEN/Empresa").OuterXml)
    End Sub

End Module
