' The origination engine's policies after radication (procesar, Motor1's general ones too), its
' choice of an application's next state from the causes found in a phase (complementarRespuesta,
' with PrioridadGrupo), and the bureau report's PDF (transformarXml).
Public Class OriginarRNTests

    ' Cause catalog and group actions: group 1 rejects, group 2 sends to committee, which goes first.
    Private Const CATALOGO As String = "<CAUSALES><CAUSAL ID='101' Descripcion='Monto fuera de rango' Grupo='1'/>" &
        "<CAUSAL ID='140' Descripcion='Politica general' Grupo='2'/><CAUSAL ID='2' Descripcion='Datos negativos' Grupo='2'/>" &
        "<CAUSAL ID='300' Descripcion='Sin accion' Grupo='3'/></CAUSALES>"
    Private Const ACCIONES As String = "<ACCIONESGRUPO>" &
        "<GRUPO ID='1' ESTADO='Rechazado' SUBESTADO='RechazoFabrica'><DETALLE SUBESTADO_OR='POSTANALISIS' ESTADO='Rechazado' SUBESTADO='Rechazo'/></GRUPO>" &
        "<GRUPO ID='2' ESTADO='Activo' SUBESTADO='Estudio'><DETALLE SUBESTADO_OR='POSTANALISIS' ESTADO='Verificacion' SUBESTADO='Comite'/></GRUPO>" &
        "<PRIORIZACION><ESTADO ESTADO='Rechazado' SUBESTADO='Rechazo' PRIORIDAD='2'/><ESTADO ESTADO='Verificacion' SUBESTADO='Comite' PRIORIDAD='1'/></PRIORIZACION>" &
        "</ACCIONESGRUPO>"

    Private Shared Function Xml(ByVal sXml As String) As XmlDocument
        Dim xDoc As New XmlDocument
        xDoc.LoadXml(sXml)
        Return xDoc
    End Function

    Private Shared Function Siguiente(ByVal sCausales As String, ByVal sFase As String, Optional ByVal bCambia As Boolean = True) As XmlDocument
        Dim xCalculadas As XmlDocument = Xml("<RESPUESTA><CAUSALES>" & sCausales & "</CAUSALES></RESPUESTA>")
        Return New OriginarRN().complementarRespuesta(xCalculadas, Xml(CATALOGO), Xml(ACCIONES), bCambia, sFase, "Activo", "Radicacion")
    End Function

    Private Shared Function Estado(ByVal xRespuesta As XmlDocument) As String
        Dim xSig As XmlNode = xRespuesta.SelectSingleNode("/RESPUESTA/SIGUIENTE")
        Return If(xSig Is Nothing, xRespuesta.SelectSingleNode("/RESPUESTA").InnerText, xSig.Attributes("ESTADO").Value & "/" & xSig.Attributes("SUBESTADO").Value)
    End Function

    ' The demo application 910001 (db/013_Motor2.sql), after radication: a patrol officer of the
    ' police for more than two years asks for 80 months, and her score is 620.
    <Fact>
    Public Sub Procesar_AplicaLasReglasDeLaPagaduriaYDeLosBancos()
        Dim xRespuesta As XmlDocument = New OriginarRN().procesar("SOLICITUDES", "910001", Xml(CATALOGO), Xml(ACCIONES), Xml("<RESPUESTA/>"), "DEMO")
        Assert.NotNull(xRespuesta.SelectSingleNode("/RESPUESTA/CAUSALES/CAUSAL[@ID='422']"))
        Assert.Equal("Fondeadores Permitidos COLTEFINANCIERA S.A.,PICHINCHA,POPULAR", xRespuesta.SelectSingleNode("//CAUSAL[@ID='468']/@DETALLE").Value)
        Assert.Equal("1.8", xRespuesta.SelectSingleNode("/RESPUESTA/INTERES").InnerText.Trim())
        Assert.Equal("Activo/PostRadicacion", xRespuesta.SelectSingleNode("/RESPUESTA/ANTERIOR/@ESTADO").Value & "/" & xRespuesta.SelectSingleNode("/RESPUESTA/ANTERIOR/@SUBESTADO").Value)
    End Sub

    ' The demo application 910002, before radication: 500,000 over 6 months, and the bureau (its
    ' stand-in) not available; an application at a sub-state the engine has no phase for.
    <Fact>
    Public Sub Procesar_ValidaElBuroYLosRangosOInformaLaFaseDesconocida()
        Dim oGSQL As New RenveRex.GSQL(New RenveRex.FRNLorrinix("DEMO").getEmpresaBDat())
        Dim sPdfs As String = "SELECT COUNT(*) FROM FileSystem WHERE IdKatios='DEMO' AND IdProducto='910002' AND Tag='PDF DTC'"
        Dim iPdfs As Integer = CInt(oGSQL.sql_SeleccionValor(sPdfs))
        Dim xRespuesta As XmlDocument = New OriginarRN().procesar("SOLICITUDES", "910002", Xml(CATALOGO), Xml(ACCIONES), Xml("<RESPUESTA/>"), "DEMO")
        Assert.Equal("131,121,101,103", String.Join(",", xRespuesta.SelectNodes("/RESPUESTA/CAUSALES/CAUSAL/@ID").Cast(Of XmlNode).Select(Function(n) n.Value)))
        ' The bureau's report made a PDF and kept it among the application's files.
        Assert.Equal(iPdfs + 1, CInt(oGSQL.sql_SeleccionValor(sPdfs)))
        Assert.Equal("Rechazado/RechazoFabrica", Estado(xRespuesta))
        Dim xFase As XmlDocument = New OriginarRN().procesar("SOLICITUDES", "910003", Xml(CATALOGO), Xml(ACCIONES), Xml("<RESPUESTA/>"), "DEMO")
        Assert.Equal("<RESPUESTA><ERROR>2</ERROR><DESC>Digitalizacion</DESC></RESPUESTA>", xFase.OuterXml)
    End Sub

    <Fact>
    Public Sub ElSiguienteEstadoEsElDeLaCausalDeMayorPrioridad()
        Dim xRespuesta As XmlDocument = Siguiente("<CAUSAL ID='101'/><CAUSAL ID='140'/>", "PostAnalisis")
        Assert.Equal("Verificacion/Comite", Estado(xRespuesta))
        Assert.Equal("Politica general", xRespuesta.SelectSingleNode("//CAUSAL[@ID='140']/@DESCRIPCION").Value)
        Assert.Equal("Monto fuera de rango", xRespuesta.SelectSingleNode("//CAUSAL[@ID='101']/@DESCRIPCION").Value)
    End Sub

    <Fact>
    Public Sub LaCausal2EnPostAnalisisLlevaAlComite()
        Assert.Equal("Activo/Comite", Estado(Siguiente("<CAUSAL ID='101'/><CAUSAL ID='2'/>", "POSTANALISIS")))
    End Sub

    <Fact>
    Public Sub SinPrioridadDecidenElGrupoMenorOElEstadoDeLaFase()
        ' No causes: the phase's own next state.
        Assert.Equal("Activo/Radicacion", Estado(Siguiente("", "PREVALIDACION")))
        ' A group with no action for the phase: the group's own state.
        Assert.Equal("Rechazado/RechazoFabrica", Estado(Siguiente("<CAUSAL ID='140'/><CAUSAL ID='101'/>", "POSTRADICACION")))
        ' A group with no action at all: no change of state.
        Dim xError As XmlDocument = Siguiente("<CAUSAL ID='300'/>", "POSTRADICACION")
        Assert.Equal("1", xError.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        ' A phase that changes no state only describes the causes.
        Dim xSinCambio As XmlDocument = Siguiente("<CAUSAL ID='101'/>", "POSTRADICACION", False)
        Assert.Null(xSinCambio.SelectSingleNode("/RESPUESTA/SIGUIENTE"))
        Assert.Equal("Monto fuera de rango", xSinCambio.SelectSingleNode("//CAUSAL/@DESCRIPCION").Value)
    End Sub

    ' The report made into a PDF is procesar's (above); a stylesheet that is not there answers "Error".
    <Fact>
    Public Sub TransformarXml_SinHojaDeEstiloInformaError()
        Dim sCarpeta As String = Path.GetTempPath()
        Assert.Equal("Error", New OriginarRN().transformarXml(Xml("<ENVIO/>"), Path.Combine(sCarpeta, Guid.NewGuid().ToString("N") & ".xsl"), Path.Combine(sCarpeta, "INSPTemporal.pdf")))
    End Sub

    ' The demo application 910001 (db/013_Motor2.sql) asks for 20,000,000: the general policies
    ' (Motor1) read the applicant's birth date and add cause 303 for an amount over 1,000,000.
    <Fact>
    Public Sub Procesar_AplicaLasPoliticasGeneralesDelMotor1()
        Dim xRespuesta As XmlDocument = New OriginarRN().procesar("SOLICITUDES", "910001", Xml("<CAUSALES/>"), Xml("<ACCIONESGRUPO/>"), Xml("<RESPUESTA/>"), "DEMO")
        Assert.NotNull(xRespuesta.SelectSingleNode("/RESPUESTA/CAUSALES/CAUSAL[@ID='303']"))
    End Sub

    ' Causal 2 in POSTANALISIS sends the application to the committee wherever it stands among
    ' the causes, also ahead of a rejecting one.
    <Fact>
    Public Sub LaCausal2PrimeraEnPostAnalisisLlevaAlComite()
        Dim xCatalogo As XmlDocument = Xml("<CAUSALES><CAUSAL ID='101' Descripcion='Monto fuera de rango' Grupo='1'/><CAUSAL ID='2' Descripcion='Datos negativos' Grupo='2'/></CAUSALES>")
        Dim xAcciones As XmlDocument = Xml("<ACCIONESGRUPO>" &
            "<GRUPO ID='1' ESTADO='Rechazado' SUBESTADO='RechazoFabrica'><DETALLE SUBESTADO_OR='POSTANALISIS' ESTADO='Rechazado' SUBESTADO='Rechazo'/></GRUPO>" &
            "<GRUPO ID='2' ESTADO='Activo' SUBESTADO='Estudio'><DETALLE SUBESTADO_OR='POSTANALISIS' ESTADO='Verificacion' SUBESTADO='Comite'/></GRUPO>" &
            "<PRIORIZACION><ESTADO ESTADO='Rechazado' SUBESTADO='Rechazo' PRIORIDAD='2'/><ESTADO ESTADO='Verificacion' SUBESTADO='Comite' PRIORIDAD='1'/></PRIORIZACION>" &
            "</ACCIONESGRUPO>")
        Dim xCalculadas As XmlDocument = Xml("<RESPUESTA><CAUSALES><CAUSAL ID='2'/><CAUSAL ID='101'/></CAUSALES></RESPUESTA>")
        Dim xSig As XmlNode = New OriginarRN().complementarRespuesta(xCalculadas, xCatalogo, xAcciones, True, "POSTANALISIS", "Activo", "Radicacion").SelectSingleNode("/RESPUESTA/SIGUIENTE")
        Assert.Equal("Activo/Comite", xSig.Attributes("ESTADO").Value & "/" & xSig.Attributes("SUBESTADO").Value)
    End Sub

End Class
