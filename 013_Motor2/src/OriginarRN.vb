' Checks a credit request against the rules for its current workflow phase and returns an XML
' verdict with the next state and sub-state, any causals and, in prevalidation, a score, document
' date and interest rate. procesar fills the shared loParametros, creates a new FachadaWeb from
' it, loads the request XML, picks a branch from the request's Estado attribute and gathers the
' XML fragments into one RESPUESTA string. The prevalidation branch queries the external services,
' checks amount, age and term limits, picks a rate through asignarInteres and stores PDF
' renderings of the responses through generaPDFyAsociaPersona. lofachadaWeb and loParametros are
' only set up inside procesar, so the helpers that use them work only when called from it.
Imports Microsoft.VisualBasic
Imports System.Collections
Imports System.IO
Imports WE7Fachada
Imports System.Web
Imports System.Xml
Imports System.Configuration

Partial Public Class OriginarRN
    ''' <summary>
    ''' Created fresh on each procesar call from loParametros; generaPDFyAsociaPersona uses it to
    ''' register the generated PDFs.
    ''' </summary>
    Private lofachadaWeb As WE7Fachada.FachadaWeb

    ''' <summary>
    ''' Shared settings object, filled at the start of procesar and handed to the facade before any
    ''' facade call is made.
    ''' </summary>
    Public loParametros As New PrisaDex.Parametros
    ''' <summary>
    ''' Copied into loParametros on each procesar call, so a caller sets Procesos and Perfil before
    ''' calling procesar.
    ''' </summary>
    Public Procesos As String
    Public Perfil As String
    Private estado As String
    Private subEstado As String
    Private oIntegracionWS As WSIntegrator
    ''' <summary>
    ''' Read once in the constructor; CInt turns a missing config key into 0.
    ''' </summary>
    Private iContAnalisisCredito As Integer
    ''' <summary>
    ''' Holds the request number exactly as the caller passed it, before procesar trims its local
    ''' copy.
    ''' </summary>
    Private sIdSolicitud As String

    ''' <summary>
    ''' CFOPEP is compared with the request's PGCodigo when deciding causal 108 in prevalidation.
    ''' </summary>
    Private CFOPEP As String = "6295"
    Private CPOLICIA As String = "6268"
    Private CCREMIL As String = "5752"

    ''' <summary>
    ''' Set by procesar to the request XML loaded through the facade, so callers can read it after
    ''' the call returns.
    ''' </summary>
    Public xSolicitud As XmlDocument

    Private CCONT_FIJO As String = "1" 'Contrato a termino fijo
    Private CCONT_IND As String = "2"   'Contrato a término indefinido
    Private CCONT_CARRADM As String = "3" 'Contrato de carrera administtrativa
    Private CCONT_PROV As String = "4" 'Contrato provisional
    Private CCONT_PENS As String = "5"  'Pensionado
    Private CCONT_LIBNOM As String = "6" 'Libre nombramiento

    Public Sub New()
        oIntegracionWS = New WSIntegrator
        ' The same WSIntegrator instance serves every later call on this object.
        iContAnalisisCredito = CInt(ConfigurationManager.AppSettings("contAnalisisCredito"))
    End Sub

    ''' <summary>
    ''' Only tipoProceso "SOLICITUDES" does any work; any other value leaves the buffer as an empty
    ''' RESPUESTA, which is turned into error 1 at the end. Returns either an ERROR document or the
    ''' output of complementarRespuesta.
    ''' </summary>
    Public Function procesar(ByVal tipoProceso As String, ByVal numeroProceso As String, ByVal xCausales As XmlDocument, _
                             ByVal xGrupoCausales As XmlDocument, ByVal xParam As XmlDocument, ByVal isKatios As String) As XmlDocument

        Dim inCorrecto As Boolean
        Dim estadoAnterior As String
        Dim estado As String
        Dim subEstado As String
        Dim validaciones As New XmlDocument
        Dim xmlCausalesSolicitudes As New XmlDocument
        Dim validacionesSolicitudes As String
        Dim fase As String = ""
        Dim dbXmlEntrada As XmlDocument
        Dim sXmlCausalesSol As String

        Dim bDataNE As Boolean

        ' String buffer that each branch appends fragments to; it is closed and parsed only once
        ' all branches have run.
        validacionesSolicitudes = "<RESPUESTA>"
        estado = ""
        subEstado = ""
        bDataNE = False
        sXmlCausalesSol = ""
        ' Stored before the Trim below, so the field keeps any surrounding spaces.
        sIdSolicitud = numeroProceso



        ' isKatios is used as the folder name for the facade and is later passed as the data
        ' folder when PDF records are inserted.
        loParametros.Carpeta = isKatios
        loParametros.UsuarioActivo = ConfigurationManager.AppSettings("UActivo")
        loParametros.TipoDocUsuarioActivo = ConfigurationManager.AppSettings("UActivo")
        loParametros.Procesos = Me.Procesos
        loParametros.URLStorage = System.Configuration.ConfigurationManager.AppSettings("URLStorage")
        loParametros.IPOrigen = System.Configuration.ConfigurationManager.AppSettings("IP")
        loParametros.PerfilUsuario = Perfil

        ' The same folder value is passed as both constructor arguments; the facade has to exist
        ' before it is given loParametros and before any query is made.
        lofachadaWeb = New WE7Fachada.FachadaWeb(loParametros.Carpeta, loParametros.Carpeta)

        lofachadaWeb.locparametros = loParametros

        numeroProceso = Trim(numeroProceso)
        ' Fetched for every process type, but only the POSTANALISIS branch uses the result.
        dbXmlEntrada = lofachadaWeb.empresa_defProcesos(loParametros.Carpeta, numeroProceso, tipoProceso)
        Select Case tipoProceso
            Case "SOLICITUDES"
                Try
                    'Nueva consulta para traer ahora las solicitudes'
                    xSolicitud = lofachadaWeb.getXmlSolicitud(numeroProceso)
                    ' EstadoP is the overall state, while Estado holds the phase that picks the
                    ' branch below; if either attribute is missing, InnerText throws and the catch
                    ' returns error 1.
                    estadoAnterior = xSolicitud.SelectSingleNode("/SolicitudesxFondo/@EstadoP").InnerText
                    fase = xSolicitud.SelectSingleNode("/SolicitudesxFondo/@Estado").InnerText
                    ' An active causal number 1 on the request sets bDataNE, which sends
                    ' POSTDIGITALIZACION to Verificacion/Comite and is also passed on to
                    ' complementarRespuesta.
                    If Not (xSolicitud.SelectSingleNode("/SolicitudesxFondo/CAUSALES/CAUSALES[@NoCausal='1' and @Estado='Activo']") Is Nothing) Then
                        bDataNE = True
                    End If
                    'lista de causales
                    If Not (xSolicitud.SelectSingleNode("/SolicitudesxFondo/ADICIONALESGRUPO") Is Nothing) Then
                        ' The ADICIONALESGRUPO element is copied verbatim after the ANTERIOR
                        ' element in the response.
                        sXmlCausalesSol = xSolicitud.SelectSingleNode("/SolicitudesxFondo/ADICIONALESGRUPO").OuterXml
                    End If

                    ' If the overall state is not Activo, no branch runs: inCorrecto stays False,
                    ' estado and subEstado stay empty and only the ANTERIOR element is added.
                    If estadoAnterior = "Activo" Then
                        Select Case fase.ToUpper
                            Case "PREVALIDACION"
                                validacionesSolicitudes &= validaSolicitudesPrevalidacion(xSolicitud, xParam)
                                inCorrecto = True
                                estado = "Activo"
                                subEstado = "Radicacion"

                            Case "POSTRADICACION"
                                validacionesSolicitudes &= validaSolicitudesPostRadicacion(xSolicitud, xParam)
                                inCorrecto = True
                                estado = "Activo"
                                subEstado = "Digitalizacion"
                            Case "POSTDIGITALIZACION"

                                If bDataNE Then
                                    subEstado = "Comite"
                                    estado = "Verificacion"
                                Else
                                    subEstado = "Referenciacion"
                                    estado = "Activo"

                                End If

                                inCorrecto = True
                            Case "GARANTIAANALISIS"
                                ' subEstado starts empty, so it ends up holding exactly the text
                                ' returned by validaSolicitudesGarantiaAnalisis; an empty result
                                ' marks the request as not correct and leaves estado empty.
                                subEstado &= validaSolicitudesGarantiaAnalisis(xSolicitud)
                                If Len(subEstado.Trim) > 0 Then
                                    estado = "Activo"
                                    inCorrecto = True
                                Else
                                    inCorrecto = False
                                End If
                            Case "POSTGARANTIA"
                                subEstado = "Analisis"
                                estado = "Activo"
                                inCorrecto = True
                            Case "POSTANALISIS"
                                validacionesSolicitudes &= validaSolicitudesPostAnalisis(numeroProceso, xSolicitud, dbXmlEntrada)
                                subEstado = "Estudio"
                                estado = "Activo"
                                inCorrecto = True
                            Case Else
                                ' An unknown phase returns at once with error 2 and the phase text
                                ' as the description, without calling complementarRespuesta.
                                validaciones.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESC>" & fase & "</DESC></RESPUESTA>")
                                Return validaciones
                        End Select
                    End If
                Catch ex As Exception
                    ' Any exception in this branch, such as a missing attribute, returns error 1
                    ' carrying the exception message.
                    validaciones.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESC>" & ex.Message & "</DESC></RESPUESTA>")
                    Return validaciones
                End Try
                ' Always added for SOLICITUDES, so the buffer is never just an empty RESPUESTA for
                ' that process type.
                validacionesSolicitudes &= "<ANTERIOR ESTADO='" & estadoAnterior & "'  SUBESTADO='" & fase & "'/>" & sXmlCausalesSol
        End Select

        validacionesSolicitudes += "</RESPUESTA>"
        validaciones.LoadXml(validacionesSolicitudes)
        ' A top-level ERROR element from a validation is returned as is; causals from
        ' prevalidation sit under CAUSALES, so they do not stop the complementarRespuesta step.
        If Not (validaciones.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing) Then
            xmlCausalesSolicitudes = validaciones
        Else
            ' Matches only when no fragment was appended at all, which happens for any process
            ' type other than SOLICITUDES.
            If validaciones.OuterXml = "<RESPUESTA></RESPUESTA>" Then
                xmlCausalesSolicitudes.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESC>No se realizaron operaciones en el proceso</DESC></RESPUESTA>")
            Else
                ' Passes the state decided above together with the caller's causal catalogues so
                ' complementarRespuesta can build the final answer.
                xmlCausalesSolicitudes = complementarRespuesta(validaciones, xCausales, xGrupoCausales, inCorrecto, fase, estado, _
                                                               subEstado, bDataNE)
            End If
        End If
        Return xmlCausalesSolicitudes
    End Function

    ''' <summary>
    ''' Returns a fragment of the form ACIERTA, FECHADOC, INTERES and an optional CAUSALES list, or
    ''' an empty string when any step throws.
    ''' </summary>
    Private Function validaSolicitudesPrevalidacion(ByVal bvXSolicitudes As XmlDocument, ByVal pixParam As XmlDocument) As String
        Dim resultado As String = ""
        Dim arrVariables As ArrayList = New ArrayList
        Dim dAcierta As Double
        Dim sFechaDoc As String = ""
        Dim sNDoc As String
        Dim xmlCoactDCCR As New XmlDocument
        Dim xmlconsPol As New XmlDocument
        Dim sRespDataCred As String = ""
        Dim sNombre As String = ""
        Dim sApellido As String = ""
        Dim bSvcActivo As Boolean = False
        Dim sFechaNacimiento As String
        Dim sTdocCodeudor As String
        Dim sNumProc As String = ""

        Dim sTipoProd As String = ""

        Trace.we7Trace.GetInstance.escribir(0, "validaSolicitudesPrevalidacion", "Entro: ")


        Try
            ' NDoc identifies the holder; it is used both in the service query and to find the
            ' holder's person record.
            sNDoc = bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@NDoc").InnerText.Trim
            sTdocCodeudor = bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@TDoc").InnerText.Trim
            ' The person record whose NDoc matches the request's NDoc supplies the name sent to
            ' the service; if no such record exists, the name and surname are sent empty.
            Dim xTitular = bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER[@NDoc='" & sNDoc & "']/PERT/PNGeneral")
            sTipoProd = bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@Producto").InnerText.Trim

            sNumProc = bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@IdSolicitud").InnerText.Trim
            If Not (xTitular Is Nothing) Then
                sNombre = xTitular.Attributes("PERNombres").InnerText & " " & xTitular.Attributes("PERApellidos").InnerText
                ' Only the first word of the surnames is sent as APELLIDO; for example "Gomez
                ' Ruiz" is sent as "Gomez".
                sApellido = xTitular.Attributes("PERApellidos").InnerText.Split(" ")(0)

            End If

            '/////////////////DATACREDITO

            xmlCoactDCCR.LoadXml("<ENVIO><DOCUMENTO>" & sNDoc & "</DOCUMENTO><NOMBRE>" & sNombre & "</NOMBRE><APELLIDO>" & sApellido & "</APELLIDO></ENVIO>")
            ' The same response document is later checked by validaRespuestaInspektor and rendered
            ' to two PDFs with different stylesheets.
            xmlconsPol = oIntegracionWS.invocarDatacredito(xmlCoactDCCR)
            sRespDataCred = validaRespuestaDatacredito(xmlCoactDCCR, xmlconsPol, dAcierta, sFechaDoc)
            ' The response text counts as showing active service data when it contains ID='202'
            ' and is longer than 65 characters, or when it lacks ID='202' and is not empty. An
            ' empty response leaves bSvcActivo False.
            If (sRespDataCred.Contains("ID='202'") And Len(sRespDataCred) > 65) Or (Not sRespDataCred.Contains("ID='202'") And Len(sRespDataCred) > 0) Then
                bSvcActivo = True
            End If
            '
            ''AÑADIENDO ARCHIVO PDF A LA BASE DE DATOS
            generaPDFyAsociaPersona(sTdocCodeudor, sNDoc, sTipoProd, sNumProc, xmlconsPol, "dataCredito.xsl", "DTC", "PDF Datacrédito", True)

            ' Causals from the second check are appended to those from the first, so both end up
            ' in the same CAUSALES list.
            sRespDataCred &= validaRespuestaInspektor(xmlCoactDCCR, xmlconsPol)


            ' A different stylesheet and folder, so this PDF gets its own temporary file and its
            ' own directory next to the first.
            generaPDFyAsociaPersona(sTdocCodeudor, sNDoc, sTipoProd, sNumProc, xmlconsPol, "insp.xsl", "INSP", "PDF Inspektor", True)

            ' Positions matter: 0 is amount, 1 is age, 2 is term, 3 is PGCodigo and 4 is product,
            ' and the rule checks below index into this list.
            arrVariables.Add(bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@Valor").InnerText)
            ' Fallback date used when the holder has no birth date; it is what gets passed to
            ' getEdad in that case.
            sFechaNacimiento = "1900-01-01"

            If Not (bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER[@NDoc='" & sNDoc & "']/PERT/PNGeneral/@PERFechaNacimiento") Is Nothing) Then
                sFechaNacimiento = bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/Personas/RESPUESTA/PER[@NDoc='" & sNDoc & "']/PERT/PNGeneral/@PERFechaNacimiento").InnerText
            End If
            arrVariables.Add(getEdad(CDate(sFechaNacimiento)))
            arrVariables.Add(bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@Plazo").InnerText)
            arrVariables.Add(bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@PGCodigo").InnerText)
            arrVariables.Add(bvXSolicitudes.SelectSingleNode("/SolicitudesxFondo/@Producto").InnerText)

            ' Bounds are inclusive: amounts from 1,000,000 to 60,000,000 pass, and only amounts
            ' outside that range add causal 101.
            If arrVariables(0) < 1000000 Or arrVariables(0) > 60000000 Then
                sRespDataCred &= "<CAUSAL ID = '101'/> "
            End If
            If arrVariables(1) < 20 Or arrVariables(1) > 80 Then
                sRespDataCred &= "<CAUSAL ID='102'/> "
            End If
            If arrVariables(2) > 86 Or arrVariables(2) < 12 Then
                sRespDataCred &= "<CAUSAL ID='103'/> "
            End If
            ' Causals are not exclusive. For example, an amount of 70,000,000, age 40 and a score
            ' of 600 adds 101 for the amount range and 107 for a large amount with a score of 550
            ' or more.
            If arrVariables(1) >= 75 And arrVariables(0) > 20000000 Then
                sRespDataCred &= "<CAUSAL ID='105'/> "
            End If
            ' A score of -1 is treated as absent, so causals 106 and 107 are skipped when there is
            ' no score.
            If dAcierta <> -1 AndAlso (arrVariables(1) < 75 And arrVariables(0) > 60000000 And dAcierta < 550) Then
                sRespDataCred &= "<CAUSAL ID='106'/> "
            End If
            If dAcierta <> -1 AndAlso (arrVariables(1) < 75 And arrVariables(0) > 60000000 And dAcierta >= 550) Then
                sRespDataCred &= "<CAUSAL ID='107'/> "

            End If

            ' Unlike 106 and 107, this check does not exclude -1, so a request with no score still
            ' falls under 550 here.
            If arrVariables(3) <> CFOPEP And CStr(arrVariables(4)).ToUpper = "RETANQUEO" And dAcierta < 550 Then
                sRespDataCred &= "<CAUSAL ID='108'/> "
            End If

            ' FECHADOC is added only when the service returned a document date; ACIERTA is then
            ' placed before it.
            If Len(sFechaDoc) > 0 Then
                resultado = "<FECHADOC>" & sFechaDoc & "</FECHADOC>"
            End If
            If Not (dAcierta = -1) Then
                ' Str always writes a period as the decimal separator and puts a leading space
                ' before non-negative values.
                resultado = "<ACIERTA>" & Str(dAcierta) & "</ACIERTA>" & resultado
            End If


            ''asignar tasa

            Dim xmlInteres As New XmlDocument
            ' The TASAS attribute holds an XML string that is parsed as its own document; without
            ' it xmlInteres stays empty and asignarInteres falls back to its built-in rates.
            If Not (pixParam.SelectSingleNode("RESPUESTA/KATIOS/@TASAS") Is Nothing) Then
                xmlInteres.LoadXml(pixParam.SelectSingleNode("RESPUESTA/KATIOS/@TASAS").InnerText)
            End If

            ' Active service data takes priority over the score when picking the rate.
            Dim asignarIntr As Double = asignarInteres(xmlInteres, dAcierta, bSvcActivo, CStr(arrVariables(4)))
            resultado &= "<INTERES>" & Str(asignarIntr) & "</INTERES>"

            ' Causals are wrapped in one CAUSALES element only when there is at least one;
            ' otherwise only the score, date and rate go back.
            If Len(sRespDataCred) > 0 Then
                sRespDataCred = resultado & "<CAUSALES>" & sRespDataCred & "</CAUSALES>"
            Else
                sRespDataCred = resultado
            End If

            Trace.we7Trace.GetInstance.escribir(0, "validaSolicitudesPrevalidacion", "Salio OK: ")
            Return sRespDataCred
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(0, "validaSolicitudesPrevalidacion", "Salio ERROR: " & ex.Message)
            ' On failure procesar still appends this empty string and goes on to add the ANTERIOR
            ' element.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Picks a rate from five tiers. Each tier has a built-in default that a matching attribute on
    ''' the TASAS element overrides.
    ''' </summary>
    Private Function asignarInteres(ByVal piXmlInteres As XmlDocument, ByVal piAcierta As Double, ByVal piDataNeg As Boolean, ByVal piTipoProducto As String) As Double


        ' Defaults used when TASAS lacks the matching attribute; dtTasaNeg is also what is
        ' returned on an exception.
        Dim dtTasaNeg As Double = 2.17
        Dim dtTasaLI As Double = 2.05
        Dim dtTasaCC As Double = 2.1
        Dim dtTasaACAL As Double = 1.8
        Dim dtTasaACMD As Double = 1.95
        Try

            Trace.we7Trace.GetInstance.escribir("0", "asignarInteres", "ENTRO " & piAcierta)
            '
            If piDataNeg Then
                If Not (piXmlInteres.SelectSingleNode("TASAS/@NEG") Is Nothing) Then
                    dtTasaNeg = piXmlInteres.SelectSingleNode("TASAS/@NEG").InnerText
                End If
                Trace.we7Trace.GetInstance.escribir("0", "asignarInteres", "SALIO OK " & dtTasaNeg)
                Return dtTasaNeg
            Else
                ' Score tiers: 650 and up gives ACAL, 551 to 649 gives ACMD, and 550 or less,
                ' including -1 for no score, goes on to the product checks.
                If piAcierta >= 650 Then
                    If Not (piXmlInteres.SelectSingleNode("TASAS/@ACAL") Is Nothing) Then
                        dtTasaACAL = piXmlInteres.SelectSingleNode("TASAS/@ACAL").InnerText
                    End If
                    Trace.we7Trace.GetInstance.escribir("0", "asignarInteres", "SALIO OK " & dtTasaACAL)
                    Return dtTasaACAL
                ElseIf piAcierta > 550 And piAcierta < 650 Then
                    If Not (piXmlInteres.SelectSingleNode("TASAS/@ACMD") Is Nothing) Then
                        dtTasaACMD = piXmlInteres.SelectSingleNode("TASAS/@ACMD").InnerText
                    End If
                    Trace.we7Trace.GetInstance.escribir("0", "asignarInteres", "SALIO OK " & dtTasaACMD)
                    Return dtTasaACMD
                Else
                    ' Product names are compared case-insensitively, but the accent must match; a
                    ' product that is neither name falls through to the NEG rate.
                    If piTipoProducto.ToLower = "libre inversión" Then
                        If Not (piXmlInteres.SelectSingleNode("TASAS/@LI") Is Nothing) Then
                            dtTasaLI = piXmlInteres.SelectSingleNode("TASAS/@LI").InnerText
                        End If
                        Trace.we7Trace.GetInstance.escribir("0", "asignarInteres", "SALIO OK " & dtTasaLI)
                        Return dtTasaLI
                    End If
                    If piTipoProducto.ToLower = "compra de cartera" Then
                        If Not (piXmlInteres.SelectSingleNode("TASAS/@CC") Is Nothing) Then
                            dtTasaCC = piXmlInteres.SelectSingleNode("TASAS/@CC").InnerText
                        End If
                        Trace.we7Trace.GetInstance.escribir("0", "asignarInteres", "SALIO OK " & dtTasaCC)
                        Return dtTasaCC
                    End If


                End If
            End If

            ' Reached when the score is 550 or less and the product matches neither name, for
            ' example a "Retanqueo" request scoring 500.
            Trace.we7Trace.GetInstance.escribir("0", "asignarInteres", "SALIO OK " & dtTasaNeg)
            Return dtTasaNeg


        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir("0", "asignarInteres", "SALIO Error: " & ex.Message)
            ' Any failure, such as a rate attribute that cannot convert to Double, returns the NEG
            ' rate held at that moment.
            Return dtTasaNeg
        End Try


    End Function

    'realiza la generacion del archivo en pdf y su registro en la tabla de archivos
    Private Sub generaPDFyAsociaPersona(ByVal pisTdocTitular As String, ByVal piNDocTitular As String, _
                                       ByVal piTipoProd As String, ByVal piNumSolicitud As String, _
                                       ByVal piXmlConv As XmlDocument, _
                                       ByVal piNombreXsl As String, ByVal pisCarpeta As String, ByVal piSDescripcion As String, _
                                       Optional ByVal piGeneraPdf As Boolean = True)
        ' Only a True here leads to a file record, so a PDF that was not produced is never
        ' registered.
        Dim bnGenerado As Boolean
        Dim sDirPdf As String
        Dim sArchPdf As String
        Dim sPathXslt As String
        Dim sTipoEje As String

        Try
            bnGenerado = False
            Trace.we7Trace.GetInstance.escribir("0", "generaPDFyAsociaPersona", "ENTRO " & piNDocTitular & " " & piNombreXsl & " " & pisCarpeta & " " & piGeneraPdf.ToString)


            ' Relative storage directory, for example product "Libre Inversión", request 123 and
            ' folder DTC give "Producto/Libre Inversión/123/DTC/".
            sDirPdf = "Producto/" & piTipoProd & "/" & piNumSolicitud & "/" & pisCarpeta & "/"
            ' The temporary file name depends only on the folder, so each call with the same
            ' folder writes to the same path.
            sArchPdf = ConfigurationManager.AppSettings("pdfPath") & pisCarpeta & "Temporal.pdf"
            sPathXslt = ConfigurationManager.AppSettings("xslPath") & piNombreXsl
            sTipoEje = ConfigurationManager.AppSettings("TipoEjecucion")
            If piGeneraPdf Then
                ' The transformation counts as done only when transformarXml returns exactly "OK";
                ' any other text leaves bnGenerado False.
                If transformarXml(piXmlConv, sPathXslt, sArchPdf) = "OK" Then
                    ''el pdf generado se añade a la tabla de archivos

                    bnGenerado = True
                End If
            Else
                'solo para hacer pruebas
                File.Copy("C:\Desarrollo\BD\Docs\ORG\Ejemplodata.pdf", sArchPdf)


            End If
            ' The copy branch never sets bnGenerado, so no record is inserted on that path.
            If bnGenerado Then

                ' Registers the temporary PDF with today's date under the request's product and
                ' number, in the folder taken from loParametros.
                lofachadaWeb.insertUpdateArchivoLocal("", _
                                                     loParametros.Carpeta, _
                                                      "Reporte", piSDescripcion, Now.Date.ToString, sDirPdf, sArchPdf, "Imagenes", "NInterno", ".PDF", "", _
                                                      Now.Date.ToString, pisCarpeta & "Temporal.pdf", "PDF " & pisCarpeta, piTipoProd, piNumSolicitud, "WEB", sTipoEje)

            End If

            Trace.we7Trace.GetInstance.escribir("0", "generaPDFyAsociaPersona", "SALIO OK")
        Catch ex As Exception
            ' Errors are only logged and never re-thrown, so prevalidation carries on even when a
            ' PDF fails.
            Trace.we7Trace.GetInstance.escribir("0", "generaPDFyAsociaPersona", "SALIO Error: " & ex.Message)
        End Try

    End Sub

End Class
