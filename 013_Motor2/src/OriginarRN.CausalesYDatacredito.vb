' Turns a request's causals and a credit report into CAUSAL XML fragments, and decides the next
' state and substate for a process. PrioridadGrupo and complementarRespuesta form one pipeline.
' complementarRespuesta calls PrioridadGrupo first, which picks the target with the smallest
' priority among the causals' groups. complementarRespuesta falls back to choosing by the lowest
' group number only when PrioridadGrupo answers with a RESPUESTA of ERROR. Both annotate the
' caller's xCausalesCalculadas in place and append a SIGUIENTE element to its root, while the
' other helpers compute ages and month spans, test membership in code lists, read a user's
' processes and list a process's stored causals.
Imports System.Security.Cryptography
Imports System.Web
Imports System.Xml.Serialization
Imports System.Xml



Imports Motor2.OriginarRN

Imports WE7Fachada





Partial Public Class OriginarRN
#Region "ATRIBUTOS"
#End Region
#Region "FUNCIONES PRIVADAS"
    ''' <summary>
    ''' Appends a fixed set of code strings to the caller's list without clearing it first, so
    ''' calling it twice leaves duplicates. getValidacion_Opciones is the matching membership test
    ''' against such a list.
    ''' </summary>
    Private Sub cargaPagaduriasDocentes(ByRef pi_arrOpciones As ArrayList)
        pi_arrOpciones.Add("42")
        pi_arrOpciones.Add("46")
        pi_arrOpciones.Add("61")
        pi_arrOpciones.Add("65")
        pi_arrOpciones.Add("77")
        pi_arrOpciones.Add("82")
        pi_arrOpciones.Add("85")
        pi_arrOpciones.Add("88")
        pi_arrOpciones.Add("98")
        pi_arrOpciones.Add("99")
        pi_arrOpciones.Add("100")
        pi_arrOpciones.Add("112")
        pi_arrOpciones.Add("114")
        pi_arrOpciones.Add("115")
        pi_arrOpciones.Add("124")
        pi_arrOpciones.Add("130")
        pi_arrOpciones.Add("131")
        pi_arrOpciones.Add("134")
        pi_arrOpciones.Add("156")
        pi_arrOpciones.Add("181")
        pi_arrOpciones.Add("198")
        pi_arrOpciones.Add("203")
        pi_arrOpciones.Add("208")
        pi_arrOpciones.Add("219")
        pi_arrOpciones.Add("230")
        pi_arrOpciones.Add("238")
        pi_arrOpciones.Add("241")
        pi_arrOpciones.Add("242")
        pi_arrOpciones.Add("243")
        pi_arrOpciones.Add("244")
        pi_arrOpciones.Add("245")
        pi_arrOpciones.Add("246")
        pi_arrOpciones.Add("247")
        pi_arrOpciones.Add("248")
        pi_arrOpciones.Add("253")
        pi_arrOpciones.Add("254")
        pi_arrOpciones.Add("278")
        pi_arrOpciones.Add("283")
        pi_arrOpciones.Add("294")
        pi_arrOpciones.Add("308")
        pi_arrOpciones.Add("322")
        pi_arrOpciones.Add("366")
        pi_arrOpciones.Add("378")
        pi_arrOpciones.Add("379")
        pi_arrOpciones.Add("399")
        pi_arrOpciones.Add("400")
        pi_arrOpciones.Add("401")
        pi_arrOpciones.Add("404")
        pi_arrOpciones.Add("405")
        pi_arrOpciones.Add("406")
        pi_arrOpciones.Add("409")
        pi_arrOpciones.Add("410")
        pi_arrOpciones.Add("411")
        pi_arrOpciones.Add("431")
        pi_arrOpciones.Add("434")

    End Sub
    ''' <summary>
    ''' Needs both NDocFuncionario and TDocFuncionario on the SolicitudesxFondo root, but only the
    ''' number is used for the lookup. Returns "Garantia" or "Analisis" from the user's process
    ''' list. Returns "" when an attribute or the Procesos list is missing, the number is blank,
    ''' neither process is listed, or anything throws.
    ''' </summary>
    Private Function validaSolicitudesGarantiaAnalisis(ByVal bvXSolicitudes As XmlDocument) As String
        Trace.we7Trace.GetInstance.escribir(0, "validaSolicitudesGarantiaAnalisis", "Entro: ")
        Dim procesosFuncionario() As String
        Dim vsRta As String = ""
        Dim lsNoDeDocumentoUsuario As String
        Dim lsResXML As String
        Dim loRes As New XmlDocument

        If Not bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@NDocFuncionario") _
            Is Nothing And Not bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@TDocFuncionario") Is Nothing Then
            Try
                lsNoDeDocumentoUsuario = bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@NDocFuncionario").InnerText.Trim
                If Len(lsNoDeDocumentoUsuario) = 0 Then
                    Return vsRta
                End If
                loRes = lofachadaWeb.usuariosSistema_listaXdoc(lsNoDeDocumentoUsuario)
                If loRes.SelectSingleNode("/RESPUESTA/Comerciales/@Procesos") Is Nothing Then
                    Return vsRta
                Else
                    lsResXML = loRes.SelectSingleNode("/RESPUESTA/Comerciales/@Procesos").InnerText

                    ' Procesos is a comma-separated list; getTestProceso trims each entry and
                    ' ignores case, so " analisis ,GARANTIA" matches both names.
                    procesosFuncionario = lsResXML.Split(",")
                    ' Garantia is tested first, so a user holding both processes gets "Garantia".
                    If getTestProceso(procesosFuncionario, "Garantia") = True Then
                        Trace.we7Trace.GetInstance.escribir(0, "validaSolicitudesGarantiaAnalisis", "Salio OK: Garantias")
                        Return "Garantia"
                    End If

                    If getTestProceso(procesosFuncionario, "Analisis") = True Then
                        Trace.we7Trace.GetInstance.escribir(0, "validaSolicitudesGarantiaAnalisis", "Salio OK: Analisis")
                        Return "Analisis"
                    End If

                End If
            Catch ex As Exception
                Trace.we7Trace.GetInstance.escribir(0, "validaSolicitudesGarantiaAnalisis", "Salio ERROR: " & ex.Message)
                Return ""
            End Try
        End If

        Return vsRta
    End Function
    ''' <summary>
    ''' Returns "Analisis" on every path, whatever the two documents hold.
    ''' </summary>
    Private Function validaSolicitudesPostGarantia(ByVal bvXSolicitudes As XmlDocument, piXEstadoProceso As XmlDocument) As String
        Try

            Return "Analisis"

        Catch ex As Exception
            Return "Analisis"
        End Try
    End Function

    ''' <summary>
    ''' Loads the causals stored for numeroProceso, drops those whose ESTADO is SUBSANADO, and
    ''' returns the rest as an XML string under a CAUSALES root. When no rows remain, the result is
    ''' an empty CAUSALES element.
    ''' </summary>
    Private Function validaSolicitudesPostAnalisis(numeroProceso As String, ByVal bvXSolicitudes As XmlDocument, piXEstadoProceso As XmlDocument) As String

        Dim Salida As String = ""
        Dim xrtxRta As New XmlDocument
        Dim loFachada As FachadaSr

        loFachada = New FachadaSr(loParametros.Carpeta)

        Salida = loFachada.EjecutaQueryString(armarConsultaCausalesProc(loParametros.Carpeta, numeroProceso))

        ' FOR XML AUTO returns a run of sibling CAUSAL elements with no single root, so one is
        ' wrapped around them before LoadXml can parse it.
        Salida = "<" & "CAUSALES" & ">" & Salida & "" & "</" & "CAUSALES" & ">"

        xrtxRta.LoadXml(Salida)

        Dim lnCAUSALES As XmlNodeList = xrtxRta.SelectNodes("CAUSALES/CAUSAL[@ESTADO='SUBSANADO']")
        ' Walks the matches from last to first so removing a node does not disturb the indexes
        ' still to be visited; ChildNodes(0) is the CAUSALES root added above.
        For viIdx As Integer = lnCAUSALES.Count - 1 To 0 Step -1
            Dim lnCAUSAL As XmlNode = lnCAUSALES(viIdx)
            If Not lnCAUSAL Is Nothing Then
                xrtxRta.ChildNodes(0).RemoveChild(lnCAUSAL)
            End If
        Next

        Salida = xrtxRta.OuterXml


        Return Salida

    End Function

    ''' <summary>
    ''' Single quotes in both arguments are doubled before being placed inside SQL literals, so a
    ''' process id of 12'3 becomes '12''3'. FOR XML AUTO names each row element after the alias
    ''' CAUSAL and turns the ID, DETALLE and ESTADO columns into attributes, which is the shape
    ''' validaSolicitudesPostAnalisis filters on. Rows with CNO of zero or less are excluded.
    ''' </summary>
    Private Function armarConsultaCausalesProc(piIDLorrinix As String, piIdProc As String) As String
        Dim rta As String = ""

        rta = "select Cno as ID, CPDetalle as DETALLE, CPEstado as ESTADO from CausalesXProceso CAUSAL "
        rta = rta & " WHERE IDKATIOS= '" & Replace(piIDLorrinix, "'", "''") & "' AND CTIVO = '" & Replace(piIdProc, "'", "''") & "' " & " and CNO > 0 " & " FOR XML AUTO,TYPE"

        Return rta
    End Function

    ''' <summary>
    ''' Entries of aiProceso are trimmed and upper-cased before comparing, but sActividad is only
    ''' upper-cased, so it must carry no surrounding spaces. An empty array gives False.
    ''' </summary>
    Private Function getTestProceso(ByVal aiProceso() As String, ByVal sActividad As String)

        For i = 0 To aiProceso.Length - 1
            If aiProceso(i).ToUpper.Trim = sActividad.ToUpper Then
                Return True
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' Age in whole years. For example, someone born on the 20th and evaluated on the 5th of the
    ''' same month 30 years later is still 29 years old.
    ''' </summary>
    Private Function getEdad(ByVal isFechaNac As Date) As Integer
        Try
            Dim vlEdad As Integer = Now.Year - isFechaNac.Year
            ' For someone born on 29 February, AddYears lands on 28 February in a non-leap year,
            ' so in that year the age goes up on 28 February.
            If Now.Date < isFechaNac.Date.AddYears(vlEdad) Then vlEdad -= 1

            Return vlEdad
        Catch ex As Exception
            ' Any failure yields an age of 0 rather than an exception.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' DateDiff with DateInterval.Month counts month boundaries crossed, not full elapsed months.
    ''' The installment count is added, the sum is truncated with Fix, and the result is divided by
    ''' 12. For example, 363 months plus 2.7 gives Fix(365.7) = 365, and 365 / 12 becomes 30.41667
    ''' after FormatNumber rounds to five decimals. Errors give 0.
    ''' </summary>
    Private Function getSumaNacimientoXCuotas(ByVal isFechaNac As Date, ByVal isNoMeses As Double) As Double
        Try
            Dim vlEdad As Double = (Fix(DateDiff(DateInterval.Month, isFechaNac, Now) + isNoMeses)) / 12

            Return FormatNumber(vlEdad, 5)
        Catch ex As Exception
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Builds a string with one CAUSAL element, carrying NoCausal as its ID, for each checked node
    ''' at /SolicitudesxFondo/XMLCausales/CAUSALES/CAUSALES; with no checked nodes the result is "".
    ''' </summary>
    Private Function getCausales(ByVal bvSolicitud As XmlDocument) As String
        Dim vsRta As String = ""
        For Each lnSolicitud As XmlNode In bvSolicitud.SelectNodes("/SolicitudesxFondo/XMLCausales/CAUSALES/CAUSALES")
            If Not lnSolicitud Is Nothing Then
                ' Chequeado is parsed with CBool, so "True", "true" or a non-zero number counts as
                ' checked. A node lacking Chequeado or NoCausal raises an exception to the caller,
                ' as nothing here catches it.
                If CBool(lnSolicitud.Attributes("Chequeado").InnerText()) = CBool("true") Then
                    vsRta &= "<CAUSAL ID='" & lnSolicitud.Attributes("NoCausal").InnerText & "'/>"
                End If
            End If
        Next
        Return vsRta
    End Function

    ''' <summary>
    ''' Counts month boundaries from the first date to the second. The last day of one month to the
    ''' first of the next gives 1, a second date earlier than the first gives a negative value, and
    ''' errors give 0.
    ''' </summary>
    Private Function getRestaFechas(ByVal isFechaNac1 As Date, ByVal isFechaNac2 As Date) As Double
        Try
            Dim vlEdad As Double = Fix(DateDiff(DateInterval.Month, isFechaNac1, isFechaNac2))
            Return FormatNumber(vlEdad, 5)
        Catch ex As Exception
            Return 0.0
        End Try
    End Function
    ''' <summary>
    ''' Returns the match as a Double, and Visual Basic converts True to -1 and False to 0, so
    ''' callers receive -1 when the code is in arrOpciones and 0 otherwise. Items are compared as
    ''' strings, so "042" does not match "42".
    ''' </summary>
    Private Function getValidacion_Opciones(ByVal arrOpciones As ArrayList, ByVal isPCEscalafonNivel2 As String) As Double
        Dim blInd As Boolean = False

        For i As Integer = 0 To arrOpciones.Count - 1
            If arrOpciones(i) = isPCEscalafonNivel2 Then
                blInd = True
                Exit For
            End If
        Next
        Return blInd
    End Function
    ''' <summary>
    ''' Returns 1 when any dpr under /RESPUESTA/pro has a SubEstado exactly equal to isProceso, with
    ''' case mattering in XPath, and 0 otherwise. An apostrophe in isProceso breaks the XPath and
    ''' raises.
    ''' </summary>
    Private Function getProcesoNegocio(ByVal piXEstadoProc As XmlDocument, ByVal isProceso As String) As Integer
        Dim viRta As Integer = 0
        If Not piXEstadoProc.SelectSingleNode("/RESPUESTA/pro/dpr[@SubEstado = '" & isProceso & "']") Is Nothing Then
            viRta = 1
        Else
            viRta = 0
        End If
        Return viRta
    End Function
    ''' <summary>
    ''' Compares only the day of the month with today's, ignoring month and year. With opcion 1 it
    ''' is True when isFecha's day is later than today's; with any other value it is True when that
    ''' day is earlier. Equal days give False in both modes, so with today the 10th, a date on the
    ''' 15th gives True for opcion 1 and False otherwise.
    ''' </summary>
    Private Function validaDiasMes(ByVal isFecha As Date, ByVal opcion As String)

        If opcion = 1 Then
            Dim res As Boolean

            res = True
            If isFecha.Day > Now.Day Then
                res = True
            Else
                res = False
            End If
            Return res
        Else
            Dim res As Boolean

            res = True
            If isFecha.Day < Now.Day Then
                res = True
            Else
                res = False
            End If
            Return res
        End If

    End Function
    ''' <summary>
    ''' Adds DESCRIPCION to each computed causal found in the xCausales catalog. For causals whose
    ''' Grupo is non-zero, it maps the group and current substate to a target substate and keeps the
    ''' smallest PRIORIDAD among those targets. The winning PRIORIZACION entry's ESTADO and
    ''' SUBESTADO go into a SIGUIENTE element appended to the RESPUESTA root of xCausalesCalculadas,
    ''' which is returned. A group with no DETALLE for the substate, or a target with no
    ''' PRIORIZACION entry, throws and becomes the ERROR document.
    ''' </summary>
    Public Function PrioridadGrupo(ByRef xCausalesCalculadas As XmlDocument, xCausales As XmlDocument, ByVal xCausalesGrupo As XmlDocument, piSubEstadoA As String) As XmlDocument

        Trace.we7Trace.GetInstance.escribir(0, "PrioridadGrupo", "Entro: ")
        Try

            Dim piGrupo As Integer
            Dim piPrioridad As Integer = Integer.MaxValue
            Dim Estado As String
            Dim SubEstado As String
            Dim CambiaEstadoCalculadas As Boolean
            For Each lnCausal As XmlNode In xCausalesCalculadas.SelectNodes("/RESPUESTA/CAUSALES/CAUSAL")

                Dim codCausal As Integer = CType(lnCausal.Attributes("ID").InnerText, Integer)
                Dim vNodo As XmlNode = xCausales.SelectSingleNode("/CAUSALES/CAUSAL[@ID= '" & lnCausal.Attributes("ID").InnerText & "']")
                ' Causal 2 overrides everything for the POSTRADICACION and POSTANALISIS substates
                ' and ends the walk, so causals after it get no DESCRIPCION here.
                If codCausal = 2 And piSubEstadoA.ToUpper = "POSTRADICACION" Then
                    Estado = "Activo"
                    SubEstado = "Digitalizacion"
                    CambiaEstadoCalculadas = True
                    Exit For
                ElseIf codCausal = 2 And piSubEstadoA.ToUpper = "POSTANALISIS" Then
                    Estado = "Activo"
                    SubEstado = "Comite"
                    CambiaEstadoCalculadas = True
                    Exit For
                ElseIf Not (vNodo Is Nothing) Then
                    Dim myAtributoDescripcion As XmlAttribute
                    myAtributoDescripcion = xCausalesCalculadas.CreateAttribute("DESCRIPCION")
                    myAtributoDescripcion.InnerText = vNodo.Attributes("Descripcion").InnerText
                    lnCausal.Attributes.Append(myAtributoDescripcion)

                    If CType(vNodo.Attributes("Grupo").InnerText, Integer) <> 0 Then
                        piGrupo = CType(vNodo.Attributes("Grupo").InnerText, Integer)
                        Dim piEstadoDef As String = xCausalesGrupo.SelectSingleNode("/ACCIONESGRUPO/GRUPO[@ID = '" & piGrupo & "']/DETALLE[@SUBESTADO_OR = '" & piSubEstadoA.ToUpper & "']/@SUBESTADO").InnerText


                        ' The PRIORIDAD text is compared with an Integer, so the comparison is
                        ' numeric: targets with priorities 3 and 1 leave piPrioridad at 1.
                        If xCausalesGrupo.SelectSingleNode("/ACCIONESGRUPO/PRIORIZACION/ESTADO[@SUBESTADO='" & piEstadoDef & "']/@PRIORIDAD").InnerText < piPrioridad Then
                            piPrioridad = xCausalesGrupo.SelectSingleNode("/ACCIONESGRUPO/PRIORIZACION/ESTADO[@SUBESTADO='" & piEstadoDef & "']/@PRIORIDAD").InnerText
                        End If
                    End If
                End If
            Next

            ' If no causal set a priority, piPrioridad stays at Integer.MaxValue and no ESTADO
            ' matches it. The ERROR result then makes complementarRespuesta run its fallback. The
            ' causal 2 override is written whether or not an earlier causal set a
            ' priority.
            If CambiaEstadoCalculadas OrElse Not xCausalesGrupo.SelectSingleNode("/ACCIONESGRUPO/PRIORIZACION/ESTADO[@PRIORIDAD='" & piPrioridad & "']") Is Nothing Then
                ' If several ESTADO entries share the winning priority, SelectSingleNode takes the
                ' first in document order.
                Dim myNodoDetalle = xCausalesCalculadas.CreateNode("element", "SIGUIENTE", "")
                Dim myAtributoEstado As XmlAttribute
                Dim myAtributoSubestado As XmlAttribute

                myAtributoEstado = xCausalesCalculadas.CreateAttribute("ESTADO")
                If CambiaEstadoCalculadas Then
                    myAtributoEstado.InnerText = Estado
                Else
                    myAtributoEstado.InnerText = xCausalesGrupo.SelectSingleNode("/ACCIONESGRUPO/PRIORIZACION/ESTADO[@PRIORIDAD='" & piPrioridad & "']/@ESTADO").InnerText
                End If
                myNodoDetalle.Attributes.Append(myAtributoEstado)

                myAtributoSubestado = xCausalesCalculadas.CreateAttribute("SUBESTADO")

                If CambiaEstadoCalculadas Then
                    myAtributoSubestado.InnerText = SubEstado
                Else
                    myAtributoSubestado.InnerText = xCausalesGrupo.SelectSingleNode("/ACCIONESGRUPO/PRIORIZACION/ESTADO[@PRIORIDAD='" & piPrioridad & "']/@SUBESTADO").InnerText
                End If
                myNodoDetalle.Attributes.Append(myAtributoSubestado)
                xCausalesCalculadas.SelectSingleNode("RESPUESTA").AppendChild(myNodoDetalle)

                Return xCausalesCalculadas
            Else
                Dim lsrta1 As String = "<" & "RESPUESTA>ERROR</RESPUESTA>"
                Dim xrtx1 As New XmlDocument
                xrtx1.LoadXml(lsrta1)
                Return xrtx1
            End If

        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(0, "PrioridadGrupo", "Salio: Error " & ex.Message)
            Dim lsrta As String = "<" & "RESPUESTA>ERROR</RESPUESTA>"
            Dim xrtx As New XmlDocument
            xrtx.LoadXml(lsrta)
            Return xrtx

        End Try

    End Function
    ''' <summary>
    ''' Runs PrioridadGrupo first and returns its result unchanged unless it is the ERROR document;
    ''' only then does the fallback below pick a state from the lowest group number. In the
    ''' fallback, piCambiaEstado decides whether a next state is required; when it is False, the
    ''' caller's document only gains descriptions. xCausalesCalculadas is ByRef and is also
    ''' rewritten in place with LoadXml on failure, so the caller's variable holds the same result
    ''' as the return value.
    ''' </summary>
    Public Function complementarRespuesta(ByRef xCausalesCalculadas As XmlDocument, xCausales As XmlDocument, ByVal xCausalesGrupo As XmlDocument, piCambiaEstado As Boolean, piSubEstadoA As String, Optional piEstadoDef As String = "", Optional piSubEstadoDef As String = "", Optional piComite As Boolean = False) As XmlDocument

        Dim viGrupoFinal As New XmlDocument
        ' 1000 marks "no group yet": any catalog causal with a Grupo below 1000 replaces it, Grupo
        ' 0 included. Causals in groups 5 and 3 leave piGrupo at 3, and a Grupo of 1000 or more is
        ' treated as no group.
        Dim piGrupo As Integer = 1000
        Dim Estado As String = ""
        Dim SubEstado As String = ""
        Dim CambiaEstadoCalculadas As Boolean = True
        Dim xrtxRta As New XmlDocument
        xrtxRta = PrioridadGrupo(xCausalesCalculadas, xCausales, xCausalesGrupo, piSubEstadoA)

        If xrtxRta.SelectSingleNode("/RESPUESTA") IsNot Nothing AndAlso xrtxRta.SelectSingleNode("/RESPUESTA").InnerText = "ERROR" Then
            Try
                Trace.we7Trace.GetInstance.escribir(0, "complementarRespuesta", "Entro: ")
                For Each lnCausal As XmlNode In xCausalesCalculadas.SelectNodes("/RESPUESTA/CAUSALES/CAUSAL")

                    ' The flag is reset to True on every pass, so the group test below depends
                    ' only on the group number.
                    CambiaEstadoCalculadas = True

                    Dim codCausal As Integer = CType(lnCausal.Attributes("ID").InnerText, Integer)

                    Dim vNodo As XmlNode = xCausales.SelectSingleNode("/CAUSALES/CAUSAL[@ID= '" & lnCausal.Attributes("ID").InnerText & "']")


                    If Not (vNodo Is Nothing) Then

                        Dim myAtributoDescripcion As XmlAttribute
                        myAtributoDescripcion = xCausalesCalculadas.CreateAttribute("DESCRIPCION")
                        myAtributoDescripcion.InnerText = vNodo.Attributes("Descripcion").InnerText
                        ' Append replaces an attribute of the same name, so a DESCRIPCION already
                        ' added by PrioridadGrupo is overwritten, not duplicated.
                        lnCausal.Attributes.Append(myAtributoDescripcion)

                        If CambiaEstadoCalculadas And piGrupo > CInt(vNodo.Attributes("Grupo").InnerText) Then
                            piGrupo = vNodo.Attributes("Grupo").InnerText
                        End If
                    End If

                Next
                ' With no grouped causal, the caller's default state is used. If piEstadoDef or
                ' piSubEstadoDef was left at its empty default, this leads to the error document
                ' below.
                If piCambiaEstado AndAlso piGrupo = 1000 Then
                    Estado = piEstadoDef
                    SubEstado = piSubEstadoDef
                Else
                    ' A DETALLE for the current substate under the group takes precedence over the
                    ' group's own ESTADO and SUBESTADO attributes.
                    If piCambiaEstado AndAlso xCausalesGrupo.SelectSingleNode("/ACCIONESGRUPO/GRUPO[@ID = '" & piGrupo & "']/DETALLE[@SUBESTADO_OR = '" & piSubEstadoA.ToUpper & "']") IsNot Nothing Then
                        Estado = xCausalesGrupo.SelectSingleNode("/ACCIONESGRUPO/GRUPO[@ID = '" & piGrupo & "']/DETALLE[@SUBESTADO_OR = '" & piSubEstadoA.ToUpper & "']/@ESTADO").InnerText.Trim
                        SubEstado = xCausalesGrupo.SelectSingleNode("/ACCIONESGRUPO/GRUPO[@ID = '" & piGrupo & "']/DETALLE[@SUBESTADO_OR = '" & piSubEstadoA.ToUpper & "']/@SUBESTADO").InnerText.Trim
                    ElseIf piCambiaEstado AndAlso xCausalesGrupo.SelectSingleNode("/ACCIONESGRUPO/GRUPO[@ID = '" & piGrupo & "']") IsNot Nothing Then
                        Estado = xCausalesGrupo.SelectSingleNode("/ACCIONESGRUPO/GRUPO[@ID = '" & piGrupo & "']/@ESTADO").InnerText.Trim
                        SubEstado = xCausalesGrupo.SelectSingleNode("/ACCIONESGRUPO/GRUPO[@ID = '" & piGrupo & "']/@SUBESTADO").InnerText.Trim
                    End If
                End If

                If piCambiaEstado And Not Estado = "" And Not SubEstado = "" Then
                    Dim myNodoDetalle = xCausalesCalculadas.CreateNode("element", "SIGUIENTE", "")
                    Dim myAtributoEstado As XmlAttribute
                    Dim myAtributoSubestado As XmlAttribute
                    myAtributoEstado = xCausalesCalculadas.CreateAttribute("ESTADO")


                    myAtributoEstado.InnerText = Estado
                    myNodoDetalle.Attributes.Append(myAtributoEstado)

                    myAtributoSubestado = xCausalesCalculadas.CreateAttribute("SUBESTADO")

                    myAtributoSubestado.InnerText = SubEstado
                    myNodoDetalle.Attributes.Append(myAtributoSubestado)
                    xCausalesCalculadas.SelectSingleNode("RESPUESTA").AppendChild(myNodoDetalle)
                Else
                    ' A requested change that produced no complete state replaces the whole
                    ' document with an ERROR 1 response.
                    If piCambiaEstado Then
                        xCausalesCalculadas.LoadXml("<" & "RESPUESTA" & ">" & "<ERROR" & ">1</" & "ERROR" & ">" & "<DESC" & ">No se puede realizar cambio de estado</" & "DESC" & ">" & "</" & "RESPUESTA" & ">")
                        Return xCausalesCalculadas
                    End If
                End If


                Trace.we7Trace.GetInstance.escribir(0, "complementarRespuesta", "Salio OK:" & xCausalesCalculadas.InnerXml)

                Return xCausalesCalculadas

            Catch ex As Exception
                Trace.we7Trace.GetInstance.escribir(0, "complementarRespuesta", "Salio ERROR: " & ex.Message)
                ' Exceptions also replace the caller's document, putting the exception message in
                ' DESC.
                xCausalesCalculadas.LoadXml("<" & "RESPUESTA" & ">" & "<ERROR" & ">1</" & "ERROR" & ">" & "<DESC" & ">" & ex.Message & "</" & "DESC" & ">" & "</" & "RESPUESTA" & ">")
                Return xCausalesCalculadas
            End Try
        Else
            Trace.we7Trace.GetInstance.escribir(0, "complementarRespuesta", "Salio OK:" & xrtxRta.OuterXml)
            Return xrtxRta
        End If
    End Function

    ''' <summary>
    ''' Turns a credit report document into a string of CAUSAL elements, each followed by a space.
    ''' It hands the parsed score and identification issue date back through the ByRef outputs.
    ''' poAcierta stays -1 when no score is read, and poFechaExpedicion is set only once a score
    ''' exists.
    ''' </summary>
    Private Function validaRespuestaDatacredito(piXMLEnvio As XmlDocument, piXMLDatacredito As XmlDocument,
                                                ByRef poAcierta As Double, ByRef poFechaExpedicion As String) As String

        Dim acierta As String = ""
        Dim fechaExpedicion As String = ""
        Dim vlRta As String = ""
        Dim xNodoConsulta As XmlNode
        Try
            Trace.we7Trace.GetInstance.escribir(0, "validaRespuestaDatacredito", "ENTRO")
            poAcierta = -1
            ' When the document root is DATACREDITO with an ESTADO child, the only result is
            ' causal 131 and nothing else is read.
            If Not piXMLDatacredito.SelectSingleNode("DATACREDITO/ESTADO") Is Nothing Then
                vlRta = "<" & "CAUSAL ID='131'" & "/> "
            Else
                Try
                    ' A missing node makes InnerText throw, so each read is wrapped and a missing
                    ' score or date becomes an empty string instead of ending the method.
                    acierta = piXMLDatacredito.SelectSingleNode("Informes/Informe/Score[@tipo='67']/@puntaje").InnerText
                Catch ex As Exception
                    acierta = ""
                End Try

                Try
                    fechaExpedicion = piXMLDatacredito.SelectSingleNode("Informes/Informe/NaturalNacional/Identificacion/@fechaExpedicion").InnerText
                Catch ex2 As Exception
                    fechaExpedicion = ""
                End Try

                ' An empty score yields causal 130 only.
                If Len(acierta) = 0 Then
                    vlRta = "<" & "CAUSAL ID='130'" & "/> "
                Else
                    ' The text is converted to Double here. A non-numeric score throws to the
                    ' outer handler, which returns the still-empty result with poAcierta left at
                    ' -1.
                    poAcierta = acierta
                    poFechaExpedicion = fechaExpedicion
                    ' Scores below 250 add causal 104 unless they are exactly 0, 1, 3, 4, 5 or 7:
                    ' 180 adds it, while 5 and 250 do not.
                    If poAcierta < 250 And poAcierta <> 0 And poAcierta <> 1 And poAcierta <> 3 And poAcierta <> 4 And poAcierta <> 5 And poAcierta <> 7 Then
                        vlRta &= "<" & "CAUSAL" & " ID='104' />" & " "
                    End If

                    Dim vNumAlertas As Integer = 0
                    vNumAlertas = piXMLDatacredito.SelectNodes("Informes/Informe/Alerta").Count
                    If vNumAlertas > 0 Then
                        ' The alert count goes into the DETALLE text, for example "El cliente
                        ' tiene 2 Alerta(s)".
                        vlRta &= "<" & "CAUSAL ID='202' DETALLE='El cliente tiene " & vNumAlertas & " Alerta(s)'" & "/> "
                    End If
                    'CuentaCartera
                    For Each xNodoConsulta In piXMLDatacredito.SelectNodes("Informes/Informe/CuentaCartera")
                        ' Each CuentaCartera node, then each TarjetaCredito node, is passed to
                        ' analizaCredito, and the returned text is appended in document order.
                        If Not xNodoConsulta Is Nothing Then
                            vlRta &= analizaCredito(xNodoConsulta)
                        End If
                    Next
                    'TarjetaCredito
                    For Each xNodoConsulta In piXMLDatacredito.SelectNodes("Informes/Informe/TarjetaCredito")
                        If Not xNodoConsulta Is Nothing Then
                            vlRta &= analizaCredito(xNodoConsulta)
                        End If
                    Next
                End If

            End If

            Trace.we7Trace.GetInstance.escribir(0, "validaRespuestaDatacredito", "Salio Acierta: " & poAcierta)
            Return vlRta

        Catch ex As Exception
            ' Returning vlRta from the handler keeps any causals gathered before the failure.
            Return vlRta

        End Try

    End Function

#End Region

End Class
