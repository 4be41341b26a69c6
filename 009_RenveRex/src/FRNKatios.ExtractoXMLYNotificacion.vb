' Holds the loan-processing operations of FRNKatios for adjustment batches, statement building,
' credit-administration notifications and payment-plan instalment queries. procesarAjustesMigr
' checks and simulates each loan of a batch. armarXMLExtracto calls armarXMLExtractoRaiz to build
' a statement document from two loan queries, then saves it per loan under a folder for the
' current Idkatios. AddDiarioNotificacion opens one transaction, records a diary entry and, in
' MAIL mode, stages message and attachment files before committing or rolling back. The SQL
' helpers run on a SqlCommand supplied by the caller, so they work inside whatever transaction
' that command carries.
Imports PrisaDex
Imports ElraZo
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Configuration

Partial Public Class FRNKatios

#Region "DECLARACIONES GLOBALES"
#End Region

#Region "Planeador de prestamos"


    ''' <summary>
    ''' Walks every PRESTAMO node in oProceso.Data1 and simulates each loan, updating progress as it
    ''' goes; any exception, including a malformed IdPrestamo, yields the generic ERROR -1 response.
    ''' </summary>
    Public Function procesarAjustesMigr(ByRef oProceso As ProcesosEA) As XmlDocument

#Region "Variables"
        Dim sDescripcion As String
        Dim xRespuesta As New XmlDocument
        Dim sIdPrestamo As String

        Dim oPrestamoAjuste As PRSTSM
        Dim xPrestamos As XmlDocument
        Dim xLote As XmlDocument


        Dim dTotalRegistros As Double
        Dim dTotalRegistrosOk As Double = 0
        Dim sMensajeError As String
        Dim nodoPrestamo As XmlNode

#End Region
        Try
            sIdPrestamo = ""
            sMensajeError = ""
            xPrestamos = New XmlDocument
            dTotalRegistros = 0
            dTotalRegistrosOk = 0

            xLote = New XmlDocument
            xLote.LoadXml("<PRESTAMOS CORREOS ='' TIMPORTACION='FORZAR'/>")
            xPrestamos.LoadXml(oProceso.Data1)
            dTotalRegistros = xPrestamos.SelectNodes("/PRESTAMOS/PRESTAMO").Count

            For Each nodoPrestamo In xPrestamos.SelectNodes("/PRESTAMOS/PRESTAMO")

                ' The loan id is the second hyphen-separated part of the attribute, so "P-457"
                ' gives "457"; a value without a hyphen throws and lands in the Catch.
                sIdPrestamo = CType(nodoPrestamo.Attributes("IdPrestamo").Value, String).Split("-")(1)

                '1. EXISTE EL PRESTAMO?
                oPrestamoAjuste = get_OPrestamo(sIdPrestamo, "1")

                ' A missing loan stops the whole batch at once: loans before it have already been
                ' simulated and reported in progress, and later ones are not touched.
                If oPrestamoAjuste Is Nothing Then
                    Trace.we7Trace.GetInstance.escribir(1, "Procesar Ajustes", "Prestamo con #:" + sIdPrestamo + " No existe")
                    xRespuesta = New XmlDocument
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>PRESTAMO NO EXISTE</DESCRIPCION></RESPUESTA>")
                    Return xRespuesta
                End If

                dTotalRegistrosOk = dTotalRegistrosOk + 1

                Trace.we7Trace.GetInstance.escribir(1, "Procesar Ajustes", "Prestamo con #:" + sIdPrestamo + " OK")

                xLote.DocumentElement.AppendChild(xLote.ImportNode(nodoPrestamo, True))


                ' Simulation runs with the current time; its Descripcion is appended to the
                ' running summary that is returned at the end.
                oPrestamoAjuste.simular(Me, "", Nothing, Date.Now)

                sDescripcion = sDescripcion + "  " + oPrestamoAjuste.Descripcion + "  " + vbCrLf
                ' Progress is a percentage of loans checked so far, for example 3 of 4 loans gives
                ' 75; dTotalRegistros is never zero here because the loop only runs when at least
                ' one node exists.
                oProceso.Avance = 100 * dTotalRegistrosOk / dTotalRegistros
                updateProceso(oProceso)
            Next

            xRespuesta = New XmlDocument
            ' The summary is escaped so loan descriptions containing characters such as < or & do
            ' not break the response XML.
            xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>CREDITOS AJUSTADOS: " + System.Security.SecurityElement.Escape(sDescripcion) + "</DESCRIPCION></RESPUESTA>")
            Return xRespuesta
        Catch ex As Exception
            xRespuesta = New XmlDocument
            xRespuesta.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN NEGOCIO</DESCRIPCION></RESPUESTA>")
            Return xRespuesta
        End Try
    End Function

    ''' <summary>
    ''' Builds an EXTRACTO document from string pieces: generation and projection dates from
    ''' dFechaPago, a due date one month after the loan's FechaInicial, then the payment query
    ''' result and two amortization sections, and finally applies calcularInteresesIniciales to it.
    ''' </summary>
    Public Function armarXMLExtractoRaiz(ByVal oPrestamo As PRSTSM, ByVal dFechaPago As Date) As XmlDocument


        Dim xExtrac1 As New XmlDocument
        Dim xExtrac2 As New XmlDocument

        Dim sPParametros As String
        Dim sFlags As String
        Dim sExtracto As String
        sExtracto = ""

        Dim oPlantillaExtr As New XmlDocument

        'Parametros de la consulta del extracto
        sPParametros = "<PARAMETROS><ATRIBUTO ID='FPG'>" & dFechaPago.ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='REF'>TERCEROS</ATRIBUTO>" & _
         "<ATRIBUTO ID='EXTRACTO'>1</ATRIBUTO><ATRIBUTO ID='AMORTI'>1</ATRIBUTO>"

        sPParametros &= "<ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO>"


        'NODO RAIZ: INICIO
        sExtracto &= "<EXTRACTO>"
        sExtracto &= "<FGENERACION>" & Format(dFechaPago, "yyyy/MM/dd") & "</FGENERACION>"
        sExtracto &= "<FVENCIMIENTO>" & Format(oPrestamo.FechaInicial.AddMonths(1), "yyyy/MM/dd") & "</FVENCIMIENTO>"
        sExtracto &= "<FPROYECCION>" & Format(dFechaPago, "yyyy/MM/dd") & "</FPROYECCION>"


        'NODO RAIZ
        sFlags = getFlagsDefecto(0, False, oPrestamo)
        ' The flags from getFlagsDefecto go in before PARAMETROS is closed, so both queries below
        ' receive the same complete parameter set.
        sPParametros &= "<ATRIBUTO ID=""FLAGS"">" + sFlags + "</ATRIBUTO>"
        sPParametros &= "</PARAMETROS>"


        ' Both queries take the loan's plan XML and the same parameters; the payment result is
        ' embedded whole.
        xExtrac1.LoadXml(get_OPrestamoPagoTrxWeb(TDocUsuarioActual, gsUsuarioActual, "", oPrestamo.TraerPlanXML(False).OuterXml, sPParametros).OuterXml)
        xExtrac2.LoadXml(get_OPrestamoAmortizacionR(TDocUsuarioActual, gsUsuarioActual, "", oPrestamo.TraerPlanXML(False).OuterXml, sPParametros, "").OuterXml)

        ' Only the AmortizacionAlDia and AmortizacionInicial nodes are taken from the amortization
        ' result; if either is absent the OuterXml access throws, and this method has no handler,
        ' so the exception reaches the caller.
        sExtracto &= xExtrac1.InnerXml & xExtrac2.DocumentElement.SelectSingleNode("AmortizacionAlDia").OuterXml & xExtrac2.DocumentElement.SelectSingleNode("AmortizacionInicial").OuterXml
        sExtracto &= "</EXTRACTO>"

        ' Parsing happens only after the closing tag is appended, so the string must form a single
        ' EXTRACTO root at this point.
        oPlantillaExtr.LoadXml(sExtracto)
        calcularInteresesIniciales(oPlantillaExtr)
        armarXMLExtractoRaiz = oPlantillaExtr


    End Function

    ''' <summary>
    ''' Produces the full simulated statement for one loan and writes it to
    ''' pathBase\Simulados\&lt;Idkatios&gt;\&lt;Ctivo&gt;.xml; every error is swallowed by the outer
    ''' Catch, so a failure leaves no file and returns nothing to the caller.
    ''' </summary>
    Public Sub armarXMLExtracto(ByVal oPrestamo As PRSTSM, ByVal dFecha As Date, ByVal xConceptosXMLSIM As XmlDocument)

        Dim xResult = New XmlDocument

        Try


            Dim oExtracto As New PrisaDex.Extracto
            Dim sPath As String = System.Configuration.ConfigurationManager.AppSettings("pathBase").ToString()

            Dim xExtractoCompleto As New XmlDocument
            Dim xExtracto As New XmlDocument
            Dim xEmpresaProdxFondo As New XmlDocument
            Dim xEmpresaProductoxFondoResult As New XmlDocument
            Dim sFile As String = ""

            ' Uses the product data cached on the loan when present, otherwise looks it up by the
            ' loan's product.
            If oPrestamo.XProductoO IsNot Nothing Then
                xEmpresaProdxFondo = oPrestamo.XProductoO
            Else
                xEmpresaProdxFondo = empresa_DProductosxFondo(oPrestamo.Producto)
            End If

            xExtractoCompleto = armarXMLExtractoRaiz(oPrestamo, dFecha)


            ' Wraps the product row whose Nombre equals the loan's product in a RESPUESTA root;
            ' with no matching row the OuterXml access throws and the method ends without saving.
            xEmpresaProductoxFondoResult.LoadXml("<RESPUESTA>" & xEmpresaProdxFondo.SelectSingleNode("/RESPUESTA/row[@Nombre='" + oPrestamo.Producto + "']").OuterXml & "</RESPUESTA>")

            ' crearXMLExtracto works from the raw statement, and its result is appended as an
            ' extra child of that same statement document.
            xExtracto = oExtracto.crearXMLExtracto(xExtractoCompleto)

            xExtractoCompleto.DocumentElement.AppendChild(xExtractoCompleto.ImportNode(xExtracto.DocumentElement, True))

            If Not IO.Directory.Exists(sPath & "\Simulados\" & Idkatios) Then
                IO.Directory.CreateDirectory(sPath & "\Simulados\" & Idkatios)
            End If

            ' The simulated concepts are optional: a null or empty xConceptosXMLSIM throws here,
            ' the inner Catch ignores it, and the file is still saved without them.
            Try
                xExtractoCompleto.DocumentElement.AppendChild(xExtractoCompleto.ImportNode(xConceptosXMLSIM.DocumentElement, True))
            Catch ex As Exception

            End Try

            ' Save overwrites any earlier simulation for the same Ctivo.
            xExtractoCompleto.Save(sPath & "\Simulados\" & Idkatios & "\" & oPrestamo.Ctivo & ".xml")

        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "Administrador de crédito"

    ''' <summary>
    ''' Maps an exception code to flags for the three concepts: "C" sets AVAL, SCOMPLEMENTARIOS and
    ''' GCOBRANZA to 1, "A" only AVAL, "G" only GCOBRANZA; any other code, including lowercase or
    ''' empty, keeps all three at 0.
    ''' </summary>
    Public Function armarXMLConcXExcp(ByVal sExcepcion As String) As String

        Dim xParam As String
        Try


            xParam = "<CONCEPTOS>"
            xParam &= "<CONCEPTO NOMBRE=""AVAL"" VALOR=""" & 0 & """ />"
            xParam &= "<CONCEPTO NOMBRE=""SCOMPLEMENTARIOS"" VALOR=""" & 0 & """ />"
            xParam &= "<CONCEPTO NOMBRE=""GCOBRANZA"" VALOR=""" & 0 & """ />"
            xParam &= "</CONCEPTOS>"

            Select Case sExcepcion
                'Colchon
                Case "C"
                    xParam = "<CONCEPTOS>"
                    xParam &= "<CONCEPTO NOMBRE=""AVAL"" VALOR=""" & 1 & """ />"
                    xParam &= "<CONCEPTO NOMBRE=""SCOMPLEMENTARIOS"" VALOR=""" & 1 & """ />"
                    xParam &= "<CONCEPTO NOMBRE=""GCOBRANZA"" VALOR=""" & 1 & """ />"
                    xParam &= "</CONCEPTOS>"
                    'Aval (Informacion complementaria)
                Case "A"
                    xParam = "<CONCEPTOS>"
                    xParam &= "<CONCEPTO NOMBRE=""AVAL"" VALOR=""" & 1 & """ />"
                    xParam &= "<CONCEPTO NOMBRE=""SCOMPLEMENTARIOS"" VALOR=""" & 0 & """ />"
                    xParam &= "<CONCEPTO NOMBRE=""GCOBRANZA"" VALOR=""" & 0 & """ />"
                    xParam &= "</CONCEPTOS>"
                Case "G"
                    xParam = "<CONCEPTOS>"
                    xParam &= "<CONCEPTO NOMBRE=""AVAL"" VALOR=""" & 0 & """ />"
                    xParam &= "<CONCEPTO NOMBRE=""SCOMPLEMENTARIOS"" VALOR=""" & 0 & """ />"
                    xParam &= "<CONCEPTO NOMBRE=""GCOBRANZA"" VALOR=""" & 1 & """ />"
                    xParam &= "</CONCEPTOS>"
            End Select


            armarXMLConcXExcp = xParam
        Catch ex As Exception
            armarXMLConcXExcp = ""
        End Try

    End Function

    ''' <summary>
    ''' Writes the concept string for one loan of the current Idkatios using the caller's command,
    ''' so it joins the caller's transaction; returns False without touching the database when no
    ''' command is given.
    ''' </summary>
    Public Function ActualizarConceptoPRSTMS(ByVal sIDPrestamo As String, ByVal oCmdEjecutar As SqlCommand, ByVal sConcepto As String) As Boolean

        '----------------------------------------------------------------------------------------------------------------------------------------------************
        'Descripción: Actualiza los conceptos activos en el Préstamo
        'Fecha: 07/ENE/2010
        'Parametros: sIDPrestamo, sConcepto
        'Retorna: True o False
        '----------------------------------------------------------------------------------------------------------------------------------------------************

        Dim oData As New XmlDocument
        Dim oRetorno As XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        Dim sMensaje As String = String.Empty
        Dim iRegistrosAfectados As Long

        Dim sSQL As String

        If oCmdEjecutar Is Nothing Then
            oGSQL.closeConnection()
            Return False
        End If

        sSQL = " UPDATE Prstms SET Conceptos = @Conceptos WHERE IdPrestamo = @IdPrestamo AND IdKatios = @IdKatios "
        oCmdEjecutar.CommandType = CommandType.Text
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandText = sSQL
        ' Null arguments are stored as empty strings because AddWithValue cannot take Nothing as a
        ' value.
        oCmdEjecutar.Parameters.AddWithValue("@Conceptos", If(sConcepto, String.Empty))
        oCmdEjecutar.Parameters.AddWithValue("@IdPrestamo", If(sIDPrestamo, String.Empty))
        oCmdEjecutar.Parameters.AddWithValue("@IdKatios", If(Idkatios, String.Empty))
        Return oGSQL.SQL_EjecutaSentencia(oCmdEjecutar, iRegistrosAfectados, sMensaje)

    End Function

    ''' <summary>
    ''' Creates a diary transaction for a document notification and, for sTipoEjecucion "MAIL",
    ''' stages the message HTML and optional attachment in a folder named by the new IdDiario, then
    ''' sets the entry to ESPERA; everything commits together or rolls back together.
    ''' </summary>
    Public Function AddDiarioNotificacion(ByVal sTipoEjecucion As String, ByVal TDoc As String, ByVal NDoc As String, ByVal sIdPrestamo As String, _
                                        ByVal sValores As String, _
                                          Optional ByVal bObligaAdjunto As Boolean = False, Optional ByVal sDescDocumento As String = "", Optional ByVal sPathSaved As String = "") As XmlDocument


        Dim xResult As New XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        Dim xDiarioNotify As New XmlDocument
        Dim iNumeroRegistros As Long
        Dim oSqlCmdEjecutar As SqlCommand
        Dim sMensaje As String


        Try

            ' iNumeroRegistros serves as the failure flag for the rest of the method: each failing
            ' step sets it to 1, and only a value of 0 at the end commits.
            oSqlCmdEjecutar = oGSQL.crearTransaccion(iNumeroRegistros, sMensaje)

            If oSqlCmdEjecutar Is Nothing Then
                oGSQL.closeConnection()
            End If

            xDiarioNotify = crearTransaccionDiario("0903", 0, TDoc & "-" + NDoc, "Adjunta documento " + sDescDocumento, "6901", "IMPRIMIR", String.Empty, oSqlCmdEjecutar, "P", "0", sIdPrestamo, "", TDoc, NDoc, "GENADJUNTOS", "", sValores)

            If xDiarioNotify.SelectSingleNode("//ERROR").InnerText <> "0" Then
                iNumeroRegistros = 1
                sMensaje = "Error creando transaccion en el diario"
            End If


            If xDiarioNotify.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                iNumeroRegistros = 1
                sMensaje = "Error al crear la transaccion"
            End If

            ' If no IdDiario attribute was returned, .Value throws and the Catch rolls back and
            ' reports the exception message.
            Dim sIDDiario As String = xDiarioNotify.SelectSingleNode("//TRANSACCION/@IdDiario").Value

            Select Case sTipoEjecucion
                Case "MAIL"

                    If bObligaAdjunto Then
                        ' When an attachment is required, a missing file aborts through the Catch
                        ' before any folder is created.
                        If sPathSaved = String.Empty OrElse Not IO.File.Exists(sPathSaved) Then Throw New Exception("No se encuentra el archivo: " & sPathSaved)

                    End If

                    Dim sXpathFuente As String
                    If Not ConfigurationManager.AppSettings("PathArchivosXIdDiario") Is Nothing Then
                        sXpathFuente = ConfigurationManager.AppSettings("PathArchivosXIdDiario").ToString
                    Else
                        Throw New Exception("No esta configurado el XPath para consultar los generar los documentos (PathArchivosXIdDiario)")
                    End If

                    'Se crea la carpeta para los archivos 
                    If Not System.IO.Directory.Exists(sXpathFuente & "\" & gsIdKatios.ToUpper & "\" & sIDDiario & "\CMENSAJE") Then
                        System.IO.Directory.CreateDirectory(sXpathFuente & "\" & gsIdKatios & "\" & sIDDiario & "\CMENSAJE")
                    End If

                    ' The notification HTML comes from the single-argument overload, which copies
                    ' the file named in PathHtmlCMensajeNotificacion; its Boolean result is not
                    ' checked.
                    GenerarCMensajeNotificacion(sXpathFuente & "\" & gsIdKatios.ToUpper & "\" & sIDDiario & "\CMENSAJE")

                    If sPathSaved <> String.Empty AndAlso IO.File.Exists(sPathSaved) Then
                        If Not System.IO.Directory.Exists(sXpathFuente & "\" & gsIdKatios.ToUpper & "\" & sIDDiario & "\ADJUNTO") Then
                            System.IO.Directory.CreateDirectory(sXpathFuente & "\" & gsIdKatios & "\" & sIDDiario & "\ADJUNTO")
                        End If

                        ' File.Copy does not overwrite, so an attachment with the same name
                        ' already present in ADJUNTO throws and rolls the transaction back.
                        System.IO.File.Copy(sPathSaved, sXpathFuente & "\" & gsIdKatios.ToUpper & "\" & sIDDiario & "\ADJUNTO\" & System.IO.Path.GetFileName(sPathSaved))
                    End If

                    Dim oXRespuesUPD As New XmlDocument

                    ' The status change runs on the same command, so it lands in the same
                    ' transaction as the diary entry.
                    oXRespuesUPD = updEstadoDiarioNotificacion("ESPERA", sIDDiario, oSqlCmdEjecutar)

                    If Not oXRespuesUPD Is Nothing Then
                        ' Any ERROR value above 0 from the status update marks the whole operation
                        ' as failed.
                        If CInt(oXRespuesUPD.DocumentElement.SelectSingleNode("ERROR").InnerText) > 0 Then
                            iNumeroRegistros = 1
                            sMensaje = "No se cambio el estado de la transaccion a ESPERA."
                        End If

                    Else
                        iNumeroRegistros = 1
                        sMensaje = "No se cambio el estado de la transaccion a ESPERA."
                    End If


            End Select


            If iNumeroRegistros = 0 Then
                ' Commit or rollback happens only when a command with an open transaction exists;
                ' on success the caller receives the diary response itself.
                If Not oSqlCmdEjecutar Is Nothing AndAlso Not oSqlCmdEjecutar.Transaction Is Nothing Then oSqlCmdEjecutar.Transaction.Commit()
                xResult.LoadXml(xDiarioNotify.OuterXml)
            Else
                If Not oSqlCmdEjecutar Is Nothing AndAlso Not oSqlCmdEjecutar.Transaction Is Nothing Then oSqlCmdEjecutar.Transaction.Rollback()
                xResult.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & sMensaje & "</DESCRIPCION></RESPUESTA>")
            End If

        Catch ex As Exception

            If Not oSqlCmdEjecutar Is Nothing AndAlso Not oSqlCmdEjecutar.Transaction Is Nothing Then oSqlCmdEjecutar.Transaction.Rollback()
            ' The exception text is escaped so characters such as < or & keep the response
            ' well-formed.
            xResult.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")

        Finally
            ' The connection is closed on every path, after the commit or rollback above.
            oGSQL.closeConnection()
        End Try

        Return xResult


    End Function

    ''' <summary>
    ''' Renders xlObjeto through the named XSL template into an HTML file inside a per-day
    ''' ARCHIVOSENVIADOS folder, then copies that HTML to sPathCopyFileHtml; returns False only if
    ''' an exception occurs.
    ''' </summary>
    Public Function GenerarCMensajeNotificacion(ByVal sPathCopyFileHtml As String, ByVal xsl As String, Optional ByVal xlObjeto As System.Xml.XmlDocument = Nothing) As Boolean
        Try
            Dim xXslt As System.Xml.Xsl.XslCompiledTransform
            Dim XsltSet As System.Xml.Xsl.XsltSettings
            Dim sPathTPL As String
            Dim sResult As String
            Dim sURLBase As String = ConfigurationManager.AppSettings("URLBase").ToString()
            Dim sFileTmp As String
            Dim oCripto As New PrisaDex.Encripcion
            Dim sFileTmpTextoCMsj As String


            xXslt = New Xml.Xsl.XslCompiledTransform()

            sPathTPL = "C:\Desarrollo\BD\Docs\" & gsIdKatios.ToUpper() & "\"


            ' XsltSettings(False, True) turns off the document() function and turns on embedded
            ' script in the template.
            XsltSet = New Xml.Xsl.XsltSettings(False, True)
            sResult = String.Empty

            If Not IO.Directory.Exists(sPathTPL & "ARCHIVOSENVIADOS" & Format(Now, "yyyyMMdd")) Then
                IO.Directory.CreateDirectory(sPathTPL & "ARCHIVOSENVIADOS" & Format(Now, "yyyyMMdd"))
            End If

            ' Temporary names use the current seconds and hundredths, so at 12.34 seconds the
            ' suffix is "1234"; two calls within the same hundredth of a second reuse the same
            ' names.
            sFileTmp = sPathTPL & "ARCHIVOSENVIADOS" & Format(Now, "yyyyMMdd") & "/ARCHIVOSENVIADOS_xObj" & Format(Now, "ssff") & ".xml"
            sFileTmpTextoCMsj = sPathTPL & "ARCHIVOSENVIADOS" & Format(Now, "yyyyMMdd") & "\tmp" & Format(Now, "ssff") & ".html"

            If Not xlObjeto Is Nothing Then

                xlObjeto.Save(sFileTmp)

                xXslt.Load(sPathTPL & xsl & ".xsl", XsltSet, New Xml.XmlUrlResolver())
                ' The transform reads the saved XML from disk rather than the in-memory document,
                ' and the temporary XML is deleted afterwards.
                xXslt.Transform(sFileTmp, sFileTmpTextoCMsj)

                System.IO.File.Delete(sFileTmp)
            End If

            ' When xlObjeto is Nothing nothing is rendered, and only an HTML file already present
            ' under the computed name is copied.
            If IO.File.Exists(sFileTmpTextoCMsj) Then
                System.IO.File.Copy(sFileTmpTextoCMsj, sPathCopyFileHtml & "\" & IO.Path.GetFileName(sFileTmpTextoCMsj))
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Copies the HTML file named by the PathHtmlCMensajeNotificacion setting into the given
    ''' folder; returns False when the setting is absent, the file does not exist, or the copy
    ''' fails, for example because a file of that name is already in the target.
    ''' </summary>
    Public Function GenerarCMensajeNotificacion(ByVal sPathCopyFileHtml As String) As Boolean
        Try

            If Not ConfigurationManager.AppSettings("PathHtmlCMensajeNotificacion") Is Nothing Then
                If IO.File.Exists(ConfigurationManager.AppSettings("PathHtmlCMensajeNotificacion")) Then
                    System.IO.File.Copy(ConfigurationManager.AppSettings("PathHtmlCMensajeNotificacion"), sPathCopyFileHtml & "\" & IO.Path.GetFileName(ConfigurationManager.AppSettings("PathHtmlCMensajeNotificacion")))
                    Return True
                Else
                    Return False
                End If


            End If

            Return False

        Catch ex As Exception
            Return False
        End Try

    End Function


#End Region

#Region "Plan de pagos"
    ''' <summary>
    ''' Reads the header rows of this loan whose CUOTA is above iCuota, highest instalment first, as
    ''' XML produced by FOR XML AUTO on the caller's command.
    ''' </summary>
    Public Function getCuotasPosterioresACuotaEsp(ByVal iCuota As Integer, ByVal sIDPrestamo As String, _
                                                  ByVal oCmdEjecutar As SqlClient.SqlCommand) As XmlDocument
        Try

            Dim xResult As New XmlDocument
            Dim xResultado As New XmlDocument
            Dim oGSQL As New GSQL(gsConexion)
            Dim oParam As New SqlParameter
            Dim oData As Globales = Globales.GetInstance
            Dim iNumReg As Long
            Dim sMensaje As String

            ' Without a command there is nothing to run on, and the caller gets Nothing, the same
            ' result as an exception.
            If oCmdEjecutar Is Nothing Then
                oGSQL.closeConnection()
                Return Nothing
            End If

            oCmdEjecutar.CommandType = CommandType.Text
            oCmdEjecutar.Parameters.Clear()
            ' iCuota is an Integer, so concatenating it into the text can only add a number; loan
            ' and tenant ids go in as parameters.
            oCmdEjecutar.CommandText = "select IdEncabezado, IdDiario, CUOTA  " & _
                                        " from PRSTMSENC WITH(NOLOCK) where IdProducto = @IdProducto and CUOTA > " & iCuota & " and Idkatios = @IdKatios " & _
                                        "ORDER BY CUOTA DESC FOR XML AUTO, TYPE "
            oCmdEjecutar.Parameters.AddWithValue("@IdProducto", If(sIDPrestamo, String.Empty))
            oCmdEjecutar.Parameters.AddWithValue("@IdKatios", If(Idkatios, String.Empty))

            Dim xDatosCuotas As New XmlDocument
            xDatosCuotas = oGSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, iNumReg, sMensaje, False)

            ' A count of 0 returns the query result document; any other count returns ERROR 10003
            ' with the count and message joined in DESCRIPCION.
            If iNumReg = 0 Then
                Return xDatosCuotas
            End If

            xResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & iNumReg & sMensaje & "</DESCRIPCION></RESPUESTA>")
            Return xResultado
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sets the CUOTA of every header of this loan above iCuota back to iCuota; with iCuota = 5,
    ''' rows numbered 6, 7 and 8 all become 5. Returns the result of SQL_EjecutaSentencia, or False
    ''' when there is no command or an exception occurs.
    ''' </summary>
    Public Function actualizarCuotasPagadasPost(ByVal iCuota As Integer, ByVal sIDPrestamo As String, ByVal oCmdEjecutar As SqlClient.SqlCommand) As Boolean
        Try

            Dim xResult As New XmlDocument
            Dim xResultado As New XmlDocument
            Dim oGSQL As New GSQL(gsConexion)
            Dim oParam As New SqlParameter
            Dim oData As Globales = Globales.GetInstance
            Dim iNumReg As Long
            Dim sMensaje As String
            Dim bResult As Boolean

            If oCmdEjecutar Is Nothing Then
                oGSQL.closeConnection()
                Return False
            End If

            oCmdEjecutar.CommandType = CommandType.Text
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandText = "UPDATE PRSTMSENC SET CUOTA='" + CType(iCuota, String) + "' WHERE IDPRODUCTO = @IdProducto AND CUOTA > " & iCuota & " AND IDKATIOS= @IdKatios "
            oCmdEjecutar.Parameters.AddWithValue("@IdProducto", If(sIDPrestamo, String.Empty))
            oCmdEjecutar.Parameters.AddWithValue("@IdKatios", If(Idkatios, String.Empty))

            bResult = oGSQL.SQL_EjecutaSentencia(oCmdEjecutar, iNumReg, sMensaje)

            Return bResult
        Catch ex As Exception
            Return False
        End Try

    End Function


#End Region

    ''' <summary>
    ''' Plain value type with one payment entry: the Ctivo, payment date, amount, a flag for whether
    ''' late-payment interest applies, and a reference.
    ''' </summary>
    Public Structure ListaPago
        Public _Ctivo As String
        Public _FechaPago As Date
        Public _ValorPago As Double
        Public _AplicaMora As String
        Public _Referencia As String
    End Structure

End Class
