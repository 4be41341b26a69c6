' Runs one step of a request's process and returns the outcome as an XML document. The step starts
' with oRN.procesar. Only for the "SOLICITUDES" type does it go on: setSolicitud rebuilds the
' shared goSolicitud from the stored request XML and the processing response, generarTrx looks up
' the transaction code for the state change in the process matrix, and lofachadaWeb posts one or
' two administrative transactions. ejecutarLogicaProcesosORG must run first on an instance because
' it fills loParametros and creates lofachadaWeb, which the other methods use. Failures inside its
' Try come back as a RESPUESTA document with ERROR 1 and a DESC, not as exceptions.
Imports System.Xml
Imports ElraZo
Imports PrisaDex

Public Class EjecutarProcesos

#Region "Private"
    ''' <summary>
    ''' Business-rules object. Its procesar result is read first, and its xSolicitud property is
    ''' read only after procesar has run.
    ''' </summary>
    Private oRN As New OriginarRN
    Private hmEmpresaTipoProceso As New Dictionary(Of String, XmlDocument) 'Cache de Tipos de proceso
    ''' <summary>
    ''' Built again on every call to ejecutarLogicaProcesosORG. envioMsgTexto calls it without a
    ''' check, so that method must only run after the facade exists.
    ''' </summary>
    Private lofachadaWeb As WE7Fachada.FachadaWeb
    ''' <summary>
    ''' Filled again at the start of each ejecutarLogicaProcesosORG call from the ADICIONALES input,
    ''' app settings and the two public fields below, then handed to the facade.
    ''' </summary>
    Public loParametros As New PrisaDex.Parametros
    ''' <summary>
    ''' Procesos and Perfil are copied into loParametros, so the caller must set them before calling
    ''' ejecutarLogicaProcesosORG.
    ''' </summary>
    Public Procesos As String
    Public Perfil As String

    ''' <summary>
    ''' Id of the causal being looked for. List.Find passes only the item to buscaCausal, so the id
    ''' is kept here. It must be set right before each Find.
    ''' </summary>
    Private NoCausalExist As String
    ''' <summary>
    ''' One request object per instance, reused across calls. setSolicitud overwrites most of its
    ''' fields, but Estado and EstadoP are written only when a next state is given, so they can keep
    ''' values from an earlier call.
    ''' </summary>
    Private goSolicitud As New Solicitud


#End Region

#Region "Publicos"

    ''' <summary>
    ''' Returns either the result of the last facade transaction or an ERROR document. For
    ''' SOLICITUDES every successful path leaves through an Exit Function inside the Select.
    ''' </summary>
    Public Function ejecutarLogicaProcesosORG(ByRef UT_TipoProceso As String, ByVal UTNumeroProceso As String, _
                                           ByVal isXCausales As XmlDocument, ByVal ixmlTablaProcesos As XmlDocument, _
                                           ByVal isXAcciones As XmlDocument, ByVal isXParam As XmlDocument, _
                                           ByVal xAdicionales As XmlDocument) As XmlDocument


        ' This runs before the Try. A missing IDKATIOS node makes InnerText throw, and that
        ' exception reaches the caller instead of becoming an ERROR document.
        loParametros.Carpeta = xAdicionales.SelectSingleNode("/ADICIONALES/IDKATIOS").InnerText
        loParametros.UsuarioActivo = System.Configuration.ConfigurationManager.AppSettings("UActivo")
        loParametros.TipoDocUsuarioActivo = System.Configuration.ConfigurationManager.AppSettings("TipoEjecucion")
        loParametros.Procesos = Procesos
        loParametros.URLStorage = System.Configuration.ConfigurationManager.AppSettings("URLStorage")
        loParametros.PerfilUsuario = Perfil
        ' The same folder value is passed for both constructor arguments. The facade then gets the
        ' filled parameter object.
        lofachadaWeb = New WE7Fachada.FachadaWeb(loParametros.Carpeta, loParametros.Carpeta)

        lofachadaWeb.locparametros = loParametros


        Dim xReturnORG As XmlDocument
        Dim xCausales As XmlDocument = New XmlDocument
        Dim xCategorias As XmlDocument = New XmlDocument
        Dim xReturn As XmlDocument
        Dim xSolicitud As XmlDocument = New XmlDocument
        Dim xError As XmlDocument = New XmlDocument

        'Cargar Datos de TA_PROCESOS 
        Trace.we7Trace.GetInstance.escribir(0, "ejecutarLogicaProcesosORG", "Entro: " & UT_TipoProceso & " " & UTNumeroProceso)
        ' An empty CATEGORIAS root, passed unchanged to every caja_AdministrativoSolicitud call
        ' below.
        xCategorias.LoadXml("<CATEGORIAS/>") 'Put the product additonal transition fields as we7 fields
        Try
            Trace.we7Trace.GetInstance.escribir(1, "ejecutarLogicaProcesosORG", "Va a llamar a Metodo Procesar")

            ' Any ERROR node in this response ends the method, and the response itself is returned
            ' to the caller.
            xReturn = oRN.procesar(UT_TipoProceso, UTNumeroProceso, isXCausales, isXAcciones, isXParam, loParametros.Carpeta)

            Trace.we7Trace.GetInstance.escribir(1, "ejecutarLogicaProcesosORG", "Procesar: " & xReturn.InnerXml)
            ' Read after procesar, which is what sets it. It becomes the stored request that
            ' setSolicitud parses.
            xSolicitud = oRN.xSolicitud
            If Not xReturn.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing Then
                Trace.we7Trace.GetInstance.escribir(0, "ejecutarLogicaProcesosORG", "Salio Error")
                ejecutarLogicaProcesosORG = xReturn
                Exit Function
            End If
            ' Only "SOLICITUDES" has a branch. Any other type falls through to the generic error
            ' after End Select.
            Select Case UT_TipoProceso
                Case "SOLICITUDES"

                    Dim sAcierta As String = ""
                    Dim bCausales As Boolean = False

                    Dim sA_Estado As String = ""
                    Dim sA_SubEstado As String = ""
                    Dim sS_Estado As String = ""
                    Dim sS_SubEstado As String = ""

                    Dim xAdicionalesLorrinix As New XmlDocument

                    If Not xReturn.SelectSingleNode("/RESPUESTA/ACIERTA") Is Nothing Then
                        sAcierta = xReturn.SelectSingleNode("/RESPUESTA/ACIERTA").InnerText
                    End If
                    If Not xReturn.SelectSingleNode("/RESPUESTA/CAUSALES/CAUSAL") Is Nothing Then
                        bCausales = True
                    End If
                    ' If ANTERIOR or SIGUIENTE is present without an ESTADO or SUBESTADO
                    ' attribute, InnerText on Nothing throws. The outer Catch then returns the
                    ' exception message.
                    If Not xReturn.SelectSingleNode("/RESPUESTA/ANTERIOR") Is Nothing Then
                        sA_Estado = xReturn.SelectSingleNode("/RESPUESTA/ANTERIOR").Attributes("ESTADO").InnerText
                        sA_SubEstado = xReturn.SelectSingleNode("/RESPUESTA/ANTERIOR").Attributes("SUBESTADO").InnerText
                    End If

                    If Not xReturn.SelectSingleNode("/RESPUESTA/SIGUIENTE") Is Nothing Then
                        sS_Estado = xReturn.SelectSingleNode("/RESPUESTA/SIGUIENTE").Attributes("ESTADO").InnerText
                        sS_SubEstado = xReturn.SelectSingleNode("/RESPUESTA/SIGUIENTE").Attributes("SUBESTADO").InnerText
                    End If

                    ' Lookup object built on the same folder as the facade.
                    Dim FR As RenveRex.FRNLorrinix
                    FR = New RenveRex.FRNLorrinix(loParametros.Carpeta)
                    ' Only the presence of an ERROR node matters here. On error, the caller
                    ' receives the lookup response.
                    xCausales = FR.empresa_SolicitudesSinAsignar("", "", "-1", "", UTNumeroProceso, "", "")

                    ' An ERROR in the lookup ends the step before any request is built.
                    If Not xCausales.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing Then
                        Trace.we7Trace.GetInstance.escribir(0, "ejecutarLogicaProcesosORG", "Salio Error " & xReturn.InnerXml)
                        ejecutarLogicaProcesosORG = xCausales
                        Exit Function
                    End If

                    ' setSolicitud returns False when reading the stored request or the response
                    ' throws. In that case no transaction is posted.
                    If setSolicitud(UTNumeroProceso, xSolicitud, xReturn) Then
                        ' A state change needs both the next state and the next substate. For
                        ' example, SIGUIENTE with ESTADO "X" and SUBESTADO "" takes the plain
                        ' update path below.
                        If sS_Estado <> "" And sS_SubEstado <> "" Then
                            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
                            'Si el estado siguiente ya no corresponde a este
                            ' proceso se debe cambiar el estado y pasar al nuevo 
                            ' estado
                            ''''''''  
                            Dim sTrx As String
                            ' The code is used as the transaction argument of the second posting.
                            ' "NoOk" means the matrix has no row for this transition.
                            sTrx = generarTrx(ixmlTablaProcesos, sA_Estado, sA_SubEstado, sS_Estado, sS_SubEstado)
                            If sTrx <> "NoOk" Then
                                Try
                                    ' Two postings run in order: "ADSL" with "0500" and a final
                                    ' False, then "AESL" with the matrix code and True. If the
                                    ' first throws, the inner Catch returns its own error and the
                                    ' second never runs. Exceptions from the second go to the
                                    ' Catch that names AESL.
                                    Try
                                        xReturnORG = lofachadaWeb.caja_AdministrativoSolicitud(Now.Date, goSolicitud.TDocFuncionarioA, goSolicitud.NDocFuncionarioA, sS_SubEstado, xCategorias, 0, "6901", loParametros.Carpeta, "ADSL" _
                                        , 0, "0500", UTNumeroProceso, goSolicitud, xAdicionalesLorrinix, False)
                                    Catch ex As Exception
                                        xError.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESC>Error al procesar transaccion ADSL " & ex.Message & "</DESC></RESPUESTA>")
                                        Trace.we7Trace.GetInstance.escribir(0, "ejecutarLogicaProcesosORG", "Salio Error " & ex.Message)
                                        ejecutarLogicaProcesosORG = xError
                                        Exit Function
                                    End Try
                                    xReturnORG = lofachadaWeb.caja_AdministrativoSolicitud(Now.Date, goSolicitud.TDocFuncionarioA, goSolicitud.NDocFuncionarioA, sS_SubEstado, xCategorias, 0, "6901", loParametros.Carpeta, "AESL" _
                                    , 0, sTrx, UTNumeroProceso, goSolicitud, xAdicionalesLorrinix, True)
                                    Trace.we7Trace.GetInstance.escribir(0, "ejecutarLogicaProcesosORG", "Salio OK AESL")
                                    ' envio de Correos y sms
                                    Try
                                        ' Sending the text message is best effort. A failure is
                                        ' only traced, and the AESL result is still returned.
                                        envioMsgTexto(UTNumeroProceso, sS_SubEstado, "3000000000")
                                    Catch ex As Exception
                                        Trace.we7Trace.GetInstance.escribir(0, "ejecutarLogicaProcesosORG", "Error envio SMS " & ex.Message)
                                    End Try
                                    ejecutarLogicaProcesosORG = xReturnORG
                                    Exit Function
                                Catch ex As Exception
                                    xError.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESC>Error al procesar transaccion AESL " & ex.Message & "</DESC></RESPUESTA>")
                                    Trace.we7Trace.GetInstance.escribir(0, "ejecutarLogicaProcesosORG", "Salio Error " & ex.Message)
                                    ejecutarLogicaProcesosORG = xError
                                    Exit Function
                                End Try
                            Else
                                ' The DESC carries the whole processing response so the rejected
                                ' transition can be seen.
                                xError.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESC>No es posible pasar al estado indicado segun la matriz de procesos " & xReturn.InnerXml & " </DESC></RESPUESTA>")
                                Trace.we7Trace.GetInstance.escribir(0, "ejecutarLogicaProcesosORG", "Salio Error No es posible pasar al estado indicado segun la matriz de procesos")
                                ejecutarLogicaProcesosORG = xError
                                Exit Function
                            End If
                        Else
                            ' Update-only path: a single "ADSL" posting with "500" and True.
                            ' sS_SubEstado may be empty or only partly set here.
                            Try
                                'este llamado debe ser el de actualizar solicitudes
                                xReturnORG = lofachadaWeb.caja_AdministrativoSolicitud(Now.Date, goSolicitud.TDocFuncionarioA, goSolicitud.NDocFuncionarioA, sS_SubEstado, xCategorias, 0, "6901", loParametros.Carpeta, "ADSL" _
                                    , 0, "500", UTNumeroProceso, goSolicitud, xAdicionalesLorrinix, True)
                                Trace.we7Trace.GetInstance.escribir(0, "ejecutarLogicaProcesosORG", "Salio OK ADSL Actualizo la Solicitud")
                                ejecutarLogicaProcesosORG = xReturnORG
                                Exit Function
                            Catch ex As Exception
                                xError.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESC>Error al procesar transaccion ADSL " & ex.Message & " </DESC></RESPUESTA>")
                                Trace.we7Trace.GetInstance.escribir(0, "ejecutarLogicaProcesosORG", "Salio Error " & ex.Message)
                                ejecutarLogicaProcesosORG = xError
                                Exit Function
                            End Try
                        End If
                    Else
                        ' Reached when setSolicitud returned False.
                        xError.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESC>Error al crear y modificar la solicitud</DESC></RESPUESTA>")
                        Trace.we7Trace.GetInstance.escribir(0, "ejecutarLogicaProcesosORG", "Salio Error al crear y modificar la solicitud (1)")
                        ejecutarLogicaProcesosORG = xError
                        Exit Function
                    End If
            End Select
            ' Reached only when UT_TipoProceso is not "SOLICITUDES", because every SOLICITUDES
            ' path exits earlier.
            xError.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESC>Error al crear y modificar la solicitud</DESC></RESPUESTA>")
            Trace.we7Trace.GetInstance.escribir(0, "ejecutarLogicaProcesosORG", "Salio Error al crear y modificar la solicitud(2)")
            ejecutarLogicaProcesosORG = xError

        Catch ex As Exception
            ' Catches exceptions from procesar, the lookup, XML attribute reads and the simulation
            ' setup that were not handled further in.
            xError.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESC>" & ex.Message & "</DESC></RESPUESTA>")
            Trace.we7Trace.GetInstance.escribir(0, "ejecutarLogicaProcesosORG", "Salio Error " & ex.Message)
            ejecutarLogicaProcesosORG = xError
            Exit Function
        End Try


    End Function


    ''' <summary>
    ''' Posts a fixed rejection text through the facade's "SMS" operation to the given number when
    ''' all three conditions below hold.
    ''' </summary>
    Private Sub envioMsgTexto(ByVal piSolicitud As String, ByVal piSubEstado As String, ByVal piCelDestino As String)

        Dim bEnvio As Boolean = False

        Dim sSMSMsg As String = "Solicitud No " & piSolicitud & " fue Rechazada"
        Dim xAdicionales As New XmlDocument
        Dim xReturn As New XmlDocument

        xAdicionales.LoadXml("<RESPUESTA/>")
        bEnvio = False

        Try
            ' Reads the bMsgTexto app setting. A value that cannot convert to Boolean ends in the
            ' Catch, so sending stays off.
            bEnvio = CType(System.Configuration.ConfigurationManager.AppSettings("bMsgTexto"), Boolean)
        Catch ex As Exception
            bEnvio = False
        End Try

        ' All three must hold: sending is enabled, the substate lowercased is "rechazofabrica" or
        ' "rechazo", and the day of the month is 26 or later. So a rejection on day 25 sends
        ' nothing, and one on day 26 sends.
        If bEnvio And (piSubEstado.ToLower = "rechazofabrica" Or piSubEstado.ToLower = "rechazo") And Now.Day > 25 Then

            ' Formatting Now to text and converting it back to Date drops the time part before
            ' posting.
            xReturn = lofachadaWeb.caja_Administrativo(CType(Format(Now, "yyyy/MM/dd"), Date), "1" _
                                            , "12345678", sSMSMsg, xAdicionales, 0, "6901", "SMS", piCelDestino, 0, "0031", "")

            Dim adminEnviarMsg As New WE7Fachada.AdminXml(xReturn)


        End If
    End Sub

    ''' <summary>
    ''' Fills goSolicitud from the stored request and the processing response, then refreshes the
    ''' installment through a loan simulation. It returns False only when something before the
    ''' simulation throws.
    ''' </summary>
    Private Function setSolicitud(ByVal psNumeroProceso As String, ByVal ixSolicitud As XmlDocument, ByVal xCausales As XmlDocument) As Boolean
        Dim bRetorno As Boolean = True
        Dim lnum As Double

        Trace.we7Trace.GetInstance.escribir(0, "setSolicitud", "Entro")
        Try
            Dim xCausalesSoli As XmlDocument
            Dim oCausales As Causales
            Dim aCausales As List(Of Causales)
            Dim aCausalesTemp As List(Of Causales)
            Dim FR As RenveRex.FRNLorrinix
            Dim prestamo As CPRSTSM
            Dim acierta As String
            Dim fechaDoc As String
            Dim xAdicionales As XmlDocument
            Dim strAdicionales As String


            xCausalesSoli = New XmlDocument
            aCausales = New List(Of Causales)
            aCausalesTemp = New List(Of Causales)
            ' Cleared so a leftover id from an earlier call cannot match.
            NoCausalExist = ""
            goSolicitud.IdSolicitud = psNumeroProceso
            ' The Causales attribute holds XML as text, so it is parsed into a second document.
            ' That document has a CAUSALES root with CAUSALES children.
            xCausalesSoli.LoadXml(ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@Causales").InnerText)
            For Each xNodeCausalSol As XmlNode In xCausalesSoli.SelectNodes("/CAUSALES/CAUSALES")
                If Not xNodeCausalSol Is Nothing Then
                    ' Must be set before Find, because buscaCausal compares each list item against
                    ' this field.
                    NoCausalExist = xNodeCausalSol.Attributes("NoCausal").InnerText
                    ' Find returns the first item with the same NoCausal, or Nothing. A repeated
                    ' id in the stored list therefore keeps only its first entry.
                    oCausales = aCausales.Find(AddressOf buscaCausal)
                    If oCausales Is Nothing Then
                        ''Crear causal siempre presente
                        oCausales = New Causales
                        ' Defaults are "ACTIVO", "PENDIENTE" and empty observations. Each is
                        ' replaced when the stored node has the matching attribute. Detalle is set
                        ' only when its attribute exists.
                        oCausales.Chequeado = True
                        oCausales.Estado = "ACTIVO"
                        If Not xNodeCausalSol.Attributes("Estado") Is Nothing Then
                            oCausales.Estado = xNodeCausalSol.Attributes("Estado").InnerText
                        End If
                        oCausales.Descripcion = "PENDIENTE"
                        If Not xNodeCausalSol.Attributes("Descripcion") Is Nothing Then
                            oCausales.Descripcion = xNodeCausalSol.Attributes("Descripcion").InnerText
                        End If
                        If Not xNodeCausalSol.Attributes("Detalle") Is Nothing Then
                            oCausales.Detalle = xNodeCausalSol.Attributes("Detalle").InnerText
                        End If
                        oCausales.NoCausal = NoCausalExist
                        oCausales.Observaciones = ""
                        If Not xNodeCausalSol.Attributes("Observaciones") Is Nothing Then
                            oCausales.Observaciones = xNodeCausalSol.Attributes("Observaciones").InnerText
                        End If
                        aCausales.Add(oCausales)
                    End If
                End If
            Next
            ' Causals returned by processing. Each needs an ID attribute; a missing one throws,
            ' and setSolicitud returns False.
            For Each xNodeCausales As XmlNode In xCausales.SelectNodes("/RESPUESTA/CAUSALES/CAUSAL")
                ''ininicializar variables del for
                Dim sDesc As String = ""
                Dim sDetalle As String = ""
                If Not xNodeCausales Is Nothing Then
                    NoCausalExist = xNodeCausales.Attributes("ID").InnerText
                    If Not xNodeCausales.Attributes("DESCRIPCION") Is Nothing Then
                        sDesc = xNodeCausales.Attributes("DESCRIPCION").InnerText
                    End If
                    If Not xNodeCausales.Attributes("DETALLE") Is Nothing Then
                        sDetalle = xNodeCausales.Attributes("DETALLE").InnerText
                    End If
                    oCausales = aCausales.Find(AddressOf buscaCausal)
                    ' A causal not already stored goes into both lists, so aCausalesTemp ends up
                    ' holding only the causals that are new in this response.
                    If oCausales Is Nothing Then
                        ''Crear causal siempre presente
                        oCausales = New Causales
                        oCausales.Chequeado = True
                        oCausales.Estado = "Activo"
                        oCausales.NoCausal = NoCausalExist
                        oCausales.Descripcion = sDesc
                        oCausales.Observaciones = ""
                        oCausales.Detalle = sDetalle
                        aCausales.Add(oCausales)
                        aCausalesTemp.Add(oCausales)
                    Else
                        ' For a causal already in the list, its detail is appended unless already
                        ' contained. For example, "A1" plus "B2" becomes "A1B2", while "A1" plus
                        ' "A1" stays "A1". An empty sDetalle is always contained, so it changes
                        ' nothing.
                        If Not oCausales.Detalle.Contains(sDetalle) Then
                            oCausales.Detalle &= sDetalle
                        End If
                    End If
                End If
            Next
            Dim sSiguienteEstado As String = ""
            Dim ssiguiteSubEstado As String = ""
            ' Both values are trimmed. They are applied to goSolicitud only when both are
            ' non-empty.
            If Not xCausales.SelectSingleNode("/RESPUESTA/SIGUIENTE/@ESTADO") Is Nothing Then
                sSiguienteEstado = xCausales.SelectSingleNode("/RESPUESTA/SIGUIENTE/@ESTADO").InnerText.Trim
            End If
            If Not xCausales.SelectSingleNode("/RESPUESTA/SIGUIENTE/@SUBESTADO") Is Nothing Then
                ssiguiteSubEstado = xCausales.SelectSingleNode("/RESPUESTA/SIGUIENTE/@SUBESTADO").InnerText.Trim
            End If

            acierta = ""
            fechaDoc = ""
            If Not xCausales.SelectSingleNode("/RESPUESTA/ACIERTA") Is Nothing Then
                acierta = xCausales.SelectSingleNode("/RESPUESTA/ACIERTA").InnerText.Trim
            End If
            If Not xCausales.SelectSingleNode("/RESPUESTA/FECHADOC") Is Nothing Then
                fechaDoc = xCausales.SelectSingleNode("/RESPUESTA/FECHADOC").InnerText.Trim
            End If

            'Crear Actualizar ADICIONALES
            'Agrega a Adicionales de la solicitud
            xAdicionales = New XmlDocument
            Dim xAdicionalesProc As New XmlDocument
            ' The presence check looks for an ADICIONALES child, and then the whole inner XML of
            ' ADICIONALESGRUPO is loaded. LoadXml needs that content to be a single root element.
            If Not xCausales.SelectSingleNode("/RESPUESTA/ADICIONALESGRUPO/ADICIONALES") Is Nothing Then
                xAdicionales.LoadXml(xCausales.SelectSingleNode("/RESPUESTA/ADICIONALESGRUPO").InnerXml)
            Else
                xAdicionales.LoadXml("<ADICIONALES/>")
            End If
            'Crea Nodos de Transicion a XML de Adicionales de la solicitd de SOA
            strAdicionales = ""
            ' The acierta value is written only when non-empty. FECHEXP is updated or added only
            ' together with it.
            If Len(acierta) > 0 Then
                'Actualiza nodo acierta de adicional
                Dim oNodoAc As XmlNode
                ' The path is relative to the document, so it matches the ADICIONALES root. If the
                ' ADCN exists but has no Valor attribute, GetNamedItem returns Nothing and the
                ' assignment throws.
                oNodoAc = xAdicionales.SelectSingleNode("ADICIONALES/GRUPO[@ID='Datacredito']/ADCN[@codigo='Acierta']")
                If Not oNodoAc Is Nothing Then
                    Dim attAcierta As XmlAttribute
                    attAcierta = oNodoAc.Attributes.GetNamedItem("Valor")
                    attAcierta.Value = acierta
                    'Actualiza nodo acierta de adicional FECHEXP
                    If Len(fechaDoc) > 0 Then
                        Dim oNodoFechaExp As XmlNode
                        oNodoFechaExp = xAdicionales.SelectSingleNode("ADICIONALES/GRUPO[@ID='Datacredito']/ADCN[@codigo='FECHEXP']")
                        If Not oNodoFechaExp Is Nothing Then
                            Dim attFechaExp As XmlAttribute
                            attFechaExp = oNodoFechaExp.Attributes.GetNamedItem("Valor")
                            attFechaExp.Value = fechaDoc
                        End If
                    End If
                Else
                    'Agrega nodo acierta a adicionales de SOA
                    strAdicionales = "<GRUPO DESCRIPCION='Datacredito' ID='Datacredito' TABNombre=''>"
                    strAdicionales = strAdicionales & "<ADCN codigo='Acierta' TIPO='TXT' DescripcionV='" & acierta & "' Valor='" & acierta & "'/>"
                    'agrega Adiciona de FECHEXP
                    If Len(fechaDoc) > 0 Then
                        strAdicionales = strAdicionales & "<ADCN codigo='FECHEXP' TIPO='TXT' DescripcionV='" & fechaDoc & "' Valor='" & fechaDoc & "'/>"
                    End If
                    strAdicionales = strAdicionales & "</GRUPO>"
                End If
            End If


            Dim FONDEAD As String = ""
            If Not xCausales.SelectSingleNode("/RESPUESTA/FOND") Is Nothing Then
                ' InnerXml is taken, not InnerText, so any markup inside FOND is kept as text in
                ' the value.
                FONDEAD = xCausales.SelectSingleNode("/RESPUESTA/FOND").InnerXml.Trim
            End If
            'Actualiza Grupo VentaCartera
            If Len(FONDEAD) > 0 Then
                Dim oNodoAc As XmlNode
                ' Same update-or-add pattern as Acierta, for the FONDEAD entry of the 'Venta
                ' Cartera' group.
                oNodoAc = xAdicionales.SelectSingleNode("ADICIONALES/GRUPO[@ID='Venta Cartera']/ADCN[@codigo='FONDEAD']")
                If Not oNodoAc Is Nothing Then
                    Dim attFondead As XmlAttribute
                    attFondead = oNodoAc.Attributes.GetNamedItem("Valor")
                    attFondead.Value = FONDEAD
                Else
                    'Agrega grupo FONDEAD
                    strAdicionales = strAdicionales & "<GRUPO DESCRIPCION='Venta Cartera' ID='Venta Cartera' TABNombre=''>"
                    strAdicionales = strAdicionales & "<ADCN codigo='FONDEAD' TIPO='TXT' DescripcionV='" & FONDEAD & "' Valor='" & FONDEAD & "'/>"
                    strAdicionales = strAdicionales & "</GRUPO>"

                End If
            End If
            ' strAdicionales may hold several GRUPO elements. They are wrapped in a single root
            ' element for LoadXml, and each one is imported.
            If strAdicionales.Length > 0 Then
                xAdicionalesProc.LoadXml("<ADICIONALES>" & strAdicionales & "</ADICIONALES>")
                ' The groups were parsed in a separate document, so ImportNode with deep set to
                ' True copies each one in before it can be appended.
                For Each xNodeGrupo As XmlNode In xAdicionalesProc.DocumentElement.ChildNodes
                    Dim xNodeAdicional As XmlNode = xAdicionales.ImportNode(xNodeGrupo, True)
                    xAdicionales.SelectSingleNode("ADICIONALES").AppendChild(xNodeAdicional)
                Next
            End If

            'GUARDAR LLENAR LA SOLICITUD EN MEMORIA'-------------------------
            goSolicitud.Adicionales = xAdicionales.SelectSingleNode("ADICIONALES").OuterXml
            ' Adicionales is stored as the outer XML text of the merged root. The two causal lists
            ' are stored as built above.
            goSolicitud.Causales = aCausales
            goSolicitud.CausalesTemp = aCausalesTemp
            goSolicitud.Comercial = ""
            ' From here on, each attribute read without a presence check must exist in the stored
            ' request. A missing one throws, and setSolicitud returns False. A failed numeric or
            ' date conversion has the same effect.
            goSolicitud.Descripcion = ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@Descripcion").InnerText
            goSolicitud.Dias = CType(ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@Dias").InnerText, Integer)
            goSolicitud.EstadoA = ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@Estado").InnerText
            goSolicitud.EstadoPA = ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@EstadoP").InnerText
            ' The previous state is always copied from the stored request. The new state is set
            ' only when processing gave both parts.
            If sSiguienteEstado <> "" And ssiguiteSubEstado <> "" Then
                goSolicitud.Estado = ssiguiteSubEstado
                goSolicitud.EstadoP = sSiguienteEstado
            End If
            goSolicitud.Fecha = CType(ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@Fecha").InnerText, Date)
            goSolicitud.IdLorrinix = ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@IdLorrinix").InnerText
            lnum = 2.17
            ' An INTERES value in the processing response takes precedence over the rate stored
            ' with the request.
            If Not xCausales.SelectSingleNode("/RESPUESTA/INTERES") Is Nothing Then
                lnum = CType(xCausales.SelectSingleNode("/RESPUESTA/INTERES").InnerText, Double)
            Else
                lnum = CType(ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@Interes").InnerText, Double)
            End If
            goSolicitud.Interes = lnum
            goSolicitud.NDoc = ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@NDoc").InnerText
            goSolicitud.NDocFuncionarioA = ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@NDocFuncionarioA").InnerText
            If Not ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@PGCodigo") Is Nothing Then
                goSolicitud.PGCodigo = ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@PGCodigo").InnerText
            End If
            goSolicitud.Plazo = CType(ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@Plazo").InnerText, Integer)
            goSolicitud.Producto = ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@Producto").InnerText
            goSolicitud.SEGFactor = CType(ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@SEGFactor").InnerText, Integer)
            'Solidarios y solicitud, Multiproducto        
            goSolicitud.Solidarios = ixSolicitud.SelectSingleNode("/SolicitudesxFondo/XMLSolidarios/SOLIDARIOS").OuterXml
            goSolicitud.TDoc = ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@TDoc").InnerText
            goSolicitud.TDocFuncionarioA = ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@TDocFuncionarioA").InnerText
            goSolicitud.Valor = CType(ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@Valor").InnerText, Double)
            goSolicitud.Valoradmin = CType(ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@ValorAdmin").InnerText, Double)
            goSolicitud.ValorCuota = CType(ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@ValorCuota").InnerText, Double)
            goSolicitud.ValorSeguro = CType(ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@ValorSeguro").InnerText, Double)
            ' datos de desembolso
            goSolicitud.CuentaDesembolso = ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@CuentaDesembolso").InnerText
            goSolicitud.TipoDesembolso = ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@TipoDesembolso").InnerText
            'fin datos de desembolso

            goSolicitud.KAsociada = ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@KAsociada").InnerText

            goSolicitud.Comercial = ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@Comercial").InnerText
            goSolicitud.OFCodigo = ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@OFCodigo").InnerText
            goSolicitud.PGCodigo = ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@PGCodigo").InnerText
            goSolicitud.Cargos = ixSolicitud.SelectSingleNode("/SolicitudesxFondo/@XCARGOS").InnerText
            'GUARDAR LA SOLICITUD EN MEMORIA'-------------------------
            '-----------------------------------------------------
            'LIQUIDAR PRESTAMO
            FR = New RenveRex.FRNLorrinix(loParametros.Carpeta)

            Dim xReturn As New XmlDocument
            ' The loan to simulate is built from the values just read: product, term, requested
            ' and initial capital equal to Valor, and the chosen rate.
            prestamo = New CPRSTSM(loParametros.Carpeta, loParametros.UsuarioActivo)
            prestamo.Ctivo = 0
            prestamo.Producto = goSolicitud.Producto
            prestamo.Plazo = goSolicitud.Plazo
            prestamo.IdEstado = "ACTIVO"
            prestamo.CapitalSolicitado = goSolicitud.Valor
            prestamo.CapitalInicial = goSolicitud.Valor
            prestamo.Interes = goSolicitud.Interes
            Try
                Trace.we7Trace.GetInstance.escribir(0, "setSolicitud", "Entro a Simulacion")
                ' Errors in the simulation are only traced. They do not make setSolicitud fail,
                ' and ValorCuota keeps the stored value unless a VCuotaTotal node comes back.
                xReturn = FR.prestamos_Simulacion(loParametros.TipoDocUsuarioActivo, loParametros.UsuarioActivo, loParametros.URLStorage, prestamo.TraerPlanXML.OuterXml, "", "")
                If Not xReturn Is Nothing AndAlso Not xReturn.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaTotal") Is Nothing Then
                    goSolicitud.ValorCuota = CType(xReturn.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaTotal").InnerText, Double)
                    Trace.we7Trace.GetInstance.escribir(0, "setSolicitud", "Nuevo valor e Cuota:" & xReturn.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaTotal").InnerText)
                Else
                    Trace.we7Trace.GetInstance.escribir(0, "setSolicitud", "No hubo tasa para actualizar")
                End If
            Catch ex As Exception
                Trace.we7Trace.GetInstance.escribir(0, "setSolicitud", "salio error a Simulacion:" & ex.Message)
            End Try
        Catch ex As Exception
            ' goSolicitud may be partly filled at this point. Fields set before the failure keep
            ' their new values.
            bRetorno = False
        End Try


        Return bRetorno
    End Function

    ''' <summary>
    ''' Finds the TRX attribute of the matrix row whose principal state, origin state, origin
    ''' substate and destination match the transition. The first matching row wins.
    ''' </summary>
    Private Function generarTrx(ByVal piXMatrizProceso As XmlDocument, ByVal piEstadoA As String, ByVal piSubEstadoA As String, ByVal piEstadoS As String, ByVal piSubEstadoS As String) As String
        Dim sTrx As String = String.Empty
        Try
            Dim sExp As String
            ' All four values are uppercased, so the matrix attributes must be stored in upper
            ' case to match. For example, states "b" from "a" and substates "y" from "x" give the
            ' filter EPPAL='B', EORIGEN='A', SORIGEN='X', DESTINO='Y'.
            sExp = "/RESPUESTA/PRS[@EPPAL='" & UCase(piEstadoS) & "' and @EORIGEN = '" & UCase(piEstadoA) & "'"
            sExp += " and @SORIGEN = '" & UCase(piSubEstadoA) & "' and @DESTINO = '" & UCase(piSubEstadoS) & "']/@TRX"
            If Not piXMatrizProceso.SelectSingleNode(sExp) Is Nothing Then
                sTrx = piXMatrizProceso.SelectSingleNode(sExp).InnerText
            Else
                ' No matching row yields "NoOk". So does any exception while evaluating the
                ' expression, such as a value containing an apostrophe that breaks the quoting.
                sTrx = "NoOk"
            End If
        Catch ex As Exception
            sTrx = "NoOk"
        End Try
        Return sTrx
    End Function


    ''' <summary>
    ''' Predicate for List.Find. It compares the item's NoCausal with the NoCausalExist field, which
    ''' setSolicitud sets before each search.
    ''' </summary>
    Private Function buscaCausal(ByVal pi_oCausal As Causales) As Boolean
        Dim retorno As Boolean = False
        If (pi_oCausal.NoCausal = NoCausalExist) Then
            retorno = True
        End If
        Return retorno
    End Function
#End Region

End Class
