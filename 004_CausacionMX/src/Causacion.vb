' Accrues, for one due date, the variable installments of active loans and rolls them into one
' monthly "PROMOTORAS-IXRAVEX" loan per Comercial key, then renders and files that loan's
' statement and receipt. causar opens one SQL transaction and runs two steps in order.
' calcularValoresxComercial sums Capital, Interes and the BLINDAJE charge into the three
' dictionaries. IUCreditoPromotora then reads those sums, creates or reloads each promoter loan,
' adds one installment, applies the payment and builds detail XML. The dictionaries and
' xPrestamosACausar are filled by the first step and read by the second, so the order cannot
' change. Any nonzero error rolls back all writes.
Imports System.Xml
Imports System.Configuration
Imports RenveRex
Imports PrisaDex
Imports ServGenerales.Negocio.RNStimulsoft

Public Class Causacion
    ''' <summary>
    ''' Data gateway built from the id passed to the constructor; every database call below goes
    ''' through it and receives the shared transaction command.
    ''' </summary>
    Dim loFrnLorrinix As FRNLorrinix
    ''' <summary>
    ''' Id passed to the constructor. It scopes both SQL queries, the report and loan services and
    ''' the storage paths.
    ''' </summary>
    Dim idkatios As String

#Region "VariablesArray=System.Collections.Generic.Dictionary(Of String, Double)"
    ''' <summary>
    ''' Interest per Comercial key, summed over all loans due on the date. Keys are expected as
    ''' "TDoc-NDoc" because IUCreditoPromotora splits them on "-" into those two parts.
    ''' </summary>
    Dim dTotalInt As New System.Collections.Generic.Dictionary(Of String, Double)
    ''' <summary>
    ''' Capital per Comercial key. Its keys decide which promoters get a loan in IUCreditoPromotora.
    ''' </summary>
    Dim dTotalCapital As New System.Collections.Generic.Dictionary(Of String, Double)
    ''' <summary>
    ''' BLINDAJE charge per key. Keys absent here are added with 0 before use, so later lookups by
    ''' key cannot fail.
    ''' </summary>
    Dim dBlindaje As New System.Collections.Generic.Dictionary(Of String, Double)
#End Region

    ''' <summary>
    ''' Detail document rebuilt for each promoter. armarDetallePrestamos appends PRESTAMODET rows to
    ''' it, and IUCreditoPromotora imports it into the payment result.
    ''' </summary>
    Dim xDocumentos As New XmlDocument()
    Dim rnStimulsoft As RNStimulsoft
    ''' <summary>
    ''' Rows of the loans due on the date, set by calcularValoresxComercial. armarDetallePrestamos
    ''' later filters them by Comercial.
    ''' </summary>
    Dim xPrestamosACausar As XmlDocument

    Public Sub New(idLorriNix As String)
        idkatios = idLorriNix
        loFrnLorrinix = New FRNLorrinix(idLorriNix)
        rnStimulsoft = New RNStimulsoft(idLorriNix)
    End Sub

    ''' <summary>
    ''' dFecha selects installments falling due that day. Note the argument swap on the second call:
    ''' IUCreditoPromotora receives dFechaCorte as its dFecha and this dFecha as its dFechaPago.
    ''' </summary>
    Public Sub causar(dFecha As Date, dFechaCorte As Date)
        Dim oCmdEjecutar As SqlClient.SqlCommand
        Dim gsql As New GSQL(loFrnLorrinix.Conexion)
        Dim Lerror As Long
        Dim sError As String = ""
        oCmdEjecutar = New SqlClient.SqlCommand
        ' A single transaction command is passed to every step, so the loans, balances and file
        ' records written here are all committed or rolled back together.
        oCmdEjecutar = gsql.crearTransaccion(Lerror, sError)
        Try
            ' Must run first: it fills the dictionaries and xPrestamosACausar that the promoter
            ' step reads.
            calcularValoresxComercial(dFecha, oCmdEjecutar, Lerror)
            IUCreditoPromotora(dFechaCorte, dFecha, oCmdEjecutar, Lerror)
        Catch ex As Exception
            ' Any exception escaping either step is turned into error 1000, which forces the
            ' rollback below.
            Lerror = 1000
        End Try
        ' Only an error value of exactly 0 commits. Any code set by a step (100, 1000 or one from
        ' the gateway) discards every write, including promoter loans created in this run.
        If Lerror = 0 Then
            oCmdEjecutar.Transaction.Commit 'commit transaction
            gsql.closeConnection()
        Else
            oCmdEjecutar.Transaction.Rollback() 'rollback transaction
            gsql.closeConnection()
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Here dFecha is the cut date (installment due date and FechaCorte), and dFechaPago is the
    ''' accrual date used for the payment and for the balances in the detail.
    ''' </summary>
    Private Sub IUCreditoPromotora(dFecha As Date, dFechaPago As Date, oCmdEjecutar As SqlClient.SqlCommand, ByRef Lerror As Long)
        Try
            Dim sPrestamoPromotora As String
            Dim sError As String = ""
            Dim oPromotora As PRSTSM
            ' Fixed product code. The same literal is hard-coded in the SQL of
            ' getPrestamoPromotora, so both must change together.
            Dim sProducto As String = "PROMOTORAS-IXRAVEX"
            Dim xProConfGen As New XmlDocument
            Dim xProductos As New XmlDocument
            Dim sMRT1 As String
            Dim sMRT2 As String
            Dim totaPagar As Double
            Dim saldoAnterior As Double
            Dim seguroVencido As Double
            ' The product's general configuration is stored as XML text in the PRODCONFGEN
            ' attribute of the first returned row. A missing row raises an exception here, which
            ' the catch below turns into 1000.
            xProductos = loFrnLorrinix.empresa_DProductosxFondo(sProducto)
            xProConfGen.LoadXml(xProductos.SelectSingleNode("/RESPUESTA/row").Attributes("PRODCONFGEN").InnerText)
            ' Report templates "1" and "8" are loaded once per run. They become the statement and
            ' receipt templates of convertiryEnviarMRT.
            sMRT1 = cargarMrt("1")
            sMRT2 = cargarMrt("8")
            ' Only promoters with a Capital total are processed. A key that has capital but no
            ' interest entry raises KeyNotFoundException, which ends the loop as error
            ' 1000.
            For Each key As String In dTotalCapital.Keys
                ' Reset so a failed lookup on one key cannot reuse the previous promoter's loan.
                sPrestamoPromotora = ""
                oPromotora = Nothing

                'se busca si existe el préstamo
                sPrestamoPromotora = getPrestamoPromotora(key.Split("-")(0), key.Split("-")(1))

                ' Adds a zero BLINDAJE entry for promoters whose loans carry no such charge, so
                ' both the sum below and ArmarDetalleVar can read the key.
                If Not dBlindaje.ContainsKey(key) Then dBlindaje.Add(key, 0)
                ' Installment value used only when creating the loan: interest plus BLINDAJE,
                ' without capital. For example, interest 120 and BLINDAJE 30 give 150.
                totaPagar = dTotalInt(key) + dBlindaje(key)
                ' A newly created loan has no previous installment, so both carried balances stay
                ' 0 for it.
                saldoAnterior = 0
                seguroVencido = 0
                'se campra si se creo antes o no el préstamo
                Dim xResultado As New XmlDocument
                ' A fresh detail root per promoter, so one promoter's rows never appear in
                ' another's report.
                xDocumentos = New XmlDocument
                xDocumentos.LoadXml("<PRESTAMOSDET/>")
                ' A blank id means getPrestamoPromotora found no existing loan for this TDoc and
                ' NDoc.
                If sPrestamoPromotora.Trim() = String.Empty Then
                    'se crea el préstamo.
                    oPromotora = crearPrestamoPromotora(sProducto, xProConfGen, dFecha, key.Split("-")(0), key.Split("-")(1), dTotalCapital(key), totaPagar, oCmdEjecutar, Lerror)
                Else
                    ' The existing loan is reset to this month's capital and its Plazo is raised
                    ' by one before the unpaid balance is read. calcularSaldoAnterior depends on
                    ' that raised Plazo.
                    oPromotora = cargarPrestamoPromotora(sPrestamoPromotora, oCmdEjecutar, Lerror, dTotalCapital(key))
                    ' seguroVencido is filled by reference alongside the returned unpaid balance.
                    saldoAnterior = calcularSaldoAnterior(oPromotora, oCmdEjecutar, Lerror, seguroVencido)
                End If
                ' A missing loan object is reported as error 100 so the loop stops before
                ' dereferencing it.
                If oPromotora Is Nothing Then Lerror = 100
                ' Stops at the first failing promoter. causar then rolls back the promoters
                ' already processed too.
                If Lerror <> 0 Then Exit For
                'se crea la amortización variable.
                ArmarDetalleVar(dFecha, key, oPromotora, xProConfGen, oCmdEjecutar, Lerror, saldoAnterior, seguroVencido)
                ' The installment must be stored before the payment call that follows reads it.
                If Lerror <> 0 Then Exit For
                'se aplica el pago
                xResultado = loFrnLorrinix.CausacionXPeriodosConceptos(dFechaPago, oPromotora.IdPrestamo, oCmdEjecutar, Lerror, sError, dFecha)
                'se arma xml para el informe de PDF
                armarDetallePrestamos(key, dFechaPago, oCmdEjecutar, Lerror)
                'se crea el XML para MTR con los datos de respuesta.
                xResultado.SelectSingleNode("PRESTAMO").AppendChild(xResultado.ImportNode(xDocumentos.DocumentElement, True))
                ' The payment result is expected to have a PRESTAMO root. The detail rows were
                ' imported into it just before, and the cut date is added as FechaCorte text using
                ' the current culture's date format.
                Dim oNodoC As XmlNode = xResultado.SelectSingleNode("PRESTAMO").AppendChild(xResultado.CreateElement("FechaCorte"))
                oNodoC.InnerText = dFecha

                ' Copies the CUOTAAPAGAR attributes into child elements so the report templates
                ' can read them as fields.
                AplanarXmlTag("CUOTAAPAGAR", xResultado)

                ' Exceptions thrown while rendering or filing reach the catch below and end the
                ' run with 1000.
                convertiryEnviarMRT(oCmdEjecutar, sMRT1, sMRT2, xResultado, key.Split("-")(0), key.Split("-")(1), dFecha, oPromotora)
            Next
        Catch ex As Exception
            ' Any exception, including a missing dictionary key or an XML node absent from a
            ' gateway response, becomes error 1000 for causar.
            Lerror = 1000
        End Try
    End Sub

#Region "ProcesosMRT"

    ''' <summary>
    ''' Registers a diary transaction for the loan, renders the statement and receipt PDFs into that
    ''' transaction's folders, saves the XML, records both files, and marks the notification as
    ''' waiting.
    ''' </summary>
    Private Sub convertiryEnviarMRT(oCmdEjecutar As SqlClient.SqlCommand, sMrTCobro As String,
                                    sMRTRecibo As String, xRespuesta As Xml.XmlDocument,
                                    tdocComercial As String, comercial As String,
                                    fechaPago As DateTime, oPrestamo As PRSTSM)
        Dim xmlRes As New XmlDocument
        Dim sIdDiario As String = ""
        Dim sDirArchivo As String = ""
        Dim sDirArchivoR As String = ""
        Dim sDirFaltante As String = ""
        Dim sPathServFtxPathConfig As String
        Dim sEmailPromotora As String
        ' The promoter's email is fetched from the person record and passed to the diary
        ' transaction.
        sEmailPromotora = loFrnLorrinix.TraerColumnaPersona(tdocComercial, comercial, "Email")

        ' Without the PathArchivosXIdDiario setting the method returns quietly. Nothing is
        ' rendered and no error is raised, so the run can still commit.
        If Not ConfigurationManager.AppSettings("PathArchivosXIdDiario") Is Nothing Then
            sPathServFtxPathConfig = ConfigurationManager.AppSettings("PathArchivosXIdDiario")
        Else
            Exit Sub
        End If
        ' The diary transaction returns an IdDiario that names the folder holding the attachments
        ' and the mail body for this loan.
        xmlRes = loFrnLorrinix.crearTransaccionDiario("0903", 0, oPrestamo.TDoc & "-" & oPrestamo.NDoc, "Facturación " & oPrestamo.Ctivo.ToString(), oPrestamo.IdPrestamo, "FREDFACTURACION", "", oCmdEjecutar, "P", "0", oPrestamo.Solicitud, "", "", "", "GENADJUNTOS", "1", sEmailPromotora)

        ' If the response has no ERROR node, nothing is generated and no error is raised.
        If Not xmlRes.SelectSingleNode("RESPUESTA/ERROR") Is Nothing Then
            ' An ERROR value of 0 or less counts as success. A non-numeric value makes CInt throw.
            If Not CInt(xmlRes.SelectSingleNode("RESPUESTA/ERROR").InnerText) > 0 Then
                ' On success without an IdDiario attribute, nothing is generated.
                If Not xmlRes.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                    sIdDiario = xmlRes.SelectSingleNode("//TRANSACCION/@IdDiario").Value.Trim()

                    ' The statement name combines the day, the Spanish month name, the year and
                    ' Ctivo. For day 5 of month 3 it reads "Estado de cuenta 5 Marzo <year>
                    ' <Ctivo>.pdf" under <base>/<ID>/<IdDiario>/ADJUNTO.
                    sDirArchivo = sPathServFtxPathConfig & "/" & oPrestamo.IdLorrinix.ToUpper.Trim() & "/" & sIdDiario & "/ADJUNTO/" & _
                                  "Estado de cuenta " & fechaPago.Day.ToString & " " & getMes(fechaPago.Month) & " " & _
                                  fechaPago.Year.ToString & " " & oPrestamo.Ctivo & ".pdf"
                    sDirArchivoR = sPathServFtxPathConfig & "/" & oPrestamo.IdLorrinix.ToUpper.Trim() & "/" & sIdDiario & "/ADJUNTO/" & _
                                  "Recbido " & fechaPago.Day.ToString & " " & getMes(fechaPago.Month) & " " & _
                                  fechaPago.Year.ToString & " " & oPrestamo.Ctivo & ".pdf"
                    ' The HTML mail-body path under CMENSAJE is only cleared here; its contents
                    ' are not written by this class.
                    sDirFaltante = sPathServFtxPathConfig & "/" & oPrestamo.IdLorrinix.ToUpper.Trim() & "/" & sIdDiario & "/CMENSAJE/" & "infCorreo" & oPrestamo.IdPrestamo & ".html"

                    ' Both folders are created when absent, because the report renderer writes
                    ' straight to these paths.
                    If Not System.IO.Directory.Exists(sPathServFtxPathConfig & "/" & oPrestamo.IdLorrinix.ToUpper.Trim() & "/" & sIdDiario & "/ADJUNTO") Then
                        System.IO.Directory.CreateDirectory(sPathServFtxPathConfig & "/" & oPrestamo.IdLorrinix.ToUpper.Trim() & "/" & sIdDiario & "/ADJUNTO")
                    End If
                    If Not System.IO.Directory.Exists(sPathServFtxPathConfig & "/" & oPrestamo.IdLorrinix.ToUpper.Trim() & "/" & sIdDiario & "/CMENSAJE") Then
                        System.IO.Directory.CreateDirectory(sPathServFtxPathConfig & "/" & oPrestamo.IdLorrinix.ToUpper.Trim() & "/" & sIdDiario & "/CMENSAJE")
                    End If

                    ' An earlier statement or message file with the same name is removed before
                    ' regenerating.
                    If System.IO.File.Exists(sDirArchivo) Then
                        System.IO.File.Delete(sDirArchivo)
                    End If
                    If System.IO.File.Exists(sDirFaltante) Then
                        System.IO.File.Delete(sDirFaltante)
                    End If


                    'generando archivo de cuentas

                    rnStimulsoft.generateReportFromXML(xRespuesta, sMrTCobro, sDirArchivo)
                    ' The receipt uses the same result XML as the statement but the second
                    ' template.
                    rnStimulsoft.generateReportFromXML(xRespuesta, sMRTRecibo, sDirArchivoR)

                    ' A copy of the result XML is saved with a name built from Ctivo and the
                    ' accrual date.
                    almacenarXML(xRespuesta, "Facturación " & oPrestamo.Ctivo.ToString() & " " & fechaPago.Day.ToString & " " & getMes(fechaPago.Month) & " " & fechaPago.Year.ToString & ".xml", oPrestamo)

                    ' The statement is recorded under an "EC" subpath of
                    ' Producto\IdLorrinix\Producto\Solicitud, tagged "PDF EC".
                    insertUpdateArchivoLocal("", idkatios.Trim().ToUpper(), "Producto", "Estado de cuenta " & getMes(fechaPago.Month) & " " & fechaPago.Year.ToString, Now.ToString("yyyy/MM/dd"), _
                                            "Producto\" & oPrestamo.IdLorrinix.Trim() & "\" & oPrestamo.Producto.Trim() & "\" & oPrestamo.Solicitud.Trim() & "\" & "EC\", sDirArchivo, "Imagenes", "NINTERNO", ".PDF", "", Now.ToString("yyyy/MM/dd"), "Facturación " & oPrestamo.Ctivo.ToString() & " " & fechaPago.Day.ToString & " " & getMes(fechaPago.Month) & " " & fechaPago.Year.ToString, "PDF EC", oPrestamo.Producto.Trim(), oPrestamo.Ctivo.ToString().Trim(), "WEB", "1", oPrestamo.IdLorrinix.Trim(), oCmdEjecutar)
                    ' The receipt is recorded the same way under "RC", tagged "PDF RC".
                    insertUpdateArchivoLocal("", idkatios.Trim().ToUpper(), "Producto", "Recibo " & getMes(fechaPago.Month) & " " & fechaPago.Year.ToString, Now.ToString("yyyy/MM/dd"), _
                                            "Producto\" & oPrestamo.IdLorrinix.Trim() & "\" & oPrestamo.Producto.Trim() & "\" & oPrestamo.Solicitud.Trim() & "\" & "RC\", sDirArchivoR, "Imagenes", "NINTERNO", ".PDF", "", Now.ToString("yyyy/MM/dd"), "Recibos " & oPrestamo.Ctivo.ToString() & " " & fechaPago.Day.ToString & " " & getMes(fechaPago.Month) & " " & fechaPago.Year.ToString, "PDF RC", oPrestamo.Producto.Trim(), oPrestamo.Ctivo.ToString().Trim(), "WEB", "1", oPrestamo.IdLorrinix.Trim(), oCmdEjecutar)
                    ' Sets the diary notification state to "ESPERA" after both files are filed.
                    loFrnLorrinix.updEstadoDiarioNotificacion("ESPERA", sIdDiario, oCmdEjecutar)
                End If
            Else
                ' A positive gateway error is rethrown as an exception carrying its text.
                ' IUCreditoPromotora turns it into 1000.
                Throw New Exception(xmlRes.SelectSingleNode("RESPUESTA/ERROR").InnerText)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the result XML under
    ''' pathFTP/SYNC/Imagenes/&lt;id&gt;/Producto/&lt;id&gt;/&lt;PRODUCT&gt;/&lt;Ctivo&gt;/XEC,
    ''' creating the folder when needed and replacing a file with the same name.
    ''' </summary>
    Private Sub almacenarXML(xRespuesta As XmlDocument, sNombre As String, oPrestamo As PRSTSM)
        Dim sPath As String = ConfigurationManager.AppSettings("pathFTP").ToString() & "/SYNC/Imagenes/" & idkatios.Trim() & "/Producto/" & idkatios.Trim() & "/" & oPrestamo.Producto.ToUpper().Trim() & "/" & oPrestamo.Ctivo.ToString().Trim() & "/" & "XEC"

        If Not System.IO.Directory.Exists(sPath) Then
            System.IO.Directory.CreateDirectory(sPath)
        End If

        If System.IO.File.Exists(sPath & "/" & sNombre) Then
            System.IO.File.Delete(sPath & "/" & sNombre)
        End If

        xRespuesta.Save(sPath & "/" & sNombre)

    End Sub

    ''' <summary>
    ''' Copies a local file into the SYNC tree (only when TipoEjecucion is "1"), uploads it to
    ''' storage and records it in the database. Failures are returned as RESPUESTA XML: ERROR 2 for
    ''' the local copy, ERROR 1 otherwise.
    ''' </summary>
    Function insertUpdateArchivoLocal(ByVal isNDoc As String, ByVal isIdLorrinix As String, ByVal isTipo As String, ByVal isMemo As String, ByVal isFecha As String, ByVal isPath As String, ByVal isPathLocal As String, ByVal carpetaRaiz As String, ByVal isNInterno As String, ByVal isExtension As String, ByVal isTDoc As String, ByVal isFechaMod As String, ByVal isNombre As String, ByVal isTag As String, ByVal isTipoProd As String, ByVal isIdProducto As String, ByVal isOrigen As String, ByVal isTipoEjecucion As String, ByVal isKAsociada As String, oCmdEjecutar As SqlClient.SqlCommand) As XmlDocument

        Dim xResult As New System.Xml.XmlDocument()
        ' Storage client built from the pathBaseImg and URLStorage settings. A missing setting
        ' throws here, before the Try, so the exception reaches the caller.
        Dim loStorage As ElraZo.ABSStorage = New RenveRex.Storage().getStorage(System.Configuration.ConfigurationManager.AppSettings("pathBaseImg").ToString(), System.Configuration.ConfigurationManager.AppSettings("URLStorage").ToString())
        Dim sErrorStorage As String = "", sDir As String = "", sSync As String = ConfigurationManager.AppSettings("SYNC").ToString(), sNombre As String = isNombre
        Dim sErrorCarpeta As String = ""
        Dim oInfoArchivo As System.IO.FileInfo
        Dim lSize As Long = 0
        Try
            ' isPath is normalized to backslashes. The same value goes to the database record and
            ' into the storage name.
            isPath = isPath.Replace("/", "\")
            ' An empty Idkatios on the gateway skips all copying and returns ERROR 1.
            If loFrnLorrinix.Idkatios <> "" Then
                If ConfigurationManager.AppSettings("TipoEjecucion").ToString().Equals("1") Then
                    Try
                        ' The full target path is built with backslashes and then turned into
                        ' forward slashes, so mixed separators in the parts end up consistent.
                        Dim sDirArchivos As String = (sSync & "\" & carpetaRaiz & "\" & isIdLorrinix & "\" & isPath & "\" & sNombre & isExtension).Replace("\", "/") 'Primero coloco la ruta de la imagen física
                        Dim SDirCarpeta As String = ""
                        ' Stopping at Length-2 creates every parent folder but not the file name.
                        ' For "a/b/c.pdf" it creates "a/" and then "a/b/".
                        For i = 0 To sDirArchivos.Split("/").Length - 2 'Luego creo toda la estructura de carpetas físicas
                            SDirCarpeta = SDirCarpeta & sDirArchivos.Split("/").GetValue(i).ToString() & "/"
                            If Not System.IO.Directory.Exists(SDirCarpeta) Then
                                System.IO.Directory.CreateDirectory(SDirCarpeta)
                            End If
                        Next
                        ' An existing copy is removed first because File.Copy without overwrite
                        ' fails when the target exists.
                        If System.IO.File.Exists(sDirArchivos) Then 'Por último verifico si ya existe el archivo y si existe lo borro
                            System.IO.File.Delete(sDirArchivos)
                        End If

                        System.IO.File.Copy(isPathLocal, sDirArchivos) 'Se copió el archivo
                    Catch ex As Exception
                        ' A failed local copy returns ERROR 2 at once, so no upload or database
                        ' record is made.
                        xResult.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
                        Return xResult
                    End Try
                End If

                ' The size of the local file is stored with the database record.
                oInfoArchivo = My.Computer.FileSystem.GetFileInfo(isPathLocal)
                lSize = oInfoArchivo.Length

                ' The storage name flattens every separator to "-" and collapses doubled dashes.
                ' "Imagenes\ID\Producto\...\EC\" plus "\" plus the name gives
                ' "Imagenes-ID-Producto-...-EC-<name>.PDF".
                loStorage.copyFile(isPathLocal, "SpoolImagenes/" & (carpetaRaiz & "\" & isIdLorrinix.Trim() & "\" & isPath & "\" & sNombre & isExtension).Replace("\", "-").Replace("/", "-").Replace("--", "-"), sErrorStorage)
                ' The database response becomes the method's result on the success path.
                xResult = loFrnLorrinix.insertUpdateArchivo(isNDoc, isIdLorrinix, isTipo, isMemo, isFecha, isPath, isNInterno, isExtension, isTDoc, isFechaMod, sNombre & isExtension, isTag, isTipoProd, isIdProducto, isOrigen, isTipoEjecucion, isKAsociada, lSize, oCmdEjecutar)
            Else
                xResult.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Idkatios No Existe</DESCRIPCION></RESPUESTA>")
            End If
        Catch ex As Exception
            ' Any other exception, such as a missing local file for GetFileInfo, is returned as
            ' ERROR 1 with its message.
            xResult.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
        End Try
        Return xResult
    End Function

    ''' <summary>
    ''' Maps 1 to 12 onto Spanish month names. Any other value leaves the function result at its
    ''' default, Nothing.
    ''' </summary>
    Private Function getMes(oMes As Double) As String
        Select Case oMes
            Case 1
                getMes = "Enero"
            Case 2
                getMes = "Febrero"
            Case 3
                getMes = "Marzo"
            Case 4
                getMes = "Abril"
            Case 5
                getMes = "Mayo"
            Case 6
                getMes = "Junio"
            Case 7
                getMes = "Julio"
            Case 8
                getMes = "Agosto"
            Case 9
                getMes = "Septiembre"
            Case 10
                getMes = "Octubre"
            Case 11
                getMes = "Noviembre"
            Case 12
                getMes = "Diciembre"
            Case Else

        End Select

    End Function

    ''' <summary>
    ''' Returns the CodeHTML attribute of the template with the given id, or an empty string when
    ''' the response lacks it.
    ''' </summary>
    Private Function cargarMrt(ByVal idMRT As String) As String
        Dim sCadMRT As String = ""
        Dim xPlantilla As XmlDocument
        Dim rnReporteBI As New ServGenerales.Negocio.RNReporteBI(idkatios, "", "")
        xPlantilla = rnReporteBI.get_template_reporte(idMRT)

        If xPlantilla.SelectSingleNode("RESPUESTA/RPTemplate/@CodeHTML") IsNot Nothing Then
            sCadMRT = xPlantilla.SelectSingleNode("RESPUESTA/RPTemplate/@CodeHTML").InnerText()
        End If
        Return sCadMRT
    End Function

    ''' <summary>
    ''' Adds a "&lt;name&gt;PLANO" element beside the named child of the root. Each attribute
    ''' becomes a child element, and each child element becomes "&lt;child&gt;PLANO" with its own
    ''' attributes as elements. Exceptions are swallowed, so the copy can be left partial.
    ''' </summary>
    Private Sub AplanarXmlTag(sNombreNodo As String, ByRef xDocOrigen As XmlDocument)
        Dim oNodoTag1 As XmlNode
        Dim Attr As XmlAttribute
        Dim oNodoTagPlano As XmlNode
        Dim nodoAtributo As XmlNode
        Dim oNodoTagArray As XmlNodeList
        Dim oNodoHijo As XmlNode
        Try
            ' Only a direct child of the document element is searched. If none exists, the
            ' document is left unchanged.
            oNodoTag1 = xDocOrigen.DocumentElement.SelectSingleNode(sNombreNodo)
            If oNodoTag1 Is Nothing Then Exit Sub
            ' The flat copy is appended to the root; the original node stays in place.
            oNodoTagPlano = xDocOrigen.DocumentElement.AppendChild(xDocOrigen.CreateElement(sNombreNodo & "PLANO"))
            For Each Attr In oNodoTag1.Attributes
                nodoAtributo = oNodoTagPlano.AppendChild(xDocOrigen.CreateElement(Attr.Name))
                nodoAtributo.InnerText = Attr.InnerText
            Next
            oNodoTagArray = oNodoTag1.SelectNodes("*")
            ' The loop reuses the search variable and goes one level deep. Grandchildren and text
            ' content are not copied.
            For Each oNodoTag1 In oNodoTagArray
                oNodoHijo = oNodoTagPlano.AppendChild(xDocOrigen.CreateElement(oNodoTag1.Name & "PLANO"))
                For Each Attr In oNodoTag1.Attributes
                    nodoAtributo = oNodoHijo.AppendChild(xDocOrigen.CreateElement(Attr.Name))
                    nodoAtributo.InnerText = Attr.InnerText

                Next
            Next
        Catch ex As Exception
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Adds one PRESTAMODET row to xDocumentos for each due loan of this Comercial. Each row
    ''' combines the query row with balances as of dFecha and three derived amounts: PagoCliente,
    ''' Bonifica and PagoNetoADepositar.
    ''' </summary>
    Private Sub armarDetallePrestamos(sComercial As String, dFecha As Date, ByRef oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long)
        Dim attr As XmlAttribute
        ' The Comercial value is placed inside single quotes in the XPath filter, so only loans
        ' whose Comercial attribute equals the key are used.
        For Each xNodo As XmlNode In xPrestamosACausar.SelectNodes("RESPUESTA/PRE[@Comercial='" & sComercial & "']")
            Dim xRespuestaSaldos As New XmlDocument
            Dim xSaldos As XmlDocument = loFrnLorrinix.getSaldoPrestamo(dFecha, xNodo.Attributes("IdPrestamo").InnerText, oCmdEjecutar, lError)
            Dim oNodo As XmlNode = xDocumentos.DocumentElement.AppendChild(xDocumentos.CreateElement("PRESTAMODET"))
            Dim oNodoAnidado As XmlNode = oNodo.AppendChild(xDocumentos.CreateElement("Cliente"))
            oNodoAnidado.InnerText = xNodo.Attributes("NDoc").InnerText
            oNodoAnidado = oNodo.AppendChild(xDocumentos.CreateElement("NomCliente"))
            oNodoAnidado.InnerText = xSaldos.SelectSingleNode("PRESTAMO/ENCABEZADO/DEUDOR/Nombre").InnerText
            oNodoAnidado = oNodo.AppendChild(xDocumentos.CreateElement("FechaFactura"))
            oNodoAnidado.InnerText = xNodo.Attributes("FechaDesembolso").InnerText
            oNodoAnidado = oNodo.AppendChild(xDocumentos.CreateElement("NumeroVale"))
            oNodoAnidado.InnerText = xNodo.Attributes("Ctivo").InnerText
            oNodoAnidado = oNodo.AppendChild(xDocumentos.CreateElement("Importe"))
            oNodoAnidado.InnerText = xNodo.Attributes("CapitalInicial").InnerText
            oNodoAnidado = oNodo.AppendChild(xDocumentos.CreateElement("Pagos"))
            oNodoAnidado.InnerText = xNodo.Attributes("Plazo").InnerText
            oNodoAnidado = oNodo.AppendChild(xDocumentos.CreateElement("NumPagos"))
            ' VB converts the numeric string and adds 1, so a CPagadas of "3" shows installment 4.
            oNodoAnidado.InnerText = xNodo.Attributes("CPagadas").InnerText + 1
            oNodoAnidado = oNodo.AppendChild(xDocumentos.CreateElement("PagoMinimo"))
            ' PagoMinimo holds the installment's TotalCapital, not a separate minimum.
            oNodoAnidado.InnerText = xSaldos.SelectSingleNode("PRESTAMO/CUOTAAPAGAR/@TotalCapital").InnerText
            oNodoAnidado = oNodo.AppendChild(xDocumentos.CreateElement("Interes"))
            oNodoAnidado.InnerText = xSaldos.SelectSingleNode("PRESTAMO/CUOTAAPAGAR/@TotalInteres").InnerText
            oNodoAnidado = oNodo.AppendChild(xDocumentos.CreateElement("Blindaje"))
            oNodoAnidado.InnerText = xSaldos.SelectSingleNode("PRESTAMO/CUOTAAPAGAR/@TotalBlindaje").InnerText
            ' PagoCliente sums capital, interest and BLINDAJE and skips any non-numeric part. For
            ' example, 100 + 20 + 5 gives 125.
            Dim dvalor As Double = 0
            If IsNumeric(oNodo.SelectSingleNode("PagoMinimo").InnerText) Then
                dvalor = Convert.ToDouble(oNodo.SelectSingleNode("PagoMinimo").InnerText)
            End If
            If IsNumeric(oNodo.SelectSingleNode("Interes").InnerText) Then
                dvalor = dvalor + Convert.ToDouble(oNodo.SelectSingleNode("Interes").InnerText)
            End If
            If IsNumeric(oNodo.SelectSingleNode("Blindaje").InnerText) Then
                dvalor = dvalor + Convert.ToDouble(oNodo.SelectSingleNode("Blindaje").InnerText)
            End If
            oNodoAnidado = oNodo.AppendChild(xDocumentos.CreateElement("PagoCliente"))
            oNodoAnidado.InnerText = dvalor.ToString

            dvalor = 0
            ' Bonifica is Importe times a rate, divided by Pagos, divided by 100. The rate is 13
            ' for key "6-10251" and 15 otherwise, so Importe 1000 with 10 Pagos gives 15. With a
            ' Pagos of 0, Double division yields Infinity.
            If IsNumeric(oNodo.SelectSingleNode("Importe").InnerText) And IsNumeric(oNodo.SelectSingleNode("Pagos").InnerText) Then
                If sComercial = "6-10251" Then
                    dvalor = ((Convert.ToDouble(oNodo.SelectSingleNode("Importe").InnerText) * 13) / Convert.ToDouble(oNodo.SelectSingleNode("Pagos").InnerText)) / 100
                Else
                    dvalor = ((Convert.ToDouble(oNodo.SelectSingleNode("Importe").InnerText) * 15) / Convert.ToDouble(oNodo.SelectSingleNode("Pagos").InnerText)) / 100
                End If
            End If
            oNodoAnidado = oNodo.AppendChild(xDocumentos.CreateElement("Bonifica"))
            oNodoAnidado.InnerText = dvalor.ToString

            dvalor = 0
            ' The net deposit is PagoCliente minus Bonifica; with the figures above, 125 - 15 =
            ' 110.
            If IsNumeric(oNodo.SelectSingleNode("PagoCliente").InnerText) And IsNumeric(oNodo.SelectSingleNode("Bonifica").InnerText) Then
                dvalor = Convert.ToDouble(oNodo.SelectSingleNode("PagoCliente").InnerText) - Convert.ToDouble(oNodo.SelectSingleNode("Bonifica").InnerText)
            End If
            oNodoAnidado = oNodo.AppendChild(xDocumentos.CreateElement("PagoNetoADepositar"))
            oNodoAnidado.InnerText = dvalor.ToString

            oNodoAnidado = oNodo.AppendChild(xDocumentos.CreateElement("Saldo"))
            ' SaldoCapital is taken from the query row and converted to Double, then written back
            ' as text.
            oNodoAnidado.InnerText = CType(xNodo.Attributes("SaldoCapital").InnerText, Double)
        Next
    End Sub

#Region "CalculoVR"

    ''' <summary>
    ''' Reads the previous installment, numbered Plazo-1 because the caller already raised Plazo.
    ''' For Capital, Interes, Blindaje and Vencido it adds the scheduled value minus the paid value,
    ''' with an empty paid value read as 0. Scheduled 500/50/10/0 against paid 300/50/0/0 gives 210.
    ''' </summary>
    Private Function calcularSaldoAnterior(oPrestamo As PRSTSM, ByRef oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, ByRef seguroVencido As Double) As Double
        Dim saldoAnterior As Double = 0
        ' The previous installment must exist in DetalleVar, and so must each concept read below;
        ' otherwise a NullReference reaches the caller's catch as error 1000.
        Dim oAmortMax As DetalleVar = oPrestamo.DetalleVar.Find(Function(X) X.NoCuota = oPrestamo.Plazo - 1)
        Dim sValor As String = loFrnLorrinix.prestamo_GetValorPagadoAmortizacionVariable(oPrestamo.IdPrestamo, oPrestamo.Plazo - 1, "KPAGADO")
        If sValor = String.Empty Then sValor = "0"
        saldoAnterior = saldoAnterior + (oAmortMax.conceptos.Find(Function(x) x.concepto = "Capital").valor - sValor)
        sValor = loFrnLorrinix.prestamo_GetValorPagadoAmortizacionVariable(oPrestamo.IdPrestamo, oPrestamo.Plazo - 1, "IPAGADO")
        If sValor = String.Empty Then sValor = "0"
        saldoAnterior = saldoAnterior + (oAmortMax.conceptos.Find(Function(x) x.concepto = "Interes").valor - sValor)
        sValor = loFrnLorrinix.prestamo_GetValorPagadoAmortizacionVariable(oPrestamo.IdPrestamo, oPrestamo.Plazo - 1, "BPAGADO")
        If sValor = String.Empty Then sValor = "0"
        saldoAnterior = saldoAnterior + (oAmortMax.conceptos.Find(Function(x) x.concepto = "Blindaje").valor - sValor)
        sValor = loFrnLorrinix.prestamo_GetValorPagadoAmortizacionVariable(oPrestamo.IdPrestamo, oPrestamo.Plazo - 1, "VPAGADO")
        If sValor = String.Empty Then sValor = "0"
        saldoAnterior = saldoAnterior + (oAmortMax.conceptos.Find(Function(x) x.concepto = "Vencido").valor - sValor)
        sValor = loFrnLorrinix.prestamo_GetValorPagadoAmortizacionVariable(oPrestamo.IdPrestamo, oPrestamo.Plazo - 1, "SPAGADO")
        If sValor = String.Empty Then sValor = "0"
        ' The unpaid insurance is the SEGURO charge minus its paid amount. That loan must
        ' therefore have a SEGURO charge.
        seguroVencido = seguroVencido + (CType(oPrestamo.PrestamosCargosA.Find(Function(x) x.Nombre = "SEGURO").Valor, Double) - sValor)

        ' Insurance carried over from earlier months is added on top, so it keeps accumulating
        ' until paid.
        If oAmortMax.conceptos.Find(Function(x) x.concepto = "SeguroVencido") IsNot Nothing Then
            seguroVencido = seguroVencido + oAmortMax.conceptos.Find(Function(x) x.concepto = "SeguroVencido").valor
        End If

        ' Counts the previous installment as paid only while Cpagadas is below Plazo-1. With Plazo
        ' 4, Cpagadas 2 becomes 3, and 3 stays 3.
        If oPrestamo.Plazo - 1 > oPrestamo.PRSTMSSALDOS.Cpagadas Then
            oPrestamo.PRSTMSSALDOS.Cpagadas = oPrestamo.PRSTMSSALDOS.Cpagadas + 1
        End If

        loFrnLorrinix.prestamos_updSaldosP(oPrestamo, oCmdEjecutar, lError)
        Return saldoAnterior
    End Function

    ''' <summary>
    ''' Reloads an existing promoter loan and resets its capital and capital balance to this month's
    ''' total. It also marks the loan ACTIVO and adds one to Plazo so the new installment gets the
    ''' next number. Both the loan and its balances are saved in the shared transaction.
    ''' </summary>
    Private Function cargarPrestamoPromotora(idPrestamo As String, ByRef oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, dCapitalMes As Double) As PRSTSM
        Dim oPromotora As PRSTSM = loFrnLorrinix.get_OPrestamo(idPrestamo, oCmdEjecutar, lError, "1")
        oPromotora.CapitalInicial = dCapitalMes
        oPromotora.CapitalSolicitado = dCapitalMes
        oPromotora.PRSTMSSALDOS.SaldoCapital = dCapitalMes
        oPromotora.IdEstado = "ACTIVO"
        oPromotora.Plazo = oPromotora.Plazo + 1
        loFrnLorrinix.prestamos_upd(oPromotora, oCmdEjecutar, lError)
        loFrnLorrinix.prestamos_updSaldosP(oPromotora, oCmdEjecutar, lError)
        Return oPromotora
    End Function

    ''' <summary>
    ''' Builds the loan's single new installment from the promoter's totals and the carried
    ''' balances, then saves the balances and writes the installment through
    ''' addAmortizacionVarFromDetalleVar.
    ''' </summary>
    Private Sub ArmarDetalleVar(dFecha As Date, sKey As String, ByRef oPrestamo As PRSTSM, xProConfGen As Xml.XmlDocument, ByRef oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, saldoAnterior As Double, seguroVencido As Double)
        Dim total As Double = 0
        Dim oAmortizacion As New DetalleVar
        ' The single installment is numbered with the already raised Plazo. Its due date is
        ' the cut date dFecha.
        oAmortizacion.NoCuota = oPrestamo.Plazo
        oAmortizacion.FechaVencimiento = Format(dFecha, "yyyy/MM/dd")
        ' Six concepts are added: Capital, Interes, Blindaje, Vencido, SeguroVencido and FECHA.
        ' With capital 1000, interest 120, BLINDAJE 30, Vencido 210 and SeguroVencido 15, the
        ' summed values come to 1375.
        Dim oConcepto As ConceptoDetalle
        '***agregar capital
        oConcepto = New ConceptoDetalle
        oConcepto.concepto = "Capital"
        oConcepto.valor = dTotalCapital(sKey)
        total = total + dTotalCapital(sKey)
        oAmortizacion.conceptos.Add(oConcepto)
        '***agregar interes
        oConcepto = New ConceptoDetalle
        oConcepto.concepto = "Interes"
        oConcepto.valor = dTotalInt(sKey)
        total = total + dTotalInt(sKey)
        oAmortizacion.conceptos.Add(oConcepto)
        '***agregar blindaje
        oConcepto = New ConceptoDetalle
        oConcepto.concepto = "Blindaje"
        oConcepto.valor = dBlindaje(sKey)
        total = total + dBlindaje(sKey)
        oAmortizacion.conceptos.Add(oConcepto)
        '***agregar vencido
        oConcepto = New ConceptoDetalle
        oConcepto.concepto = "Vencido"
        oConcepto.valor = saldoAnterior
        total = total + saldoAnterior
        oAmortizacion.conceptos.Add(oConcepto)
        '***agregar SeguroVencido
        oConcepto = New ConceptoDetalle
        oConcepto.concepto = "SeguroVencido"
        oConcepto.valor = seguroVencido
        total = total + seguroVencido
        oAmortizacion.conceptos.Add(oConcepto)
        '***agregar fecha pago
        oConcepto = New ConceptoDetalle
        oConcepto.concepto = "FECHA"
        ' FECHA carries value 0 and is not included in the total.
        oConcepto.valor = 0
        oAmortizacion.conceptos.Add(oConcepto)
        'agregar detalleVar al prestamo
        oPrestamo.DetalleVar = New List(Of DetalleVar)
        oPrestamo.DetalleVar.Add(oAmortizacion)

        'trasladar las amortizaciones variables a la tabla de amortización fija.
        loFrnLorrinix.prestamos_updSaldosP(oPrestamo, oCmdEjecutar, lError)
        oPrestamo.addAmortizacionVarFromDetalleVar(lError, oCmdEjecutar, loFrnLorrinix)
    End Sub

    ''' <summary>
    ''' Creates the promoter loan. A simulation fills the defaults, the loan is rebuilt from the
    ''' response, and fields are then overridden. Plazo 1 makes the first installment number 1, and
    ''' Comercial is set to "TDoc-NDoc" to match the dictionary key. Ctivo is converted from NDoc,
    ''' so a non-numeric document number throws.
    ''' </summary>
    Private Function crearPrestamoPromotora(sProducto As String, xProConfGen As Xml.XmlDocument, dFechaCorte As Date, sTDoc As String, sNDoc As String, dValor As Double, dValorCuota As Double, oCmdEjecutar As SqlClient.SqlCommand, ByRef lerror As Long) As PRSTSM
        Dim oPrestamo As New PRSTSM
        Dim rnPrestamos As New Prestamos.Negocio.RNPrestamo(idkatios)
        Dim xRespuesta As New XmlDocument
        Dim sNumIdentificacionSolicitante As String
        sNumIdentificacionSolicitante = sNDoc
        Dim sNombreSolicitante As String = loFrnLorrinix.TraerColumnaPersona(sTDoc, sNDoc, "NOMBRES")
        oPrestamo.Producto = sProducto
        oPrestamo.CapitalInicial = dValor
        oPrestamo.CapitalSolicitado = dValor
        oPrestamo.ValorCuotaCorriente = dValorCuota
        oPrestamo.Plazo = 1
        oPrestamo.IdTipoPrestamo = "VARMX"
        oPrestamo.IdPrestamo = ""
        oPrestamo.Solicitud = sNumIdentificacionSolicitante
        oPrestamo.Adicionales = New XmlDocument
        oPrestamo.Adicionales.LoadXml("<ADICIONALES/>")
        ' The simulation runs under "1-1" with the partially filled loan; its response provides
        ' the defaults for the new object.
        xRespuesta = rnPrestamos.prestamo_simulacionXML("1-1", oPrestamo)
        oPrestamo = New PRSTSM(xRespuesta)
        ' The rebuilt credit keeps the Solicitud but not the Adicionales, which addPrestamos reads with it.
        oPrestamo.Adicionales.LoadXml("<ADICIONALES/>")
        oPrestamo.Ctivo = CType(sNumIdentificacionSolicitante, Decimal)
        oPrestamo.Solidarios = armarXMLSolidarios(sNombreSolicitante, sTDoc, sNDoc)
        oPrestamo.FechaInicial = dFechaCorte
        oPrestamo.FechaCreacion = CType(Format(Now(), "yyyy/MM/dd"), Date)
        oPrestamo.Linea = ""
        oPrestamo.Empresa = "NO APLICA"
        oPrestamo.KAsociada = ""
        oPrestamo.OFCodigo = "1"
        oPrestamo.Comercial = sTDoc & "-" & sNDoc
        oPrestamo.TipoPago = AmortizacionVar.AmortizacionVariable
        oPrestamo.PGCodigo = ""
        oPrestamo.Nombre = ""
        oPrestamo.Interes = "0"
        oPrestamo.Asociado1 = ""
        oPrestamo.Asociado2 = ""
        oPrestamo.Asociado3 = ""
        oPrestamo.IdProductoRetoma = "0"
        oPrestamo.CrearCuenta = 1
        ' The new installment value is added to the simulated ValorCuotaTotal instead of replacing
        ' it.
        oPrestamo.ValorCuotaTotal = oPrestamo.ValorCuotaTotal + dValorCuota
        oPrestamo.IdPrestamo = 0
        oPrestamo.TDoc = sTDoc
        oPrestamo.NDoc = sNDoc
        oPrestamo.Descripcion = oPrestamo.Ctivo.ToString() & " PF " & sNombreSolicitante
        oPrestamo.IdEstado = "ACTIVO"
        ' The capital balance and the disbursed amount both start at the capital total.
        oPrestamo.PRSTMSSALDOS.SaldoCapital = oPrestamo.CapitalInicial
        oPrestamo.SaldoDesembolsado = oPrestamo.CapitalInicial
        loFrnLorrinix.addPrestamos(oPrestamo, oCmdEjecutar, lerror, xRespuesta, "")
        loFrnLorrinix.cambioEstadoCredito(oPrestamo, "", "", oCmdEjecutar)
        loFrnLorrinix.cambioEstadoCredito(oPrestamo, "", "", oCmdEjecutar)

        Return oPrestamo
    End Function

    ''' <summary>
    ''' Builds the SOLIDARIOS XML with a single Titular row. Type, name and document are escaped, so
    ''' characters such as &amp; or &lt; keep the XML well formed. The document number also serves
    ''' as IdUsuario.
    ''' </summary>
    Private Function armarXMLSolidarios(nombre As String, tdoc As String, ndoc As String) As String
        Return "<SOLIDARIOS>
	                    <Row>
		                    <TipoDoc>" & System.Security.SecurityElement.Escape(tdoc) & "</TipoDoc>
		                    <Nombre>" & System.Security.SecurityElement.Escape(nombre) & "</Nombre>
		                    <Documento>" & System.Security.SecurityElement.Escape(ndoc) & "</Documento>
		                    <IdUsuario>" & System.Security.SecurityElement.Escape(ndoc) & "</IdUsuario>
		                    <Tipo>Titular</Tipo>
		                    <CiuDocumento/>
		                    <Edad></Edad>
	                    </Row>
                    </SOLIDARIOS>"
    End Function

    ''' <summary>
    ''' Looks up the promoter loan id by id, product, TDoc and NDoc, with single quotes doubled
    ''' inside the literals. The caller treats a blank result as no loan.
    ''' </summary>
    Private Function getPrestamoPromotora(sTdoc As String, sNdoc As String) As String
        Dim sql As String = "SELECT IDPRESTAMO FROM PRSTMS PRE WITH(NOLOCK) WHERE IDKATIOS='" & Replace(idkatios, "'", "''") & "' AND Producto='PROMOTORAS-IXRAVEX' " & _
                            " AND TDoc='" & Replace(sTdoc, "'", "''") & "' AND NDoc='" & Replace(sNdoc, "'", "''") & "' "
        Return loFrnLorrinix.ejecutarQueryGenerico(sql, "2", "0")
    End Function

    ''' <summary>
    ''' Loads the loans whose next installment is due on dFecha. For each, it finds installment
    ''' Ccausadas+1 and adds its Capital and Interes and the loan's BLINDAJE charge under the loan's
    ''' Comercial. It then counts that installment as accrued. Two loans of one Comercial with
    ''' capital 300 and 200 leave 500 under that key.
    ''' </summary>
    Private Sub calcularValoresxComercial(dFecha As Date, oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long)
        xPrestamosACausar = TraerPrestamosACausar(dFecha)
        For Each oNodo As XmlNode In xPrestamosACausar.SelectNodes("RESPUESTA/PRE")
            Dim oAmort As DetalleVar
            Dim oPrestamo As PRSTSM = loFrnLorrinix.get_OPrestamo(oNodo.Attributes("IdPrestamo").InnerText, oCmdEjecutar, lError, "1")
            ' A loan whose installment is missing from DetalleVar is skipped without error and
            ' without being counted as accrued.
            oAmort = oPrestamo.DetalleVar.Find(Function(X) X.NoCuota = oPrestamo.PRSTMSSALDOS.Ccausadas + 1)
            If Not oAmort Is Nothing Then
                If Not oAmort.conceptos.Find(Function(x) x.concepto = "Capital") Is Nothing Then
                    AgregarValor(dTotalCapital, oPrestamo.Comercial, oAmort.conceptos.Find(Function(X) X.concepto = "Capital").valor)
                End If
                If Not oAmort.conceptos.Find(Function(x) x.concepto = "Interes") Is Nothing Then
                    AgregarValor(dTotalInt, oPrestamo.Comercial, oAmort.conceptos.Find(Function(X) X.concepto = "Interes").valor)
                End If
                If Not oPrestamo.PrestamosCargosA.Find(Function(x) x.Nombre = "BLINDAJE") Is Nothing Then
                    ' BLINDAJE comes from the loan's charges, not from the installment, so the
                    ' full charge is added for each due loan.
                    AgregarValor(dBlindaje, oPrestamo.Comercial, oPrestamo.PrestamosCargosA.Find(Function(X) X.Nombre = "BLINDAJE").Valor)
                End If
                oPrestamo.PRSTMSSALDOS.Ccausadas = oPrestamo.PRSTMSSALDOS.Ccausadas + 1
                ' Ccausadas rises by one, so the same installment is not picked again on a later
                ' run.
                loFrnLorrinix.prestamos_updSaldosP(oPrestamo, oCmdEjecutar, lError)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds to an existing key or creates it with the value, so repeated keys accumulate instead of
    ''' failing.
    ''' </summary>
    Private Sub AgregarValor(ByRef dAgregar As System.Collections.Generic.Dictionary(Of String, Double), sKey As String, dValor As Double)
        If dAgregar.ContainsKey(sKey) Then
            dAgregar(sKey) = dAgregar(sKey) + dValor
        Else
            dAgregar.Add(sKey, dValor)
        End If
    End Sub

    ''' <summary>
    ''' Selects the active loans of this id whose variable installment number Ccausadas+1 has a
    ''' FechaVencimiento equal to dFecha, compared as yyyy-MM-dd. Rows come back as PRE elements,
    ''' read below the RESPUESTA root. The Ccausadas column is returned already increased by one.
    ''' </summary>
    Private Function TraerPrestamosACausar(dFecha As Date)
        Dim sql As String = "select DISTINCT PRE.IdPrestamo,PRE.NDoc, PRE.Comercial , PRE.FechaDesembolso, PRE.Ctivo,pre.CapitalInicial," & _
        " pre.Plazo,PS.CPagadas, PS.SaldoCapital,PS.Ccausadas +1 Ccausadas from Prstms PRE WITH(NOLOCK) " & _
        " INNER JOIN PrstmsSaldos PS WITH(NOLOCK) ON PS.IdLorrinix=PRE.IdLorrinix AND PS.IdPrestamo=PRE.IdPrestamo" & _
        " INNER JOIN AmortizacionVariable AV WITH(NOLOCK) ON PRE.IdLorrinix=AV.IdLorrinix AND PRE.IdPrestamo=AV.IdPrestamo  AND PS.Ccausadas +1=AV.Cuota" & _
        " WHERE PRE.IdLorrinix='" & Replace(idkatios, "'", "''") & "' AND PRE.IDESTADO='ACTIVO' AND AV.FechaVencimiento='" & Format(dFecha, "yyyy-MM-dd") & "'" & _
        " FOR XML RAW('PRE'),TYPE"
        Dim oXml As XmlDocument = loFrnLorrinix.ejecutarQueryGenerico(sql, "1", "0")
        Return oXml
    End Function

#End Region

End Class
