Imports PrisaDex
Imports System.Security.Cryptography
Imports System.Web
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.XPath
Imports System.IO
Imports Trace.we7Trace
Imports ElraZo
Imports ElraZo.aoStorage
Imports System.Net.Mail

Partial Public Class FRNKatios
    ''' <summary>
    ''' Loads PRESTAMO elements from an XML file and, per loan, deletes and recreates it with
    ''' header, balances, charges and insurance intervals. It then replays TRX in passes: DESTINO
    ''' CARTERA up to FechaInicial; DESTINO CARTERA by month; all payments, disbursements and ADMIN
    ''' up to FechaInicial; advance disbursements; a monthly pass with balance application and
    ''' accrual; a closing window; and a tail after the cut-off. Each posting has its own SQL
    ''' transaction. The result is a RESPUESTA document, or Nothing when a transaction cannot be
    ''' opened.
    ''' </summary>
    Public Function prestamo_AddMGRv1(ByVal xMigracion As String, ByVal bAplicaTRX As Boolean, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sModeloVenta As String, _
                                      ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String, ByRef oProceso As ProcesosEA, Optional ByVal isFechaCorte As String = Nothing, _
                                      Optional ByVal bServicio As Boolean = True) As XmlDocument
        ' Writes the start marker before the Try, so the trace shows the run began even when the
        ' input cannot be read.
        Trace.we7Trace.GetInstance.escribir(1, "Empezo migracion Prestamos", "Entro")
        ' This is the document returned on normal completion and from the outer Catch. The Return
        ' Nothing exits after a failed crearTransaccion never fill it.
        Dim xmlResult As New XmlDocument
        ' Collects failure entries from loan creation, charges, each posting and both Catch
        ' blocks. One instance serves every loan for the whole run.
        Dim oError As New IError
        ' Set to the created loan's trimmed description and cleared with the other per-loan values
        ' at FinPrestamoAMIG.
        Dim AmortRevivir As String = ""
        Dim o As Globales
        o = Globales.GetInstance()
        ' Holds the whole migration document. Every PRESTAMO visited by the deletion pass and by
        ' the main loop is a node of it.
        Dim xCampos As New XmlDocument
        ' Charges to post for the current loan. All of them are sent inside one SQL transaction,
        ' and the POLIZA charge, when one is built, is appended last.
        Dim listCargos As New List(Of PrestamosCargos)
        ' A single POLIZA charge object for the whole run. Its fields and IdPrestamo are
        ' overwritten for each loan that has policy intervals.
        Dim oCargoPoliza As New PrestamosCargos
        ' Loan-level failure summaries, each ending in a comma and space. Any text here replaces
        ' the 0 in the final ERROR element with this text.
        Dim sErrores As String = ""
        ' Text buffer that wraps TRX outer XML in a TRXS root, so the sorted nodes can be loaded
        ' into Xtrx and walked as XmlNodes.
        Dim Sxtrx As String = "<TRXS>"
        ' Response from the most recent creation or posting call. Error entries attach its
        ' OuterXml, so it must hold a document whenever such an entry is written.
        Dim xRetorno As New XmlDocument
        Dim Xtrx As New XmlDocument
        ' Passed to every retomarOtrasTRX call. It is created once and not reset between loans, so
        ' its contents span the whole run.
        Dim xTrxRetomadas As New Dictionary(Of String, Boolean)
        ' Mode for the run. Only the stored-file path reads TIMPORTACION, so inline XML (bServicio
        ' False) always runs in CREACION mode.
        Dim sTimportacion As String = "CREACION"
        Dim sTImportaAux As String = sTimportacion
        ' Running sum of error codes. Each charge's errorn and each loan's final errorn are added
        ' to it, and the per-loan Catch sets it back to 0.
        Dim numCreditoActual As Integer = 0
        ' The progress counter is a Decimal, so oSecuencia * 100 / totalCreditos is a Decimal
        ' division with no integer truncation. For example, 1 of 3 gives 33.33 and not 33.
        Dim oSecuencia As Decimal = 0
        Dim XFecha As New List(Of DateTime)
        ' Fixed locations of the two optional control files. Whether these files exist on disk,
        ' and not any parameter, switches the advance and specific-loan behaviour for the whole
        ' run.
        Dim spath_LibranzaAdelanto As String = "C://Desarrollo/BD/xLibranasAdelanto.xml"
        Dim spath_LibranzaEspecifica As String = "C://Desarrollo/BD/xLibranzasEspecificas.xml"
        ' Selection flag for the current loan. Both loops first set it to False and set it to True
        ' only when the selection rule passes.
        Dim bEliminarPrestamo As Boolean = True
        ' Raw CTIVO text used only by the selection rule. It is compared as text, unlike
        ' oPrestamoMig.Ctivo, which is parsed as a Decimal.
        Dim xIdCtivo As String = ""
        ' Scratch document reused for interval XML. While POLIZA rows are read it is an INTERVALO
        ' document, and for each charge it is rebuilt as a RESPUESTA wrapper.
        Dim xmlLibranzasEspecifica As New XmlDocument
        ' Cleared before every procesarPagoTrx call and tested right after it.
        ' prestamo_updMaracarPagoAnt runs only when it is True at that point.
        Dim bSaldoAFavor As Boolean = False
        ' Cleared together with bSaldoAFavor before each payment call. It is converted with CLng
        ' only when bSaldoAFavor is True afterwards.
        Dim sNumCreditoPago As String = ""
        ' "-1" marks that the root has no CuentaSaldoFavor. Any other value replaces the origin
        ' account, even the empty text of a blank attribute.
        Dim IsCuentaSaldoFavor As String = "-1"
        ' Shared result code. Every call that receives it is followed by a test on it, with 0
        ' meaning success. The same variable carries over between steps, so a step that does not
        ' reset it sees the previous code.
        Dim errorn As Long
        ' Ctivo text of the loan being processed, used in error texts. It is cleared at
        ' FinPrestamoAMIG, so the outer Catch can report an empty id.
        Dim sIdCreditoActual As String = ""
        Dim sResp As String
        ' Passed to existeFisico and then to getXML for the same name.
        Dim pRuta As String
        Dim totalCreditos As Integer
        Dim sNumCredito As String
        Dim sIdPrestamo As String
        Dim xNumCuotas As String
        ' Stays Nothing when the advance file is absent. The code tests Is Nothing to choose the
        ' advance behaviour.
        Dim XDocMIGRALibranzaAdelanto As XmlDocument
        ' Stays Nothing without the specific-loans file, and Is Nothing then means every loan is
        ' selected.
        Dim XDocMIGRALibranzaEsp As XmlDocument
        ' Journal rows of the current loan, as returned by prestamo_getTRXCuotaTrx. It is re-read
        ' after each posting that adds a date to XFecha.
        Dim XDocTrxCuota As XmlDocument
        Dim xmlTrxAux As XmlDocument
        ' Progress percentage. It is compared unrounded with oProceso.Avance and rounded only when
        ' it is stored.
        Dim dxAvance As Decimal
        ' A new GSQL is created for each transaction, and its connection is closed right after the
        ' commit or rollback, so no connection stays open between postings.
        Dim oGestorpres As GSQL
        ' SqlCommand whose Transaction this method commits or rolls back after each posting.
        Dim Xtran_cx As System.Data.SqlClient.SqlCommand
        ' sxParametros carries the opening credit-balance posting. sXParamTRX_E1 carries payments,
        ' sXParametrosGiro disbursements, sXParamTRX_Admin status changes and sXParametrosCausos
        ' the monthly balance application. Each one is rebuilt from its opening tag before use.
        Dim sxParametros As String
        Dim sXParamTRX_E1 As String
        Dim sXParametrosGiro As String
        Dim sXParamTRX_Admin As String
        Dim sXParametrosCausos As String
        ' Origin account as passed in. isCuentaOrigen is set back to it for each loan and for each
        ' payment without ORIGEN.
        Dim sCuentaOrigenInicial As String = isCuentaOrigen
        ' Outer Try. An exception that no per-loan Try catches, such as a missing or malformed
        ' input file, ends the run with an error RESPUESTA.
        Try
            If bServicio Then
                ' With bServicio, xMigracion names a stored file, and a missing file throws into
                ' the outer Catch. Without it, xMigracion is the XML text itself.
                If aoStorage.existeFisico(xMigracion, pRuta) Then
                    ' Loads the stored document. Its root must be PRESTAMOS for any loan to be
                    ' found.
                    xCampos = aoStorage.getXML(xMigracion, pRuta)
                    ' Counts TRX elements across all loans and is used as the progress
                    ' denominator. Progress only moves while a TRX is being replayed, so the
                    ' divisor is at least 1 whenever it is used.
                    totalCreditos = xCampos.SelectNodes("/PRESTAMOS/PRESTAMO/TRXS/TRX").Count
                    ' If the root is not PRESTAMOS, the mode stays CREACION and every later
                    ' /PRESTAMOS/PRESTAMO query returns nothing, so the run ends with ERROR 0.
                    If Not xCampos.SelectSingleNode("/PRESTAMOS") Is Nothing Then
                        ' TIMPORTACION on the root sets the mode for the whole file. Any value
                        ' other than CREACION (trimmed, upper-cased) skips deletion and creation
                        ' and only reloads and replays loans already in the database. sTImportaAux
                        ' keeps the file's mode so each loan can start from it again.
                        If Not xCampos.SelectSingleNode("/PRESTAMOS").Attributes("TIMPORTACION") Is Nothing Then
                            ' The attribute text is kept as written. Later comparisons apply Trim
                            ' and ToUpper, so " creacion " still means CREACION.
                            sTimportacion = xCampos.SelectSingleNode("/PRESTAMOS").Attributes("TIMPORTACION").Value
                            sTImportaAux = sTimportacion
                        End If
                    End If
                Else
                    ' Caught by the outer Catch, which returns an ERROR RESPUESTA that carries
                    ' this message.
                    Throw New Exception("No existe XML")
                End If
            Else
                ' Malformed text throws here and ends the run through the outer Catch.
                xCampos.LoadXml(xMigracion)
                ' Same TRX count as on the stored-file path. This path does not read TIMPORTACION.
                totalCreditos = xCampos.SelectNodes("/PRESTAMOS/PRESTAMO/TRXS/TRX").Count
            End If

            '-----------------Traer Saldo a Favor----------------
            If Not xCampos.SelectSingleNode("/PRESTAMOS/@CuentaSaldoFavor") Is Nothing Then
                ' "-1" means no account was given. Otherwise the account replaces the origin
                ' account for the listed payment references in the third pass.
                IsCuentaSaldoFavor = xCampos.SelectSingleNode("/PRESTAMOS/@CuentaSaldoFavor").InnerText
            End If
            Dim sXRes As String = ""
            ' Tells the main loop whether deletion has already happened. It starts False, and the
            ' up-front pass, the per-loan delete and the reset for missing loans change it.
            Dim bExistePrestamo As Boolean = False
            ' Both control files are optional and are read only when present at these fixed paths.
            ' With the advance file loaded, both the up-front deletion pass and the per-loan
            ' delete are skipped, and a loan is rebuilt only when the file lists it.
            If System.IO.File.Exists(spath_LibranzaAdelanto) Then
                XDocMIGRALibranzaAdelanto = New XmlDocument
                ' A malformed control file throws here, outside any per-loan Try, so the outer
                ' Catch ends the whole run.
                XDocMIGRALibranzaAdelanto.Load(spath_LibranzaAdelanto)
            End If
            '-------------traer prestamos a los cuales el contador les debe de hacer exclusion en el pago de un día------
            If System.IO.File.Exists(spath_LibranzaEspecifica) Then
                XDocMIGRALibranzaEsp = New XmlDocument
                ' As with the advance file, a malformed file here ends the run through the outer
                ' Catch.
                XDocMIGRALibranzaEsp.Load(spath_LibranzaEspecifica)
            End If
            ' Up-front deletion pass. It runs once, before any loan is created, and only in
            ' CREACION mode without the advance file. A person missing from the system is first
            ' registered with a placeholder name, and failures there are swallowed.
            If sTimportacion.Trim.ToUpper = "CREACION" And XDocMIGRALibranzaAdelanto Is Nothing Then
                ' Visits every PRESTAMO, selected or not. Person registration happens for all of
                ' them, and only the delete depends on the selection rule.
                For Each xPP As XmlNode In xCampos.SelectNodes("/PRESTAMOS/PRESTAMO")
                    Dim ndoc As String
                    ' TDOC and NDOC stay Nothing when absent. String concatenation treats Nothing
                    ' as empty, so the lookup key becomes "-" plus whichever value exists.
                    If Not xPP.SelectSingleNode("ENCABEZADO/NDOC") Is Nothing Then
                        ndoc = xPP.SelectSingleNode("ENCABEZADO/NDOC").InnerText
                    End If

                    Dim tdoc As String
                    If Not xPP.SelectSingleNode("ENCABEZADO/TDOC") Is Nothing Then
                        tdoc = xPP.SelectSingleNode("ENCABEZADO/TDOC").InnerText
                    End If

                    Dim NombrePERNA As String
                    ' The lookup key is TDOC, a dash and NDOC, under gsIdKatios. An empty name is
                    ' taken to mean the person is not registered.
                    NombrePERNA = empresa_getNombrePersona(tdoc + "-" + ndoc, gsIdKatios).ToUpper
                    If NombrePERNA.Trim = "" Then
                        ' When the name is blank and TDOC or NDOC is missing, Trim on Nothing
                        ' throws. This pass runs outside the per-loan Try, so the outer Catch then
                        ' ends the run.
                        If tdoc.Trim <> "" AndAlso ndoc.Trim <> "" Then
                            Try
                                ' Registers the person under gsIdKatios with the placeholder name
                                ' and blank remaining fields. A failure is ignored and the delete
                                ' still runs.
                                empresa_AddPersona(gsIdKatios, tdoc, ndoc, "Nombre NN", "", "", "", "", "", "", "", "")
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                    ' Ctivo is kept as raw text for delete_prstm and is not parsed to Decimal as
                    ' it is in the main loop.
                    Dim Ctivo As String
                    If Not xPP.SelectSingleNode("ENCABEZADO/CTIVO") Is Nothing Then
                        Ctivo = xPP.SelectSingleNode("ENCABEZADO/CTIVO").InnerText
                    End If
                    Dim Ndescripcion As String
                    If Not xPP.SelectSingleNode("ENCABEZADO/DESCRIPCION") Is Nothing Then
                        ' The empty string between the parts adds nothing, so the two texts are
                        ' joined directly: DESCRIPCION "ABC" and the name "DEF" give "ABCDEF".
                        Ndescripcion = xPP.SelectSingleNode("ENCABEZADO/DESCRIPCION").InnerText + "" + NombrePERNA
                    End If

                    bEliminarPrestamo = False
                    xIdCtivo = ""
                    If Not xPP.SelectSingleNode("ENCABEZADO") Is Nothing Then
                        If Not xPP.SelectSingleNode("ENCABEZADO/CTIVO") Is Nothing Then
                            xIdCtivo = xPP.SelectSingleNode("ENCABEZADO/CTIVO").InnerText
                        End If
                    End If

                    ' Selection rule, repeated in the main loop. Without the specific-loans file
                    ' every loan is selected. With it, a loan is selected only when its trimmed
                    ' CTIVO text equals the trimmed text of some CREDITO. This is a text
                    ' comparison, so "00123" does not match "123".
                    If Not XDocMIGRALibranzaEsp Is Nothing Then
                        If xIdCtivo.Trim = "" Then
                            bEliminarPrestamo = False
                        End If
                        If Not bEliminarPrestamo Then
                            ' The path is relative to the document node, so the control file's
                            ' root element must be CREDITOS for any CREDITO to be found.
                            For Each xn As XmlNode In XDocMIGRALibranzaEsp.SelectNodes("CREDITOS/CREDITO")
                                If xn.InnerText.Trim = xIdCtivo.Trim Then
                                    bEliminarPrestamo = True
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        bEliminarPrestamo = True
                    End If
                    If bEliminarPrestamo Then
                        ' Ndescripcion is composed as DESCRIPCION followed by the upper-cased
                        ' person name, the same way Descripcion is built for the loan when it is
                        ' created.
                        delete_prstm(Nothing, errorn, Ctivo, Ndescripcion, False)
                    End If
                    ' Only this one code is cleared. Any other value left by delete_prstm stays in
                    ' errorn.
                    If errorn = -707070707 Then
                        errorn = 0
                    End If
                    ' Records that deletions were done up front, so the main loop does not delete
                    ' each loan again.
                    bExistePrestamo = True
                Next
            End If

            ' Main loop. Each loan has its own Try, so an exception ends only that loan. The Catch
            ' records the failure only when sXRes is non-empty, which is the case once CTIVO has
            ' been read.
            For Each xPP As XmlNode In xCampos.SelectNodes("/PRESTAMOS/PRESTAMO")
                Try
                    ' Reset for each loan so the previous loan's selection cannot carry over.
                    bEliminarPrestamo = False
                    xIdCtivo = ""
                    If Not xPP.SelectSingleNode("ENCABEZADO") Is Nothing Then
                        If Not xPP.SelectSingleNode("ENCABEZADO/CTIVO") Is Nothing Then
                            xIdCtivo = xPP.SelectSingleNode("ENCABEZADO/CTIVO").InnerText
                        End If
                    End If

                    If Not XDocMIGRALibranzaEsp Is Nothing Then
                        If xIdCtivo.Trim = "" Then
                            bEliminarPrestamo = False
                        End If
                        If Not bEliminarPrestamo Then
                            For Each xn As XmlNode In XDocMIGRALibranzaEsp.SelectNodes("CREDITOS/CREDITO")
                                If xn.InnerText.Trim = xIdCtivo.Trim Then
                                    bEliminarPrestamo = True
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        bEliminarPrestamo = True
                    End If
                    If bEliminarPrestamo Then
                        ' Restores the file's mode, because a loan can switch sTimportacion to
                        ' CREACION on its way out.
                        sTimportacion = sTImportaAux
                        ' Undoes any ORIGEN or CuentaSaldoFavor substitution left by the previous
                        ' loan.
                        isCuentaOrigen = sCuentaOrigenInicial
                        ' In a mode other than CREACION, this object only carries Ctivo to the
                        ' reload below. CREACION replaces it with a fresh object before reading
                        ' the header.
                        Dim oPrestamoMig As PRSTSM = New PRSTSM(loParametros)
                        ' Set to True only when SALDOS/SALDOAFAVOR has text. Together with a
                        ' positive amount, it gates the opening credit-balance posting.
                        Dim isSaldoAFavor As Boolean = False
                        sIdPrestamo = String.Empty
                        sNumCredito = String.Empty
                        ' XFecha holds the dates already posted for this loan. It must start empty
                        ' for every loan because all duplicate checks read it.
                        XFecha = Nothing
                        XFecha = New List(Of DateTime)
                        If Not xPP.SelectSingleNode("ENCABEZADO") Is Nothing Then
                            If Not xPP.SelectSingleNode("ENCABEZADO/CTIVO") Is Nothing Then
                                ' CDec parses in the current culture, so "00123" becomes 123 and
                                ' sXRes becomes "123". Non-numeric text throws before sXRes is
                                ' set, so the per-loan Catch does not record that loan.
                                oPrestamoMig.Ctivo = CDec(xPP.SelectSingleNode("ENCABEZADO/CTIVO").InnerText)
                                sXRes = CStr(oPrestamoMig.Ctivo)
                                sNumCredito = sXRes
                            End If
                        End If

                        ' CREACION builds the loan from the file. Any other mode goes straight to
                        ' the reload from the database.
                        If sTimportacion.Trim.ToUpper = "CREACION" Then
                            ' Rebuilt so that no value from the object above leaks into the new
                            ' loan. Ctivo is read again right after.
                            oPrestamoMig = New PRSTSM(loParametros)
                            isSaldoAFavor = False
                            sIdPrestamo = String.Empty
                            sNumCredito = String.Empty
                            If Not xPP.SelectSingleNode("ENCABEZADO") Is Nothing Then
                                If Not xPP.SelectSingleNode("ENCABEZADO/CTIVO") Is Nothing Then
                                    oPrestamoMig.Ctivo = CDec(xPP.SelectSingleNode("ENCABEZADO/CTIVO").InnerText)
                                    sXRes = CStr(oPrestamoMig.Ctivo)
                                    sNumCredito = sXRes
                                End If
                            End If

                            ' Per-loan delete, used when no up-front deletion has happened or an
                            ' earlier loan cleared bExistePrestamo, and there is no advance file.
                            ' Errors here are swallowed, and bExistePrestamo is True afterwards.
                            If Not bExistePrestamo And XDocMIGRALibranzaAdelanto Is Nothing Then
                                ' Inner Try. A failure in the lookup or the delete is ignored, and
                                ' the loan is still created.
                                Try
                                    Dim ndoc As String
                                    If Not xPP.SelectSingleNode("ENCABEZADO/NDOC") Is Nothing Then
                                        ndoc = xPP.SelectSingleNode("ENCABEZADO/NDOC").InnerText
                                    End If

                                    Dim tdoc As String
                                    If Not xPP.SelectSingleNode("ENCABEZADO/TDOC") Is Nothing Then
                                        tdoc = xPP.SelectSingleNode("ENCABEZADO/TDOC").InnerText
                                    End If

                                    Dim NombrePERNA As String
                                    ' Unlike the up-front pass, this block does not register a
                                    ' missing person. A blank name only leaves the description
                                    ' without it.
                                    NombrePERNA = empresa_getNombrePersona(tdoc + "-" + ndoc, gsIdKatios).ToUpper

                                    Dim Ctivo As String
                                    If Not xPP.SelectSingleNode("ENCABEZADO/CTIVO") Is Nothing Then
                                        Ctivo = xPP.SelectSingleNode("ENCABEZADO/CTIVO").InnerText
                                    End If
                                    Dim Ndescripcion As String
                                    If Not xPP.SelectSingleNode("ENCABEZADO/DESCRIPCION") Is Nothing Then
                                        Ndescripcion = xPP.SelectSingleNode("ENCABEZADO/DESCRIPCION").InnerText + "" + NombrePERNA
                                    End If
                                    ' Deletes by the raw CTIVO text and the composed description,
                                    ' as the up-front pass does.
                                    delete_prstm(Nothing, errorn, Ctivo, Ndescripcion, False)
                                    If errorn = -707070707 Then
                                        errorn = 0
                                    End If
                                Catch ex As Exception

                                End Try
                                bExistePrestamo = True
                            End If

                            If Not xPP.SelectSingleNode("ENCABEZADO") Is Nothing Then
                                If Not xPP.SelectSingleNode("ENCABEZADO/IDPRESTAMO") Is Nothing Then
                                    ' sIdPrestamo receives the IDPRESTAMO text. The header block
                                    ' later copies the same value into oPrestamoMig.IdPrestamo.
                                    sIdPrestamo = xPP.SelectSingleNode("ENCABEZADO/IDPRESTAMO").InnerText
                                End If
                                If Not xPP.SelectSingleNode("ENCABEZADO/CTIVO") Is Nothing Then
                                    ' CTIVO is mandatory in CREACION mode. sXRes gets a non-empty
                                    ' marker so the per-loan Catch records the failure.
                                    If Not xPP.SelectSingleNode("ENCABEZADO/CTIVO").InnerText = "" Then
                                        ' The CTIVO check runs only when ENCABEZADO exists, so a
                                        ' loan without one skips it.
                                        sNumCredito = xPP.SelectSingleNode("ENCABEZADO/CTIVO").InnerText
                                    Else
                                        sXRes = "Ctivo"
                                        Throw New Exception("No hay Ctivo para una de las libranzas")
                                    End If
                                Else
                                    sXRes = "Ctivo"
                                    Throw New Exception("No hay Ctivo para una de las libranzas")
                                End If
                            End If
                            isSaldoAFavor = False

                            ' A non-zero errorn skips building and creating the loan. The reload
                            ' from the database further down still runs.
                            If errorn = 0 Then
                                If Not xPP.SelectSingleNode("ENCABEZADO") Is Nothing Then
                                    'ENCABEZADO
                                    oPrestamoMig.IdKatios = gsIdKatios
                                    ' Each header field is copied only when its element exists. A
                                    ' missing element leaves the property at the value the new
                                    ' PRSTSM gave it.
                                    If Not xPP.SelectSingleNode("ENCABEZADO/NDOC") Is Nothing Then
                                        oPrestamoMig.NDoc = xPP.SelectSingleNode("ENCABEZADO/NDOC").InnerText
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/TDOC") Is Nothing Then
                                        oPrestamoMig.TDoc = xPP.SelectSingleNode("ENCABEZADO/TDOC").InnerText
                                    End If
                                    ' IdPrestamo is never Nothing from here on. IDPRESTAMO, when
                                    ' present, overwrites this empty value further down.
                                    If oPrestamoMig.IdPrestamo Is Nothing Then
                                        oPrestamoMig.IdPrestamo = String.Empty
                                    End If
                                    ' isFechaCorte is not reset between loans. A loan without
                                    ' FPAGO keeps the cut-off set by an earlier loan or, if no
                                    ' loan set one, the caller's value.
                                    If Not xPP.SelectSingleNode("ENCABEZADO/FPAGO") Is Nothing Then
                                        If Not xPP.SelectSingleNode("ENCABEZADO/FPAGO").InnerText = "" Then
                                            ' A non-empty FPAGO replaces the cut-off date passed
                                            ' in. With the specific-loans file loaded, the cut-off
                                            ' is pinned to a fixed value instead.
                                            isFechaCorte = xPP.SelectSingleNode("ENCABEZADO/FPAGO").InnerText
                                            If Not XDocMIGRALibranzaEsp Is Nothing Then
                                                isFechaCorte = "2015-06-30"
                                            End If
                                        End If
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/NPAGADURIA") Is Nothing Then
                                        If Not xPP.SelectSingleNode("ENCABEZADO/NPAGADURIA").InnerText = "" Then
                                            ' xNumCuotas is not reset between loans either. A loan
                                            ' without NPAGADURIA text passes the previous loan's
                                            ' value to prestamos_add.
                                            xNumCuotas = xPP.SelectSingleNode("ENCABEZADO/NPAGADURIA").InnerText
                                        End If
                                    End If

                                    Dim NombrePERNA As String
                                    ' If the name lookup throws, the person is registered as "NN"
                                    ' and "NN" is added to the description. If that registration
                                    ' also fails, the failure is swallowed and NombrePERNA stays
                                    ' Nothing.
                                    Try
                                        NombrePERNA = empresa_getNombrePersona(oPrestamoMig.TDoc + "-" + oPrestamoMig.NDoc, gsIdKatios).ToUpper
                                    Catch ex As Exception
                                        Try
                                            ' The fallback registers the person under Idkatios,
                                            ' with "NN" as the name and blank remaining fields.
                                            empresa_AddPersona(Idkatios, oPrestamoMig.TDoc, oPrestamoMig.NDoc, "NN", "", "", _
                                                               "", "", "", "", "", "")
                                            NombrePERNA = "NN"
                                        Catch

                                        End Try
                                    End Try

                                    If Not xPP.SelectSingleNode("ENCABEZADO/DESCRIPCION") Is Nothing Then
                                        ' If NombrePERNA stayed Nothing, VB string concatenation
                                        ' treats it as empty, and the description is DESCRIPCION
                                        ' alone.
                                        oPrestamoMig.Descripcion = xPP.SelectSingleNode("ENCABEZADO/DESCRIPCION").InnerText + "" + NombrePERNA
                                    End If
                                    ' Both DINCORPORACION and DIASINCORPORACION set
                                    ' DiasIncorporacion. DIASINCORPORACION is read later, so it
                                    ' wins when both have text.
                                    If Not xPP.SelectSingleNode("ENCABEZADO/DINCORPORACION") Is Nothing Then
                                        If Not xPP.SelectSingleNode("ENCABEZADO/DINCORPORACION").InnerText.Trim = "" Then
                                            ' CInt parses in the current culture and rounds halves
                                            ' to even: "30.5" gives 30 and "31.5" gives 32. The
                                            ' Trim test skips blank text.
                                            oPrestamoMig.DiasIncorporacion = CInt(xPP.SelectSingleNode("ENCABEZADO/DINCORPORACION").InnerText)
                                        End If
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/IDTIPOPRESTAMO") Is Nothing Then
                                        oPrestamoMig.IdTipoPrestamo = xPP.SelectSingleNode("ENCABEZADO/IDTIPOPRESTAMO").InnerText
                                    End If
                                    ' FECHAAUTORIZACION takes precedence over FECHACREACION, and
                                    ' blank values are skipped. CDate parses in the current
                                    ' culture, unlike FECHAULTIMOPAGO, which must be exactly
                                    ' yyyy-MM-dd.
                                    If Not xPP.SelectSingleNode("ENCABEZADO/FECHAAUTORIZACION") Is Nothing AndAlso Not xPP.SelectSingleNode("ENCABEZADO/FECHAAUTORIZACION").InnerText.Trim = "" Then
                                        oPrestamoMig.FechaCreacion = CDate(xPP.SelectSingleNode("ENCABEZADO/FECHAAUTORIZACION").InnerText)
                                    ElseIf Not xPP.SelectSingleNode("ENCABEZADO/FECHACREACION") Is Nothing AndAlso Not xPP.SelectSingleNode("ENCABEZADO/FECHACREACION").InnerText.Trim = "" Then
                                        oPrestamoMig.FechaCreacion = CDate(xPP.SelectSingleNode("ENCABEZADO/FECHACREACION").InnerText)
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/FECHAINICIAL") Is Nothing Then
                                        ' FECHAINICIAL has no blank check, so empty text makes
                                        ' CDate throw and ends the loan through the per-loan
                                        ' Catch. This date anchors every replay window.
                                        oPrestamoMig.FechaInicial = CDate(xPP.SelectSingleNode("ENCABEZADO/FECHAINICIAL").InnerText)
                                    End If

                                    If Not xPP.SelectSingleNode("ENCABEZADO/FECHADESEMBOLSO") Is Nothing Then
                                        ' Same rule as FECHAINICIAL: an empty FECHADESEMBOLSO
                                        ' throws.
                                        oPrestamoMig.FechaDesembolso = CDate(xPP.SelectSingleNode("ENCABEZADO/FECHADESEMBOLSO").InnerText)
                                    End If

                                    If Not xPP.SelectSingleNode("ENCABEZADO/PLAZO") Is Nothing Then
                                        ' PLAZO is converted with CInt and has no blank check.
                                        ' Halves round to even, and empty text throws.
                                        oPrestamoMig.Plazo = CInt(xPP.SelectSingleNode("ENCABEZADO/PLAZO").InnerText)
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/IDESTADO") Is Nothing Then
                                        oPrestamoMig.IdEstado = xPP.SelectSingleNode("ENCABEZADO/IDESTADO").InnerText
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/SOLIDARIOS") Is Nothing Then
                                        ' OuterXml keeps the SOLIDARIOS element itself with all
                                        ' its children, not just the inner text.
                                        oPrestamoMig.Solidarios = xPP.SelectSingleNode("ENCABEZADO/SOLIDARIOS").OuterXml
                                    End If

                                    If Not xPP.SelectSingleNode("ENCABEZADO/CTIVO") Is Nothing Then
                                        ' CTIVO is parsed again, and sXRes gets the same Decimal
                                        ' text as before.
                                        oPrestamoMig.Ctivo = CDec(xPP.SelectSingleNode("ENCABEZADO/CTIVO").InnerText)
                                        sXRes = CStr(oPrestamoMig.Ctivo)
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/PRODUCTO") Is Nothing Then
                                        oPrestamoMig.Producto = xPP.SelectSingleNode("ENCABEZADO/PRODUCTO").InnerText
                                    End If
                                    ' Runs right after Producto is set. At this point the object
                                    ' holds every field assigned above, but not Empresa, the
                                    ' associates or any field assigned below.
                                    oPrestamoMig.cargarImpuestosAlPrestamo()
                                    If Not xPP.SelectSingleNode("ENCABEZADO/EMPRESA") Is Nothing Then
                                        oPrestamoMig.Empresa = xPP.SelectSingleNode("ENCABEZADO/EMPRESA").InnerText
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/ASOCIADO1") Is Nothing Then
                                        oPrestamoMig.Asociado1 = xPP.SelectSingleNode("ENCABEZADO/ASOCIADO1").InnerText
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/ASOCIADO2") Is Nothing Then
                                        oPrestamoMig.Asociado2 = xPP.SelectSingleNode("ENCABEZADO/ASOCIADO2").InnerText
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/ASOCIADO3") Is Nothing Then
                                        oPrestamoMig.Asociado3 = xPP.SelectSingleNode("ENCABEZADO/ASOCIADO3").InnerText
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/SUBESTADO") Is Nothing Then
                                        oPrestamoMig.SubEstado = xPP.SelectSingleNode("ENCABEZADO/SUBESTADO").InnerText
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/PGCODIGO") Is Nothing Then
                                        oPrestamoMig.PGCodigo = xPP.SelectSingleNode("ENCABEZADO/PGCODIGO").InnerText
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/KASOCIADA") Is Nothing Then
                                        oPrestamoMig.KAsociada = xPP.SelectSingleNode("ENCABEZADO/KASOCIADA").InnerText
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/COMERCIAL") Is Nothing Then
                                        ' Comercial is stored as "1-" followed by the value, the
                                        ' same type-dash-number shape used for person keys.
                                        oPrestamoMig.Comercial = "1-" + xPP.SelectSingleNode("ENCABEZADO/COMERCIAL").InnerText
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/IDPRESTAMO") Is Nothing Then
                                        oPrestamoMig.IdPrestamo = xPP.SelectSingleNode("ENCABEZADO/IDPRESTAMO").InnerText
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/NoPrestamo") Is Nothing Then
                                        oPrestamoMig.NoPrestamo = xPP.SelectSingleNode("ENCABEZADO/NoPrestamo").InnerText
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/Nombre") Is Nothing Then
                                        oPrestamoMig.Nombre = xPP.SelectSingleNode("ENCABEZADO/Nombre").InnerText
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/TDOCFONDEADOR") Is Nothing Then
                                        oPrestamoMig.TDocFondeador = xPP.SelectSingleNode("ENCABEZADO/TDOCFONDEADOR").InnerText
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/NDOCFONDEADOR") Is Nothing Then
                                        oPrestamoMig.NDocFondeador = xPP.SelectSingleNode("ENCABEZADO/NDOCFONDEADOR").InnerText
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/TDOCPAGADURIA") Is Nothing Then
                                        oPrestamoMig.TDocPagaduria = xPP.SelectSingleNode("ENCABEZADO/TDOCPAGADURIA").InnerText
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/NDOCPAGADURIA") Is Nothing Then
                                        oPrestamoMig.NDocPagaduria = xPP.SelectSingleNode("ENCABEZADO/NDOCPAGADURIA").InnerText
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/CAPITALINICIAL") Is Nothing Then
                                        ' CDbl uses the current culture, so the decimal separator
                                        ' in the file must match it. Empty text throws.
                                        oPrestamoMig.CapitalInicial = CDbl(xPP.SelectSingleNode("ENCABEZADO/CAPITALINICIAL").InnerText)
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/CAPITALSOLICITADO") Is Nothing Then
                                        ' CAPITALSOLICITADO is parsed as a Double, and the
                                        ' conversion to Decimal for SaldoDesembolsado starts from
                                        ' that parsed value.
                                        oPrestamoMig.CapitalSolicitado = CDbl(xPP.SelectSingleNode("ENCABEZADO/CAPITALSOLICITADO").InnerText)
                                        ' SaldoDesembolsado starts equal to CapitalSolicitado.
                                        oPrestamoMig.SaldoDesembolsado = CDec(oPrestamoMig.CapitalSolicitado)
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/INTERESES") Is Nothing Then
                                        oPrestamoMig.Interes = CDbl(xPP.SelectSingleNode("ENCABEZADO/INTERESES").InnerText)
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/DIASINCORPORACION") Is Nothing Then
                                        If Not xPP.SelectSingleNode("ENCABEZADO/DIASINCORPORACION").InnerText = "" Then
                                            oPrestamoMig.DiasIncorporacion = CInt(xPP.SelectSingleNode("ENCABEZADO/DIASINCORPORACION").InnerText)
                                        End If
                                    End If
                                    If Not xPP.SelectSingleNode("ENCABEZADO/SOLICITUD") Is Nothing Then
                                        oPrestamoMig.Solicitud = xPP.SelectSingleNode("ENCABEZADO/SOLICITUD").InnerText
                                    End If

                                    If Not xPP.SelectSingleNode("ENCABEZADO/METODOINCORPORACION") Is Nothing Then
                                        oPrestamoMig.MetodoIncorporacion = xPP.SelectSingleNode("ENCABEZADO/METODOINCORPORACION").InnerText
                                    End If

                                    If Not xPP.SelectSingleNode("ENCABEZADO/VALORCUOTACORRIENTE") Is Nothing Then
                                        ' CDec is applied with no blank check, so an empty
                                        ' VALORCUOTACORRIENTE throws and ends the loan.
                                        oPrestamoMig.ValorCuotaCorriente = CDec(xPP.SelectSingleNode("ENCABEZADO/VALORCUOTACORRIENTE").InnerText)
                                    End If

                                    If Not xPP.SelectSingleNode("ENCABEZADO/VALORCUOTATOTAL") Is Nothing Then
                                        ' Same rule as VALORCUOTACORRIENTE: an empty
                                        ' VALORCUOTATOTAL throws.
                                        oPrestamoMig.ValorCuotaTotal = CDec(xPP.SelectSingleNode("ENCABEZADO/VALORCUOTATOTAL").InnerText)
                                    End If

                                    If Not xPP.SelectSingleNode("ENCABEZADO/OFCODIGO") Is Nothing Then
                                        If Not xPP.SelectSingleNode("ENCABEZADO/OFCODIGO").InnerText = "" Then
                                            ' A blank OFCODIGO is skipped. Any other text must be
                                            ' numeric.
                                            oPrestamoMig.OFCodigo = CDec(xPP.SelectSingleNode("ENCABEZADO/OFCODIGO").InnerText)
                                        End If
                                    End If
                                End If
                                ' Flags for AVAL, SCOMPLEMENTARIOS and GCOBRANZA, all 0 by
                                ' default. EXCEPCION "C" gives 1,1,1; "A" gives 1,0,0; "G" gives
                                ' 0,0,1. Any other value keeps 0,0,0.
                                Dim Sconceptos1 As String = "<CONCEPTOS>"
                                Sconceptos1 = Sconceptos1 + "<CONCEPTO NOMBRE=""AVAL"" VALOR=""" + CStr(0) + """ />"
                                Sconceptos1 = Sconceptos1 + "<CONCEPTO NOMBRE=""SCOMPLEMENTARIOS"" VALOR=""" + CStr(0) + """ />"
                                Sconceptos1 = Sconceptos1 + "<CONCEPTO NOMBRE=""GCOBRANZA"" VALOR=""" + CStr(0) + """ />"
                                Sconceptos1 = Sconceptos1 + "</CONCEPTOS>"
                                If Not xPP.SelectSingleNode("ENCABEZADO/EXCEPCION") Is Nothing Then
                                    Dim xTIpoExepcion As String = xPP.SelectSingleNode("ENCABEZADO/EXCEPCION").InnerText.Trim
                                    If xTIpoExepcion = "C" Then
                                        Sconceptos1 = "<CONCEPTOS>"
                                        Sconceptos1 = Sconceptos1 + "<CONCEPTO NOMBRE=""AVAL"" VALOR=""" + CStr(1) + """ />"
                                        Sconceptos1 = Sconceptos1 + "<CONCEPTO NOMBRE=""SCOMPLEMENTARIOS"" VALOR=""" + CStr(1) + """ />"
                                        Sconceptos1 = Sconceptos1 + "<CONCEPTO NOMBRE=""GCOBRANZA"" VALOR=""" + CStr(1) + """ />"
                                        Sconceptos1 = Sconceptos1 + "</CONCEPTOS>"
                                    ElseIf xTIpoExepcion = "A" Then
                                        Sconceptos1 = "<CONCEPTOS>"
                                        Sconceptos1 = Sconceptos1 + "<CONCEPTO NOMBRE=""AVAL"" VALOR=""" + CStr(1) + """ />"
                                        Sconceptos1 = Sconceptos1 + "<CONCEPTO NOMBRE=""SCOMPLEMENTARIOS"" VALOR=""" + CStr(0) + """ />"
                                        Sconceptos1 = Sconceptos1 + "<CONCEPTO NOMBRE=""GCOBRANZA"" VALOR=""" + CStr(0) + """ />"
                                        Sconceptos1 = Sconceptos1 + "</CONCEPTOS>"
                                    ElseIf xTIpoExepcion = "G" Then
                                        Sconceptos1 = "<CONCEPTOS>"
                                        Sconceptos1 = Sconceptos1 + "<CONCEPTO NOMBRE=""AVAL"" VALOR=""" + CStr(0) + """ />"
                                        Sconceptos1 = Sconceptos1 + "<CONCEPTO NOMBRE=""SCOMPLEMENTARIOS"" VALOR=""" + CStr(0) + """ />"
                                        Sconceptos1 = Sconceptos1 + "<CONCEPTO NOMBRE=""GCOBRANZA"" VALOR=""" + CStr(1) + """ />"
                                        Sconceptos1 = Sconceptos1 + "</CONCEPTOS>"
                                    End If
                                End If
                                ' The chosen CONCEPTOS text is stored on the loan as a string
                                ' before prestamos_add.
                                oPrestamoMig.Conceptos = Sconceptos1

                                ' Created new for each loan. Fields absent from SALDOS keep
                                ' whatever defaults PrestamosSdos gives them.
                                Dim oPrestamosSaldos As New PrestamosSdos

                                ' A missing SALDOS child leaves its property as it is, while an
                                ' empty one sets the property to 0. A non-numeric value throws and
                                ' ends the loan through the per-loan Catch.
                                If Not xPP.SelectSingleNode("SALDOS") Is Nothing Then
                                    If Not xPP.SelectSingleNode("SALDOS/CCAUSADAS") Is Nothing Then
                                        If Not xPP.SelectSingleNode("SALDOS/CCAUSADAS").InnerText = "" Then
                                            ' CDbl uses the current culture. The same parse
                                            ' applies to every numeric SALDOS field below.
                                            oPrestamosSaldos.Ccausadas = CDbl(xPP.SelectSingleNode("SALDOS/CCAUSADAS").InnerText)
                                        Else
                                            oPrestamosSaldos.Ccausadas = 0
                                        End If
                                    End If
                                    If Not xPP.SelectSingleNode("SALDOS/CPAGADAS") Is Nothing Then
                                        If Not xPP.SelectSingleNode("SALDOS/CPAGADAS").InnerText = "" Then
                                            oPrestamosSaldos.Cpagadas = CDbl(xPP.SelectSingleNode("SALDOS/CPAGADAS").InnerText)
                                        Else
                                            oPrestamosSaldos.Cpagadas = 0
                                        End If
                                    End If
                                    If Not xPP.SelectSingleNode("SALDOS/CVENCIDAS") Is Nothing Then
                                        If Not xPP.SelectSingleNode("SALDOS/CVENCIDAS").InnerText = "" Then
                                            oPrestamosSaldos.Cvencidas = CDbl(xPP.SelectSingleNode("SALDOS/CVENCIDAS").InnerText)
                                        Else
                                            oPrestamosSaldos.Cvencidas = 0
                                        End If
                                    End If
                                    If Not xPP.SelectSingleNode("SALDOS/FECHAULTIMOPAGO") Is Nothing Then
                                        ' "" and "0" both mean no last payment. Any other text
                                        ' must be exactly yyyy-MM-dd, or ParseExact throws.
                                        If Not xPP.SelectSingleNode("SALDOS/FECHAULTIMOPAGO").InnerText = "" AndAlso Not xPP.SelectSingleNode("SALDOS/FECHAULTIMOPAGO").InnerText = "0" Then
                                            oPrestamosSaldos.FechaUltimoPago = Date.ParseExact(xPP.SelectSingleNode("SALDOS/FECHAULTIMOPAGO").InnerText, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                                        Else
                                            oPrestamosSaldos.FechaUltimoPago = Nothing
                                        End If
                                    End If
                                    If Not xPP.SelectSingleNode("SALDOS/CAPITALVENCIDO") Is Nothing Then
                                        If Not xPP.SelectSingleNode("SALDOS/CAPITALVENCIDO").InnerText = "" Then
                                            oPrestamosSaldos.CapitalVencido = CDbl(xPP.SelectSingleNode("SALDOS/CAPITALVENCIDO").InnerText)
                                        Else
                                            oPrestamosSaldos.CapitalVencido = 0.0R
                                        End If
                                    End If
                                    If Not xPP.SelectSingleNode("SALDOS/SALDOAFAVOR") Is Nothing Then
                                        If Not xPP.SelectSingleNode("SALDOS/SALDOAFAVOR").InnerText = "" Then
                                            oPrestamosSaldos.SaldoAFavor = CDbl(xPP.SelectSingleNode("SALDOS/SALDOAFAVOR").InnerText)
                                            isSaldoAFavor = True
                                        Else
                                            oPrestamosSaldos.SaldoAFavor = 0.0R
                                        End If
                                    End If
                                    If Not xPP.SelectSingleNode("SALDOS/SACTUAL") Is Nothing Then
                                        If Not xPP.SelectSingleNode("SALDOS/SACTUAL").InnerText = "" Then
                                            ' SCActual is a string. The text is parsed as a Double
                                            ' and formatted back in the current culture.
                                            oPrestamosSaldos.SCActual = CStr(CDbl(xPP.SelectSingleNode("SALDOS/SACTUAL").InnerText))
                                        Else
                                            oPrestamosSaldos.SCActual = CStr(0)
                                        End If
                                    End If
                                    If Not xPP.SelectSingleNode("SALDOS/INTERESCAPITAL") Is Nothing Then
                                        If Not xPP.SelectSingleNode("SALDOS/INTERESCAPITAL").InnerText = "" Then
                                            ' The file's INTERESCAPITAL element fills the IMTOTAL
                                            ' property.
                                            oPrestamosSaldos.IMTOTAL = CDbl(xPP.SelectSingleNode("SALDOS/INTERESCAPITAL").InnerText)
                                        Else
                                            oPrestamosSaldos.IMTOTAL = 0.0R
                                        End If
                                    End If
                                    If Not xPP.SelectSingleNode("SALDOS/SALDOCAPITAL") Is Nothing Then
                                        If Not xPP.SelectSingleNode("SALDOS/SALDOCAPITAL").InnerText = "" Then
                                            oPrestamosSaldos.SaldoCapital = CDbl(xPP.SelectSingleNode("SALDOS/SALDOCAPITAL").InnerText)
                                        Else
                                            oPrestamosSaldos.SaldoCapital = 0.0R
                                        End If
                                    End If

                                    If Not xPP.SelectSingleNode("SALDOS/SCAK") Is Nothing Then
                                        If Not xPP.SelectSingleNode("SALDOS/SCAK").InnerText = "" Then
                                            oPrestamosSaldos.SCAK = CDbl(xPP.SelectSingleNode("SALDOS/SCAK").InnerText)
                                        Else
                                            oPrestamosSaldos.SCAK = 0.0R
                                        End If
                                    End If
                                    If Not xPP.SelectSingleNode("SALDOS/SCAI") Is Nothing Then
                                        If Not xPP.SelectSingleNode("SALDOS/SCAI").InnerText = "" Then
                                            oPrestamosSaldos.SCAI = CDbl(xPP.SelectSingleNode("SALDOS/SCAI").InnerText)
                                        Else
                                            oPrestamosSaldos.SCAI = 0.0R
                                        End If
                                    End If
                                    If Not xPP.SelectSingleNode("SALDOS/SCAS") Is Nothing Then
                                        If Not xPP.SelectSingleNode("SALDOS/SCAS").InnerText = "" Then
                                            oPrestamosSaldos.SCAS = CDbl(xPP.SelectSingleNode("SALDOS/SCAS").InnerText)
                                        Else
                                            oPrestamosSaldos.SCAS = 0.0R
                                        End If
                                    End If
                                    If Not xPP.SelectSingleNode("SALDOS/SCAA") Is Nothing Then
                                        If Not xPP.SelectSingleNode("SALDOS/SCAA").InnerText = "" Then
                                            oPrestamosSaldos.SCAA = CDbl(xPP.SelectSingleNode("SALDOS/SCAA").InnerText)
                                        Else
                                            oPrestamosSaldos.SCAA = 0.0R
                                        End If
                                    End If

                                    If Not xPP.SelectSingleNode("SALDOS/KPAGADO") Is Nothing Then
                                        If Not xPP.SelectSingleNode("SALDOS/KPAGADO").InnerText = "" Then
                                            oPrestamosSaldos.KPAGADO = CDbl(xPP.SelectSingleNode("SALDOS/KPAGADO").InnerText)
                                        Else
                                            oPrestamosSaldos.KPAGADO = 0.0R
                                        End If
                                    End If
                                    If Not xPP.SelectSingleNode("SALDOS/IPAGADO") Is Nothing Then
                                        If Not xPP.SelectSingleNode("SALDOS/IPAGADO").InnerText = "" Then
                                            oPrestamosSaldos.IPAGADO = CDbl(xPP.SelectSingleNode("SALDOS/IPAGADO").InnerText)
                                        Else
                                            oPrestamosSaldos.IPAGADO = 0.0R
                                        End If
                                    End If
                                End If
                                ' Attached even when SALDOS is absent. In that case every balance
                                ' keeps its default.
                                oPrestamoMig.PRSTMSSALDOS = oPrestamosSaldos
                                ' Every migrated loan is created with CrearCuenta set to 1.
                                oPrestamoMig.CrearCuenta = 1

                                ' Advance file present. A loan it does not list is neither created
                                ' nor replayed. A listed loan whose FechaInicial matches is also
                                ' skipped. Only a listed loan with a different start date gets
                                ' VCuotaTotal from the file and is deleted and recreated. The
                                ' lookup uses CStr of the Decimal Ctivo, so a CTIVO of "00123" is
                                ' looked up as "123".
                                If Not XDocMIGRALibranzaAdelanto Is Nothing Then
                                    ' The Ctivo value is placed inside single quotes in the XPath
                                    ' predicate and compared as text with the Ctivo attribute of
                                    ' P.
                                    If Not XDocMIGRALibranzaAdelanto.SelectSingleNode("RESPUESTA/P[@Ctivo='" & CStr(oPrestamoMig.Ctivo) & "']") Is Nothing Then
                                        Dim FechaInical_Amort As Date
                                        ' The FechaInicial attribute of P is required and parsed
                                        ' with CDate in the current culture. A missing attribute
                                        ' throws and ends the loan.
                                        FechaInical_Amort = CDate(XDocMIGRALibranzaAdelanto.SelectSingleNode("RESPUESTA/P[@Ctivo='" & CStr(oPrestamoMig.Ctivo) & "']").Attributes("FechaInicial").Value)
                                        ' Date.Equals compares to the tick, so a time-of-day
                                        ' difference also counts as a different start date.
                                        If Not FechaInical_Amort.Equals(oPrestamoMig.FechaInicial) Then
                                            ' VCuotaTotal from the file replaces the header's
                                            ' VALORCUOTATOTAL before the loan is recreated.
                                            oPrestamoMig.ValorCuotaTotal = CDec(XDocMIGRALibranzaAdelanto.SelectSingleNode("RESPUESTA/P[@Ctivo='" & CStr(oPrestamoMig.Ctivo) & "']").Attributes("VCuotaTotal").Value)
                                            ' Deletes by the Decimal Ctivo text and the
                                            ' description composed earlier. errorn is overwritten
                                            ' by this call and then again by prestamos_add.
                                            delete_prstm(Nothing, errorn, CStr(oPrestamoMig.Ctivo), oPrestamoMig.Descripcion, False)
                                        Else
                                            ' errorn is 0 on this path, so FinPrestamoAMIG traces
                                            ' the loan as loaded even though nothing was created
                                            ' or replayed.
                                            GoTo FinPrestamoAMIG
                                        End If
                                    Else
                                        ' Loans the advance file does not list jump the same way,
                                        ' also with errorn at 0.
                                        GoTo FinPrestamoAMIG
                                    End If
                                End If

                                ' prestamos_add sets IdPrestamo. A failure is logged and
                                ' processing goes on, and what happens next depends on IdPrestamo.
                                xRetorno = prestamos_add(oPrestamoMig, errorn, xNumCuotas)

                                ' A failure is logged and processing continues. The IdPrestamo
                                ' test below decides whether charges are added.
                                If errorn <> 0 Then
                                    oError.addError("Agregar prestamo " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar prestamo", xRetorno.OuterXml)
                                End If
                                ' From here on sXRes holds IdPrestamo instead of the Ctivo text.
                                ' The per-loan Catch still records a failure only while sXRes is
                                ' non-empty.
                                sXRes = oPrestamoMig.IdPrestamo
                                AmortRevivir = oPrestamoMig.Descripcion.TrimEnd
                                sIdCreditoActual = CStr(oPrestamoMig.Ctivo)

                                ' IdPrestamo "0" means the loan was not created. Charges are
                                ' skipped and errorn is set to 1000 so that FinPrestamoAMIG
                                ' reports this loan.
                                If CInt(oPrestamoMig.IdPrestamo) <> 0 Then
                                    'Carga cargos
                                    If Not xPP.SelectSingleNode("CARGOS") Is Nothing Then
                                        ' Emptied before this loan's CARGO rows are read, so
                                        ' charges from an earlier loan are not posted again when
                                        ' this loan has a CARGOS element.
                                        listCargos.Clear()
                                        ' Each CARGO becomes one PrestamosCargos. An attribute
                                        ' missing from the element leaves its property at the
                                        ' default.
                                        For Each xCargo As XmlNode In xPP.SelectNodes("CARGOS/CARGO")
                                            Dim oCargoPrestamo As New PrestamosCargos
                                            If Not xCargo.Attributes("TipoCargo") Is Nothing Then
                                                oCargoPrestamo.TipoCargo = xCargo.Attributes("TipoCargo").InnerText
                                            End If
                                            If Not xCargo.Attributes("Nombre") Is Nothing Then
                                                oCargoPrestamo.Nombre = xCargo.Attributes("Nombre").InnerText
                                            End If
                                            If Not xCargo.Attributes("Valor") Is Nothing Then
                                                If Not xCargo.Attributes("Valor").InnerText = "" Then
                                                    ' Parsed first as a Double in the current culture
                                                    ' and then converted to Decimal. Empty text gives 0.
                                                    oCargoPrestamo.Valor = CDec(CDbl(xCargo.Attributes("Valor").InnerText))
                                                Else
                                                    oCargoPrestamo.Valor = 0
                                                End If
                                            End If
                                            If Not xCargo.Attributes("ValorCargo") Is Nothing Then
                                                If Not xCargo.Attributes("ValorCargo").InnerText = "" Then
                                                    oCargoPrestamo.ValorCargo = CDbl(xCargo.Attributes("ValorCargo").InnerText)
                                                Else
                                                    oCargoPrestamo.ValorCargo = 0.0R
                                                End If
                                            End If
                                            If Not xCargo.Attributes("FinIncluido") Is Nothing Then
                                                ' FinIncluido uses CInt with no blank check, so
                                                ' empty text throws and ends the loan.
                                                oCargoPrestamo.FinIncluido = CInt(xCargo.Attributes("FinIncluido").InnerText)
                                            End If
                                            If Not xCargo.Attributes("Metodo") Is Nothing Then
                                                oCargoPrestamo.Metodo = xCargo.Attributes("Metodo").InnerText
                                            End If
                                            If Not xCargo.Attributes("Cuenta") Is Nothing Then
                                                oCargoPrestamo.Cuenta = xCargo.Attributes("Cuenta").InnerText
                                            End If
                                            ' Ties the charge to the IdPrestamo returned by
                                            ' prestamos_add.
                                            oCargoPrestamo.IdPrestamo = oPrestamoMig.IdPrestamo

                                            listCargos.Add(oCargoPrestamo)
                                        Next
                                    End If

                                    ' Each POLIZA becomes one interval of instalments. FIN is
                                    ' Cuota + NumCuotas - 1, so Cuota 5 with NumCuotas 12 gives 5
                                    ' to 16. A NumCuotas of 0 or less gives a single instalment, 5
                                    ' to 5.
                                    If Not xPP.SelectSingleNode("POLIZAS/POLIZA") Is Nothing Then
                                        ' Resets the scratch document to an empty INTERVALO root,
                                        ' discarding intervals from any earlier loan.
                                        xmlLibranzasEspecifica.LoadXml("<INTERVALO/>")
                                        For Each xPoliza As XmlNode In xPP.SelectNodes("POLIZAS/POLIZA")
                                            ' The interval element is built in the scratch
                                            ' document and then imported as a copy into its root.
                                            Dim xIntervalo As XmlNode = xmlLibranzasEspecifica.CreateNode(XmlNodeType.Element, "PRSTMSCARGOINTERVALO", "")
                                            If Not xPoliza.Attributes("Cuota") Is Nothing AndAlso Not xPoliza.Attributes("NumCuotas") Is Nothing AndAlso Not xPoliza.Attributes("ValorMensual") Is Nothing Then
                                                Dim xatributo As XmlAttribute = xmlLibranzasEspecifica.CreateAttribute("INICIO")
                                                ' INICIO keeps the Cuota text as written, while FIN
                                                ' is computed with CInt.
                                                xatributo.Value = xPoliza.Attributes("Cuota").Value
                                                xIntervalo.Attributes.Append(xatributo)
                                                xatributo = xmlLibranzasEspecifica.CreateAttribute("FIN")

                                                If CInt(xPoliza.Attributes("NumCuotas").Value) > 0 Then
                                                    xatributo.Value = CStr(CInt(xPoliza.Attributes("Cuota").Value) + CInt(xPoliza.Attributes("NumCuotas").Value) - 1)
                                                Else
                                                    xatributo.Value = CStr(CInt(xPoliza.Attributes("Cuota").Value))
                                                End If
                                                xIntervalo.Attributes.Append(xatributo)

                                                xatributo = xmlLibranzasEspecifica.CreateAttribute("VALOR")
                                                ' ValorMensual is parsed as a Decimal in the current
                                                ' culture, so non-numeric text throws and ends the
                                                ' loan.
                                                xatributo.Value = CStr(CDec(xPoliza.Attributes("ValorMensual").Value))
                                                xIntervalo.Attributes.Append(xatributo)
                                            End If
                                            ' The interval element is appended even when one of
                                            ' the three attributes is missing, so such a POLIZA
                                            ' yields an interval with no INICIO, FIN or VALOR.
                                            xmlLibranzasEspecifica.DocumentElement.AppendChild(xmlLibranzasEspecifica.ImportNode(xIntervalo, True))
                                        Next
                                        If xmlLibranzasEspecifica.SelectNodes("INTERVALO/PRSTMSCARGOINTERVALO").Count > 0 Then
                                            ' The POLIZA charge has fixed settings with zero
                                            ' amounts. Its values come only from the intervals
                                            ' loaded by cargarIntervalos.
                                            oCargoPoliza.TipoCargo = "CUOTA"
                                            oCargoPoliza.Nombre = "POLIZA"
                                            oCargoPoliza.Valor = 0
                                            oCargoPoliza.ValorCargo = 0.0R
                                            oCargoPoliza.FinIncluido = CInt("0")
                                            oCargoPoliza.Metodo = "FIJO"
                                            oCargoPoliza.Cuenta = ""
                                            oCargoPoliza.IdPrestamo = oPrestamoMig.IdPrestamo
                                            ' cargarIntervalos receives the whole INTERVALO
                                            ' document, with one PRSTMSCARGOINTERVALO per POLIZA.
                                            oPrestamoMig.cargarIntervalos(oCargoPoliza, xmlLibranzasEspecifica)
                                            ' The POLIZA charge is added after all CARGO rows, so
                                            ' it is posted last in the charge transaction.
                                            listCargos.Add(oCargoPoliza)
                                        End If
                                    End If
                                    ' errorn still holds the code from prestamos_add here. A
                                    ' non-zero code with a created IdPrestamo logs the charges as
                                    ' not registered and skips the charge transaction.
                                    If errorn <> 0 Then
                                        oError.addError("Cargos prestamo " + CStr(oPrestamoMig.Ctivo), "Cargos no registrados", "")
                                        sErrores = sErrores + "Prestamo" + oPrestamoMig.IdPrestamo + " no registrados ,"
                                    End If
                                    If errorn = 0 Then
                                        ' One connection and one transaction serve all charges of
                                        ' this loan.
                                        oGestorpres = New GSQL(gsConexion)
                                        Dim oTransaccion As System.Data.SqlClient.SqlCommand
                                        ' A failure to open the transaction ends the whole
                                        ' migration. No later loan is processed, no error log file
                                        ' is written, and the caller receives Nothing instead of a
                                        ' RESPUESTA. Every other crearTransaccion call in the
                                        ' replay behaves the same way.
                                        oTransaccion = oGestorpres.crearTransaccion(errorn, sResp)
                                        If oTransaccion Is Nothing Then
                                            oGestorpres.closeConnection()
                                            Return Nothing
                                        End If

                                        ' All charges of a loan share one transaction. errorn is
                                        ' set by each prestamosCargos_add call, its value after
                                        ' the loop decides commit or rollback, and failed charges
                                        ' are also logged one by one.
                                        For Each oCargoPrestamo As PrestamosCargos In listCargos
                                            xmlLibranzasEspecifica = New XmlDocument
                                            ' Replaced for each charge, so only that charge's
                                            ' intervals, wrapped in RESPUESTA, reach
                                            ' prestamosCargos_add.
                                            xmlLibranzasEspecifica.LoadXml("<RESPUESTA>" + oPrestamoMig.getXMLPrstmsIntervalo(oCargoPrestamo) + "</RESPUESTA>")

                                            ' Valor is passed to prestamosCargos_add as a Double,
                                            ' together with the shared transaction and this
                                            ' charge's RESPUESTA document.
                                            xRetorno = prestamosCargos_add(oPrestamoMig.IdPrestamo, oCargoPrestamo.TipoCargo, oCargoPrestamo.Nombre, CDbl(oCargoPrestamo.Valor), oCargoPrestamo.FinIncluido, oCargoPrestamo.Metodo, _
                                                                           oCargoPrestamo.Cuenta, oCargoPrestamo.ValorCargo, oTransaccion, errorn, xmlLibranzasEspecifica)
                                            If errorn <> 0 Then
                                                oError.addError("Agregar cargos prestamo " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar cargo " + oCargoPrestamo.Nombre + " prestamo", xRetorno.OuterXml)
                                            End If
                                            ' Adds each charge's code to the running sum,
                                            ' including failures.
                                            numCreditoActual = CInt(numCreditoActual + errorn)
                                        Next
                                        If errorn = 0 Then
                                            oTransaccion.Transaction.Commit()
                                        Else
                                            oTransaccion.Transaction.Rollback()
                                        End If
                                        ' The connection is closed whether the charges were
                                        ' committed or rolled back.
                                        oGestorpres.closeConnection()
                                        oGestorpres = Nothing
                                    End If
                                    ' A failed charge set is logged here once more, on top of the
                                    ' per-charge entries.
                                    If errorn <> 0 Then
                                        oError.addError("Agregar cargos prestamo " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar cargo prestamo", xRetorno.OuterXml)
                                        sErrores = sErrores + "Prestamo cargos " + oPrestamoMig.IdPrestamo + " no registrados ,"
                                    End If
                                Else
                                    oError.addError("Agregar  prestamo " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar cargo prestamo", "")
                                    Trace.we7Trace.GetInstance.escribir(1, "Error en Libranza " + sXRes, "Entro")
                                    sErrores = sErrores + "Prestamo  " + sXRes + " no se pudo agregar , "
                                    errorn = 1000
                                End If
                            End If
                        End If
                        ' Set in both modes, so error texts from here on name the loan by its
                        ' Decimal Ctivo.
                        sIdCreditoActual = CStr(oPrestamoMig.Ctivo)

                        ' In both modes the loan is reloaded from the database here, and
                        ' everything from this point works on the reloaded object.
                        oPrestamoMig = get_OPrestamo(CStr(oPrestamoMig.Ctivo), errorn, "2")

                        Dim xresprod As XmlDocument = New XmlDocument
                        Dim xproductoPagoCuota As XmlDocument = New XmlDocument
                        ' The product and concepts step runs only when the reload found the loan.
                        If Not oPrestamoMig Is Nothing Then
                        ' Reads the product configuration for the reloaded loan's product.
                        xresprod = empresa_DProductosxFondo(oPrestamoMig.Producto)
                        Dim xrowpro As XmlNode = xresprod.SelectSingleNode("/RESPUESTA/row")
                        ' The product must return a RESPUESTA/row with a PagoCuota attribute
                        ' holding XML. Without one this line throws and the per-loan Catch ends
                        ' the loan.
                        xproductoPagoCuota.LoadXml(xrowpro.Attributes("PagoCuota").Value)

                        Dim xrespSaldoFavor As XmlDocument = New XmlDocument
                        Dim xConceptosPagoCuota As String = "<CONCEPTOS>"
                        ' getSConceptos builds the concept elements from the product's PagoCuota
                        ' XML and the loan node, using the name PL-FE-S.
                        xConceptosPagoCuota = xConceptosPagoCuota + getSConceptos("PL-FE-S", xproductoPagoCuota, xPP)
                        xConceptosPagoCuota = xConceptosPagoCuota + "</CONCEPTOS>"
                        ' Loaded only so that the child elements can be tested. The string itself
                        ' is what gets stored.
                        xrespSaldoFavor.LoadXml(xConceptosPagoCuota)

                        ' Concepts are written only when the product configuration yields at least
                        ' one element.
                        If xrespSaldoFavor.SelectSingleNode("CONCEPTOS").HasChildNodes Then
                            ' errorn and sResp are cleared so that the test after crearTransaccion
                            ' reads only this call's result.
                            errorn = 0
                            sResp = ""
                            oGestorpres = New GSQL(gsConexion)
                            Xtran_cx = oGestorpres.crearTransaccion(errorn, sResp)
                            If Xtran_cx Is Nothing Then
                                oGestorpres.closeConnection()
                                Return Nothing
                            End If
                            ' Inserts or updates the loan's concepts inside this transaction.
                            prestamosConcepto_InsertUpdate(oPrestamoMig.IdPrestamo, xConceptosPagoCuota, Xtran_cx, errorn)
                            If errorn = 0 Then
                                Xtran_cx.Transaction.Commit()
                            Else
                                ' The error text reports SaldoAFavor and attaches xRetorno, which
                                ' was set by an earlier call.
                                oError.addError("Agregar saldo a favor anticipado " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar saldo a favor " + CStr(oPrestamoMig.PRSTMSSALDOS.SaldoAFavor) + " prestamo", xRetorno.OuterXml)
                                Xtran_cx.Transaction.Rollback()
                            End If
                            oGestorpres.closeConnection()
                        End If

                        xConceptosPagoCuota = ""
                        End If
                        ' A loan that could not be found is not replayed. bExistePrestamo is
                        ' cleared so that the next loan in CREACION mode runs its own delete.
                        If oPrestamoMig Is Nothing Then
                            sTimportacion = "CREACION"
                            bExistePrestamo = False
                        ElseIf oPrestamoMig.IdPrestamo.Trim = "" Then
                            sTimportacion = "CREACION"
                            bExistePrestamo = False
                        Else
                            ' The initial schedule is built before any replay. OCPrestamo points
                            ' at the same object, and the GIRO and ADMIN calls receive it.
                            oPrestamoMig.crearAmortizacionInicial()
                            Dim xRespProductos As XmlDocument = New XmlDocument
                            ' The product configuration is read again and stored on the loan as
                            ' XProductoO before replay starts.
                            xRespProductos = empresa_DProductosxFondo(oPrestamoMig.Producto)
                            oPrestamoMig.XProductoO = xRespProductos
                            ' OCPrestamo is not declared in this method, so it is state of the
                            ' class instance. It points at the reloaded loan for the GIRO and
                            ' ADMIN calls, while the payment calls take no loan argument.
                            OCPrestamo = oPrestamoMig

                            ' Replay needs TRX present, bAplicaTRX set, and errorn still 0 after
                            ' the reload.
                            If Not xPP.SelectSingleNode("TRXS") Is Nothing AndAlso bAplicaTRX AndAlso xPP.SelectSingleNode("TRXS").SelectNodes("TRX").Count > 0 AndAlso errorn = 0 Then
                                Dim xmlTrx As XmlDocument = New XmlDocument
                                Dim sNodoCargar As String = String.Empty
                                ' The buffers are reset for each loan, so nodes from the previous
                                ' loan do not leak into the monthly passes.
                                Sxtrx = "<TRXS>"
                                Xtrx = New XmlDocument
                                ' The navigator is built from a copy of the loan's XML text, so
                                ' the sorted passes do not see later changes to xPP.
                                Dim stringXMLNode As StringReader = New StringReader(xPP.OuterXml)
                                Dim XpathNodePP As New XPathDocument(stringXMLNode)
                                Dim XNGP As XPathNavigator = XpathNodePP.CreateNavigator()
                                Dim xExpresionNodes As XPathExpression
                                Dim XPEXpresion As XPathExpression
                                ' The XPathDocument is built from the loan's own OuterXml, so its
                                ' root element is PRESTAMO and the path starts there. An
                                ' XPathNodeIterator only moves forward, which is why every pass
                                ' calls Select again to start from the first TRX.
                                xExpresionNodes = XNGP.Compile("PRESTAMO/TRXS/TRX")
                                XPEXpresion = XNGP.Compile("@FECHA")
                                ' The sort key is the @FECHA text compared by KTSCompare. The
                                ' opening, third, fourth and later passes walk TRX in this order,
                                ' and the stop-at-first-later-date tests rely on it.
                                xExpresionNodes.AddSort(XPEXpresion, New KTSCompare)
                                'FILTRAR NODOS TRX Y ORDENAR POR FECHA
                                Dim iterator As XPathNodeIterator = XNGP.Select(xExpresionNodes)
                                ' FePINDAmort is the month-end cursor shared by the passes. Each
                                ' pass resets it before use.
                                Dim FePINDAmort As Date = oPrestamoMig.FechaInicial
                                OCPrestamo = oPrestamoMig
                                ' ExisteAmort is the stop flag for the passes that walk the sorted
                                ' iterator.
                                Dim ExisteAmort As Boolean = True
                                ' bPagoAFavor becomes True after DESTINO CARTERA payments in the
                                ' first two passes, and after PAGO rows and posted disbursements
                                ' in the later monthly passes. It is cleared before the fifth
                                ' pass.
                                Dim bPagoAFavor As Boolean = False
                                Dim FechaUltimoRegistro As Date = oPrestamoMig.FechaInicial
                                ' FechaActual is the cut-off date when one is known, otherwise the
                                ' current time. Both monthly passes stop at it.
                                Dim FechaActual As Date = Date.Now
                                If Not isFechaCorte Is Nothing Then
                                    ' CDate uses the current culture. The text may come from the
                                    ' caller or from a loan's FPAGO.
                                    FechaActual = CDate(isFechaCorte)
                                End If
                                ' The opening credit balance is posted on FechaInicial as
                                ' PAGOCLIENTE with REF ANTICIPADAS, before any replayed TRX, so it
                                ' is the loan's first movement. isSaldoAFavor becomes True
                                ' whenever SALDOAFAVOR had any text, even "0", so the > 0 test is
                                ' what actually decides.
                                If isSaldoAFavor AndAlso oPrestamoMig.PRSTMSSALDOS.SaldoAFavor > 0 Then
                                    ' In a .NET custom format the slash stands for the current
                                    ' culture's date separator, so FPG follows that separator.
                                    ' CStr of the rounded amount also uses the culture's decimal
                                    ' separator.
                                    sxParametros = "<PARAMETROS><ATRIBUTO ID='FPG'>" + oPrestamoMig.FechaInicial.ToString("yyyy/MM/dd") + _
                                                   "</ATRIBUTO><ATRIBUTO ID='VLR'>" + CStr(Math.Round(oPrestamoMig.PRSTMSSALDOS.SaldoAFavor, 2)) + "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO>" + _
                                                   "<ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>ANTICIPADAS</ATRIBUTO></PARAMETROS>"

                                    ' SaldoAFavor is cleared before the call so that the monthly
                                    ' APLSALDOS step does not apply the same balance a second
                                    ' time. The error text below therefore always reports 0.
                                    oPrestamoMig.PRSTMSSALDOS.SaldoAFavor = 0
                                    oGestorpres = New GSQL(gsConexion)
                                    Xtran_cx = oGestorpres.crearTransaccion(errorn, sResp)
                                    If Xtran_cx Is Nothing Then
                                        oGestorpres.closeConnection()
                                        Return Nothing
                                    End If
                                    ' Posted with the current isCuentaOrigen, 0, PAGOCLIENTE and
                                    ' True as the last arguments, and the result is cast to
                                    ' XmlDocument.
                                    xRetorno = CType(procesarGenCXCCXPTRX(oPrestamoMig, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sxParametros, Xtran_cx, errorn, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, 0, "PAGOCLIENTE", True), XmlDocument)
                                    If errorn = 0 Then
                                        Xtran_cx.Transaction.Commit()
                                    Else
                                        oError.addError("Agregar saldo a favor anticipado " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar saldo a favor " + CStr(oPrestamoMig.PRSTMSSALDOS.SaldoAFavor) + " prestamo", xRetorno.OuterXml)
                                        Xtran_cx.Transaction.Rollback()
                                    End If
                                    oGestorpres.closeConnection()
                                End If
                                ' Resets the stop flag and selects again, so the opening pass
                                ' starts at the first sorted TRX.
                                ExisteAmort = True
                                'FILTRAR NODOS TRX Y ORDENAR POR FECHA
                                iterator = XNGP.Select(xExpresionNodes)

                                ' And, unlike AndAlso, still calls MoveNext after ExisteAmort
                                ' turns False, which moves the iterator one node further. Every
                                ' later pass calls Select again, so nothing depends on where it
                                ' stops. This opening pass only takes TRX dated on or before
                                ' FechaInicial and posts only PAGO with REFERENCIA DESTINO
                                ' CARTERA. Other PAGO references wait for the third pass, and
                                ' non-PAGO types go to retomarOtrasTRX.
                                While iterator.MoveNext And ExisteAmort
                                    ' xmlTrx is one document reused for every node, and LoadXml
                                    ' replaces its content each time.
                                    sNodoCargar = iterator.Current.OuterXml
                                    xmlTrx.LoadXml(sNodoCargar)
                                    ' This pass reads FECHA without a Nothing check, so a TRX
                                    ' without FECHA throws and ends the loan. Dates are parsed
                                    ' with CDate in the current culture, and the first TRX dated
                                    ' after FechaInicial stops the pass.
                                    If CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value) <= oPrestamoMig.FechaInicial Then
                                        ' A TRX is replayed only when its date is not yet in
                                        ' XFecha, or when that date is there but no journal row in
                                        ' XDocTrxCuota has Dato1 equal to its COMPROBANTE. XFecha
                                        ' is emptied for each loan and only grows right after a
                                        ' posting that also re-reads XDocTrxCuota for this same
                                        ' loan. The short-circuit AndAlso/OrElse therefore reaches
                                        ' XDocTrxCuota only once it holds this loan's journal,
                                        ' never a previous loan's or Nothing.
                                        If Not xmlTrx.DocumentElement.Attributes("TIPO") Is Nothing AndAlso (Not fechaIgual(XFecha, CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value)) OrElse (fechaIgual(XFecha, CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value)) AndAlso Not xmlTrx.DocumentElement.Attributes("COMPROBANTE") Is Nothing AndAlso XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + xmlTrx.DocumentElement.Attributes("COMPROBANTE").Value.Trim + "']") Is Nothing)) Then
                                            Select Case xmlTrx.DocumentElement.Attributes("TIPO").Value
                                                Case "PAGO"
                                                    If Not xmlTrx.DocumentElement.Attributes("FECHA") Is Nothing Then
                                                        ' Here VLR is the Valor text parsed as a Decimal
                                                        ' with no rounding, so 1500.6 is sent as 1500.6. The
                                                        ' third and later passes round it to 1501.
                                                        ' REFERENCIA is read without a check, so a PAGO
                                                        ' without it throws.
                                                        sXParamTRX_E1 = "<PARAMETROS><ATRIBUTO ID='FPG'>" + CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value).ToString("yyyy/MM/dd") + _
                                                            "</ATRIBUTO><ATRIBUTO ID='VLR'>" + CStr(CDec(xmlTrx.DocumentElement.Attributes("Valor").Value)) + "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO>" + _
                                                            "<ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>" + xmlTrx.DocumentElement.Attributes("REFERENCIA").Value + "</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"
                                                        If Not xmlTrx.DocumentElement.Attributes("COMPROBANTE") Is Nothing Then
                                                            sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='COMPROBANTE'>" + xmlTrx.DocumentElement.Attributes("COMPROBANTE").Value + "</ATRIBUTO>"
                                                        End If
                                                        If Not xmlTrx.DocumentElement.Attributes("HONORARIOS") Is Nothing Then
                                                            sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='HONORARIOS'>" + xmlTrx.DocumentElement.Attributes("HONORARIOS").Value + "</ATRIBUTO>"
                                                        End If
                                                        If Not xmlTrx.DocumentElement.Attributes("FECHAAPL") Is Nothing Then
                                                            sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='FECHAAPL'>" + xmlTrx.DocumentElement.Attributes("FECHAAPL").Value + "</ATRIBUTO>"
                                                        End If
                                                        If Not xmlTrx.DocumentElement.Attributes("FECHAPROC") Is Nothing Then
                                                            sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='FECHAPROC'>" + xmlTrx.DocumentElement.Attributes("FECHAPROC").Value + "</ATRIBUTO>"
                                                        End If
                                                        sXParamTRX_E1 = sXParamTRX_E1 + "</PARAMETROS>"

                                                        ' Only DESTINO CARTERA is posted in this pass. Other
                                                        ' references match no Case and wait for the third
                                                        ' pass.
                                                        Select Case xmlTrx.DocumentElement.Attributes("REFERENCIA").Value.ToUpper
                                                            Case "DESTINO CARTERA"
                                                                If Not fechaIgual(XFecha, CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value)) OrElse (fechaIgual(XFecha, CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value)) AndAlso XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + xmlTrx.DocumentElement.Attributes("COMPROBANTE").Value.Trim + "']") Is Nothing) Then
                                                                    oGestorpres = New GSQL(gsConexion)
                                                                    Xtran_cx = oGestorpres.crearTransaccion(errorn, sResp)
                                                                    If Xtran_cx Is Nothing Then
                                                                        oGestorpres.closeConnection()
                                                                        Return Nothing
                                                                    End If
                                                                    bSaldoAFavor = False
                                                                    sNumCreditoPago = ""
                                                                    ' Uses the origin account currently held in
                                                                    ' isCuentaOrigen, because this pass does not read
                                                                    ' ORIGEN.
                                                                    xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", sXParamTRX_E1, Xtran_cx, errorn, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bSaldoAFavor, True, False, False, False, sNumCreditoPago, "")
                                                                    ' Set right after the call, whatever errorn says, so
                                                                    ' a failed posting also counts as a posting.
                                                                    bPagoAFavor = True
                                                                    If errorn = 0 Then
                                                                        Xtran_cx.Transaction.Commit()
                                                                    Else
                                                                        oError.addError("Agregar pago " + xmlTrx.DocumentElement.Attributes("FECHA").Value + " " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar pago " + xmlTrx.DocumentElement.Attributes("FECHA").Value + " prestamo", xRetorno.OuterXml)
                                                                        Xtran_cx.Transaction.Rollback()
                                                                    End If
                                                                    ' Journal rows are re-read after each posting,
                                                                    ' whether it was committed or rolled back, and
                                                                    ' XFecha gets the date in both cases. The next
                                                                    ' duplicate check therefore always sees this loan's
                                                                    ' current journal.
                                                                    XDocTrxCuota = prestamo_getTRXCuotaTrx(0, oPrestamoMig.IdPrestamo, Xtran_cx, True, True)
                                                                    XFecha.Add(CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value))
                                                                    If bSaldoAFavor Then
                                                                        ' This runs after the commit, outside Xtran_cx, and
                                                                        ' only when procesarPagoTrx set bSaldoAFavor.
                                                                        ' sNumCreditoPago must then hold a number, because
                                                                        ' CLng is applied to it.
                                                                        prestamo_updMaracarPagoAnt(bSaldoAFavor, CLng(sNumCreditoPago), errorn, sResp)
                                                                    End If
                                                                    ' Closed after the journal re-read and the follow-up
                                                                    ' update, both of which run after the commit or
                                                                    ' rollback.
                                                                    oGestorpres.closeConnection()
                                                                End If

                                                                'Incremento del oProceso
                                                                If Not oProceso Is Nothing Then
                                                                    oSecuencia += 1
                                                                    dxAvance = ((oSecuencia * 100) / totalCreditos)
                                                                    ' oSecuencia counts replayed TRX against
                                                                    ' totalCreditos, which counts every TRX in the file
                                                                    ' rather than loans. Convert.ToInt32 rounds halves
                                                                    ' to even: 3 of 8 is 37.5 and is stored as 38, while
                                                                    ' 5 of 8 is 62.5 and is stored as 62. The test uses
                                                                    ' the unrounded value, so 62.5 > 62 triggers another
                                                                    ' save with the same 62.
                                                                    If dxAvance > oProceso.Avance Then
                                                                        oProceso.Avance = Convert.ToInt32(dxAvance)
                                                                        updateProceso(oProceso)
                                                                    End If
                                                                End If
                                                        End Select
                                                    End If
                                                ' Every type other than PAGO goes to retomarOtrasTRX
                                                ' here, including GIRO and ADMIN. Later passes can
                                                ' hand the same node over again with the same
                                                ' dictionary.
                                                Case Else
                                                    xmlTrxAux = New XmlDocument
                                                    ' The node's XML is copied into its own document, so
                                                    ' retomarOtrasTRX does not receive the reused
                                                    ' xmlTrx.
                                                    xmlTrxAux.LoadXml(xmlTrx.DocumentElement.OuterXml)
                                                    retomarOtrasTRX(xmlTrxAux, xTrxRetomadas)
                                            End Select
                                        End If
                                    Else
                                        ExisteAmort = False
                                    End If
                                End While

                                ' Starts one month after FechaInicial. With FechaInicial on the
                                ' 15th, the first window runs from after the 15th of the start
                                ' month up to the 15th of the next month.
                                FePINDAmort = OCPrestamo.FechaInicial
                                FePINDAmort = FePINDAmort.AddMonths(1)

                                ' Captures FechaInicial before replay. It is compared with the
                                ' loan's FechaInicial before the monthly pass.
                                Dim DFechaAmortizacionInicial As Date = OCPrestamo.FechaInicial
                                ' Second pass. It walks month ends from one month after
                                ' FechaInicial up to FechaActual and replays, per window, only
                                ' PAGO rows whose REFERENCIA is DESTINO CARTERA. Other PAGO
                                ' references are left for later passes, and non-PAGO types go to
                                ' retomarOtrasTRX. Nodes are taken from xPP in file order, not
                                ' from the date-sorted iterator, so within a month they are posted
                                ' in the order they appear in the XML.
                                While FePINDAmort <= FechaActual
                                    'FILTRAR NODOS TRX Y ORDENAR POR FECHA
                                    iterator = XNGP.Select(xExpresionNodes)

                                    Dim TotalRegsTRXs As Integer = iterator.Count

                                    For Each inode As XmlNode In xPP.SelectNodes("TRXS/TRX")
                                        If Not inode.Attributes("FECHA") Is Nothing Then
                                            ' Each month covers the half-open window (FePINDAmort
                                            ' minus one month, FePINDAmort]. A date equal to the
                                            ' upper bound belongs to this month, and one equal to
                                            ' the lower bound belongs to the month before.
                                            ' AddMonths clamps to the last day of a short month.
                                            ' Starting on the 31st, the first bound is the 28th or
                                            ' 29th of the next month, and every later step stays
                                            ' on that day. The first window then opens on the 28th
                                            ' or 29th of the start month, before FechaInicial.
                                            If CDate(inode.Attributes("FECHA").Value) > FePINDAmort.AddMonths(-1) AndAlso _
                                                CDate(inode.Attributes("FECHA").Value) <= FePINDAmort Then
                                                If Not inode.Attributes("TIPO") Is Nothing Then
                                                    Select Case inode.Attributes("TIPO").Value
                                                        Case "PAGO"
                                                            If Not inode.Attributes("FECHA") Is Nothing Then
                                                                ' VLR is again the unrounded Decimal Valor, as in
                                                                ' the opening pass. REFERENCIA and Valor are read
                                                                ' without checks.
                                                                sXParamTRX_E1 = "<PARAMETROS><ATRIBUTO ID='FPG'>" + CDate(inode.Attributes("FECHA").Value).ToString("yyyy/MM/dd") + _
                                                                    "</ATRIBUTO><ATRIBUTO ID='VLR'>" + CStr(CDec(inode.Attributes("Valor").Value)) + "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO>" + _
                                                                    "<ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>" + inode.Attributes("REFERENCIA").Value + "</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"
                                                                If Not inode.Attributes("COMPROBANTE") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='COMPROBANTE'>" + inode.Attributes("COMPROBANTE").Value + "</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("HONORARIOS") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='HONORARIOS'>" + inode.Attributes("HONORARIOS").Value + "</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("FECHAAPL") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='FECHAAPL'>" + inode.Attributes("FECHAAPL").Value + "</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("FECHAPROC") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='FECHAPROC'>" + inode.Attributes("FECHAPROC").Value + "</ATRIBUTO>"
                                                                End If
                                                                sXParamTRX_E1 = sXParamTRX_E1 + "</PARAMETROS>"

                                                                ' Only DESTINO CARTERA is posted here. Other
                                                                ' references wait for the fifth pass.
                                                                Select Case inode.Attributes("REFERENCIA").Value.ToUpper
                                                                    Case "DESTINO CARTERA"
                                                                        ' This check is broader than the one in the opening
                                                                        ' pass. A payment is posted again when its date is
                                                                        ' new, or when no journal row has its COMPROBANTE.
                                                                        ' It is also posted again when the matching row's
                                                                        ' Valor differs from the TRX Valor after rounding to
                                                                        ' whole units, and always when COMPROBANTE is blank
                                                                        ' or "0". Math.Round on Decimal rounds halves to
                                                                        ' even: 100.4 and 100.6 become 100 and 101 and count
                                                                        ' as different, while 99.5 and 100.5 both become 100
                                                                        ' and count as equal.
                                                                        If (Not fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) OrElse (fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) AndAlso XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("COMPROBANTE").Value.Trim + "']") Is Nothing)) OrElse _
                                                                            (fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) AndAlso Not XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("COMPROBANTE").Value.Trim + "']") Is Nothing AndAlso Math.Round(CDec(XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("COMPROBANTE").Value.Trim + "']").Attributes("Valor").Value)) <> Math.Round(CDec(inode.Attributes("Valor").Value))) OrElse _
                                                                            (inode.Attributes("COMPROBANTE").Value.Trim = "" Or inode.Attributes("COMPROBANTE").Value.Trim = "0") Then
                                                                            oGestorpres = New GSQL(gsConexion)
                                                                            Xtran_cx = oGestorpres.crearTransaccion(errorn, sResp)
                                                                            If Xtran_cx Is Nothing Then
                                                                                oGestorpres.closeConnection()
                                                                                Return Nothing
                                                                            End If
                                                                            bSaldoAFavor = False
                                                                            sNumCreditoPago = ""
                                                                            xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", sXParamTRX_E1, Xtran_cx, errorn, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bSaldoAFavor, True, False, False, False, sNumCreditoPago, "")
                                                                            ' Records that a posting was attempted in this pass.
                                                                            bPagoAFavor = True
                                                                            If errorn = 0 Then
                                                                                Xtran_cx.Transaction.Commit()
                                                                            Else
                                                                                oError.addError("Agregar pago " + inode.Attributes("FECHA").Value + " " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar pago " + inode.Attributes("FECHA").Value + " prestamo", xRetorno.OuterXml)
                                                                                Xtran_cx.Transaction.Rollback()
                                                                            End If
                                                                            XDocTrxCuota = prestamo_getTRXCuotaTrx(0, oPrestamoMig.IdPrestamo, Xtran_cx, True, True)
                                                                            XFecha.Add(CDate(inode.Attributes("FECHA").Value))
                                                                            If bSaldoAFavor Then
                                                                                prestamo_updMaracarPagoAnt(bSaldoAFavor, CLng(sNumCreditoPago), errorn, sResp)
                                                                            End If
                                                                            oGestorpres.closeConnection()
                                                                        End If

                                                                        'Incremento del oProceso
                                                                        If Not oProceso Is Nothing Then
                                                                            oSecuencia += 1
                                                                            dxAvance = ((oSecuencia * 100) / totalCreditos)
                                                                            If dxAvance > oProceso.Avance Then
                                                                                oProceso.Avance = Convert.ToInt32(dxAvance)
                                                                                updateProceso(oProceso)
                                                                            End If
                                                                        End If
                                                                End Select
                                                            End If
                                                        ' GIRO and ADMIN rows inside the window also go to
                                                        ' retomarOtrasTRX here. The third and fifth passes
                                                        ' post them.
                                                        Case Else
                                                            xmlTrxAux = New XmlDocument
                                                            xmlTrxAux.LoadXml(inode.OuterXml)
                                                            retomarOtrasTRX(xmlTrxAux, xTrxRetomadas)
                                                    End Select
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' Advances one month with AddMonths, which clamps to the last
                                    ' day of a shorter month.
                                    FePINDAmort = FePINDAmort.AddMonths(1)

                                    If Not iterator.MoveNext AndAlso bPagoAFavor Then
                                        Exit While
                                    End If
                                End While

                                ' Resets the cursor and the stop flag. The third pass reuses the
                                ' date-sorted order of the opening pass.
                                FePINDAmort = oPrestamoMig.FechaInicial
                                ExisteAmort = True
                                'FILTRAR NODOS TRX Y ORDENAR POR FECHA
                                iterator = XNGP.Select(xExpresionNodes)
                                While iterator.MoveNext And ExisteAmort
                                    sNodoCargar = iterator.Current.OuterXml
                                    xmlTrx.LoadXml(sNodoCargar)
                                    ' FechaUltimoRegistro is never reassigned, so it equals
                                    ' FechaInicial, and this third pass covers the same TRX as the
                                    ' opening pass: everything dated up to FechaInicial, in sorted
                                    ' order, stopping at the first later one. Here every listed
                                    ' payment reference is posted, together with GIRO rows whose
                                    ' CANTICIPADA is "0" and ADMIN status changes. DESTINO CARTERA
                                    ' rows already posted by the opening pass are skipped by the
                                    ' XFecha and journal check.
                                    If CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value) <= FechaUltimoRegistro Then
                                        If Not xmlTrx.DocumentElement.Attributes("TIPO") Is Nothing Then
                                            Select Case xmlTrx.DocumentElement.Attributes("TIPO").Value
                                                Case "PAGO"
                                                    If Not xmlTrx.DocumentElement.Attributes("FECHA") Is Nothing Then
                                                        ' From this pass on, VLR is rounded to whole units
                                                        ' with Math.Round(Decimal, 0), which rounds halves
                                                        ' to even: 100.5 becomes 100 and 101.5 becomes 102.
                                                        sXParamTRX_E1 = "<PARAMETROS><ATRIBUTO ID='FPG'>" + CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value).ToString("yyyy/MM/dd") + _
                                                            "</ATRIBUTO><ATRIBUTO ID='VLR'>" + CStr(Math.Round(CDec(xmlTrx.DocumentElement.Attributes("Valor").Value), 0)) + "</ATRIBUTO><ATRIBUTO ID='REF'>" + xmlTrx.DocumentElement.Attributes("REFERENCIA").Value + "</ATRIBUTO>"
                                                        If Not xmlTrx.DocumentElement.Attributes("COMPROBANTE") Is Nothing Then
                                                            sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='COMPROBANTE'>" + xmlTrx.DocumentElement.Attributes("COMPROBANTE").Value + "</ATRIBUTO>"
                                                        End If
                                                        If Not xmlTrx.DocumentElement.Attributes("HONORARIOS") Is Nothing Then
                                                            sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='HONORARIOS'>" + xmlTrx.DocumentElement.Attributes("HONORARIOS").Value + "</ATRIBUTO>"
                                                        End If
                                                        If Not xmlTrx.DocumentElement.Attributes("FECHAAPL") Is Nothing Then
                                                            sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='FECHAAPL'>" + xmlTrx.DocumentElement.Attributes("FECHAAPL").Value + "</ATRIBUTO>"
                                                        End If
                                                        If Not xmlTrx.DocumentElement.Attributes("FECHAAPL") Is Nothing Then
                                                            sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='FECHAAPL'>" + xmlTrx.DocumentElement.Attributes("FECHAAPL").Value + "</ATRIBUTO>"
                                                        End If
                                                        If Not xmlTrx.DocumentElement.Attributes("AMR") Is Nothing Then
                                                            ' AMRS always copies AMR. Both default to 1 when AMR
                                                            ' is absent, and MANUAL and ARET below also default
                                                            ' to 1.
                                                            sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='AMR'>" + xmlTrx.DocumentElement.Attributes("AMR").Value + "</ATRIBUTO><ATRIBUTO ID='AMRS'>" + xmlTrx.DocumentElement.Attributes("AMR").Value + "</ATRIBUTO>"
                                                        Else
                                                            sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO>"
                                                        End If
                                                        If Not xmlTrx.DocumentElement.Attributes("MANUAL") Is Nothing Then
                                                            sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='MANUAL'>" + xmlTrx.DocumentElement.Attributes("MANUAL").Value + "</ATRIBUTO>"
                                                        Else
                                                            sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"
                                                        End If
                                                        If Not xmlTrx.DocumentElement.Attributes("ORIGEN") Is Nothing Then
                                                            ' ORIGEN replaces isCuentaOrigen, a ByVal copy of
                                                            ' the parameter, so the caller's value is untouched.
                                                            ' A payment without ORIGEN goes back to the account
                                                            ' passed in, as does each new loan.
                                                            isCuentaOrigen = xmlTrx.DocumentElement.Attributes("ORIGEN").Value
                                                        Else
                                                            isCuentaOrigen = sCuentaOrigenInicial
                                                        End If
                                                        If Not xmlTrx.DocumentElement.Attributes("FECHAPROC") Is Nothing Then
                                                            sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='FECHAPROC'>" + xmlTrx.DocumentElement.Attributes("FECHAPROC").Value + "</ATRIBUTO>"
                                                        End If
                                                        If Not xmlTrx.DocumentElement.Attributes("ARET") Is Nothing Then
                                                            sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='ARET'>" + xmlTrx.DocumentElement.Attributes("ARET").Value + "</ATRIBUTO>"
                                                        Else
                                                            sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='ARET'>1</ATRIBUTO>"
                                                        End If
                                                        ' Per-instalment concept elements from the TRX go
                                                        ' inside PARAMETROS, just before its closing tag.
                                                        sXParamTRX_E1 = sXParamTRX_E1 + getCuotaConceptos(xmlTrx.DocumentElement)
                                                        sXParamTRX_E1 = sXParamTRX_E1 + "</PARAMETROS>"

                                                        Select Case xmlTrx.DocumentElement.Attributes("REFERENCIA").Value.ToUpper
                                                            ' An empty REFERENCIA is in this list, so a PAGO
                                                            ' without reference text is posted as a regular
                                                            ' payment. REFERENCIA is upper-cased before matching
                                                            ' but accents are kept, which is why accented and
                                                            ' plain spellings are both listed. A reference that
                                                            ' is neither listed nor DESTINO CARTERA is not
                                                            ' posted.
                                                            Case "ANTICIPADO", "ANTICIPADO GCG", "RETANQUEO", "DEBITO", _
                                                                "SINIESTRO", "SINIESTROS", "TERCEROS", "VENTANILLA", "ABONO A CAPITAL", "ABONO CAPITAL", "OTRAS LIBRANZAS", "CONDONACION DE SALDOS", "CONDONACIÓN DE SALDOS", "", "APLICACIÓN DE EXCEDENTE", "APLICACION DE EXCEDENTE", "APLICACIÓN EXCEDENTE", "APLICACION EXCEDENTE", "APLICACIÓN PARCIAL DE INTERESES INICIALES", "APLICACION PARCIAL DE INTERESES INICIALES", "DACION EN PAGO", "TRASLADO SALDOS", "TRASLADO SALDOS RETANQUEO", "CANJE", "CANJE_F", "EFECTIVO", "TRANSFERENCIA", "PAC"
                                                                ' Payments are matched by COMPROBANTE, which is read
                                                                ' without a check once the date is in XFecha. A
                                                                ' second payment on a date already posted therefore
                                                                ' needs a COMPROBANTE attribute.
                                                                If Not fechaIgual(XFecha, CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value)) OrElse (fechaIgual(XFecha, CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value)) AndAlso XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + xmlTrx.DocumentElement.Attributes("COMPROBANTE").Value.Trim + "']") Is Nothing) Then
                                                                    oGestorpres = New GSQL(gsConexion)
                                                                    Xtran_cx = oGestorpres.crearTransaccion(errorn, sResp)
                                                                    If Xtran_cx Is Nothing Then
                                                                        oGestorpres.closeConnection()
                                                                        Return Nothing
                                                                    End If
                                                                    bSaldoAFavor = False
                                                                    sNumCreditoPago = ""
                                                                    ' When the file root carries CuentaSaldoFavor, that
                                                                    ' account replaces isCuentaOrigen for this reference
                                                                    ' group. The replacement happens only here, and the
                                                                    ' new value remains until a later payment or loan sets it again.
                                                                    If IsCuentaSaldoFavor <> "-1" Then
                                                                        isCuentaOrigen = IsCuentaSaldoFavor
                                                                    End If
                                                                    ' In the third pass these references use the flags
                                                                    ' False, False, False, True.
                                                                    xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", sXParamTRX_E1, Xtran_cx, errorn, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bSaldoAFavor, False, False, False, True, sNumCreditoPago, "")
                                                                    If errorn = 0 Then
                                                                        Xtran_cx.Transaction.Commit()
                                                                    Else
                                                                        oError.addError("Agregar pago " + xmlTrx.DocumentElement.Attributes("FECHA").Value + " " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar pago " + xmlTrx.DocumentElement.Attributes("FECHA").Value + " prestamo", xRetorno.OuterXml)
                                                                        Xtran_cx.Transaction.Rollback()
                                                                    End If
                                                                    XDocTrxCuota = prestamo_getTRXCuotaTrx(0, oPrestamoMig.IdPrestamo, Xtran_cx, True, True)
                                                                    XFecha.Add(CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value))
                                                                    If bSaldoAFavor Then
                                                                        prestamo_updMaracarPagoAnt(bSaldoAFavor, CLng(sNumCreditoPago), errorn, sResp)
                                                                    End If
                                                                    oGestorpres.closeConnection()
                                                                End If

                                                            Case "DESTINO CARTERA"
                                                                If Not fechaIgual(XFecha, CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value)) OrElse (fechaIgual(XFecha, CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value)) AndAlso XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + xmlTrx.DocumentElement.Attributes("COMPROBANTE").Value.Trim + "']") Is Nothing) Then
                                                                    oGestorpres = New GSQL(gsConexion)
                                                                    Xtran_cx = oGestorpres.crearTransaccion(errorn, sResp)
                                                                    If Xtran_cx Is Nothing Then
                                                                        oGestorpres.closeConnection()
                                                                        Return Nothing
                                                                    End If
                                                                    bSaldoAFavor = False
                                                                    sNumCreditoPago = ""
                                                                    xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", sXParamTRX_E1, Xtran_cx, errorn, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bSaldoAFavor, True, False, False, False, sNumCreditoPago, "")
                                                                    If errorn = 0 Then
                                                                        Xtran_cx.Transaction.Commit()
                                                                    Else
                                                                        oError.addError("Agregar pago " + xmlTrx.DocumentElement.Attributes("FECHA").Value + " " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar pago " + xmlTrx.DocumentElement.Attributes("FECHA").Value + " prestamo", xRetorno.OuterXml)
                                                                        Xtran_cx.Transaction.Rollback()
                                                                    End If
                                                                    XDocTrxCuota = prestamo_getTRXCuotaTrx(0, oPrestamoMig.IdPrestamo, Xtran_cx, True, True)
                                                                    XFecha.Add(CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value))
                                                                    If bSaldoAFavor Then
                                                                        prestamo_updMaracarPagoAnt(bSaldoAFavor, CLng(sNumCreditoPago), errorn, sResp)
                                                                    End If
                                                                    oGestorpres.closeConnection()
                                                                End If
                                                        End Select
                                                        ' Progress advances for every PAGO seen in this
                                                        ' pass, whether or not it was posted.
                                                        If Not oProceso Is Nothing Then
                                                            oSecuencia += 1
                                                            dxAvance = ((oSecuencia * 100) / totalCreditos)
                                                            If dxAvance > oProceso.Avance Then
                                                                oProceso.Avance = Convert.ToInt32(dxAvance)
                                                                updateProceso(oProceso)
                                                            End If
                                                        End If
                                                    End If
                                                Case "GIRO"
                                                    ' A GIRO needs both FECHA and CANTICIPADA. "0" is an
                                                    ' ordinary disbursement handled here, and "1" is
                                                    ' left for the fourth pass. SUBTIPO is read without
                                                    ' a Nothing check, so a GIRO lacking it throws and
                                                    ' the per-loan Catch ends that loan.
                                                    If Not xmlTrx.DocumentElement.Attributes("FECHA") Is Nothing AndAlso Not xmlTrx.DocumentElement.Attributes("CANTICIPADA") Is Nothing Then
                                                        If xmlTrx.DocumentElement.Attributes("CANTICIPADA").Value = "0" Then
                                                            ' Math.Round on a Decimal with no digits also rounds
                                                            ' halves to even. REF is the TRX's own REFERENCIA,
                                                            ' and SUBTIPO is required.
                                                            sXParametrosGiro = "<PARAMETROS><ATRIBUTO ID='FPG'>" + CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value).ToString("yyyy/MM/dd") + _
                                                                "</ATRIBUTO><ATRIBUTO ID='VLR'>" + CStr(Math.Round(CDec(xmlTrx.DocumentElement.Attributes("Valor").Value))) + "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO>" + _
                                                                "<ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>" + xmlTrx.DocumentElement.Attributes("REFERENCIA").Value + "</ATRIBUTO><ATRIBUTO ID='SUBTIPO'>" + xmlTrx.DocumentElement.Attributes("SUBTIPO").Value + "</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"

                                                            If Not xmlTrx.DocumentElement.Attributes("CONSECUTIVO") Is Nothing Then
                                                                sXParametrosGiro = sXParametrosGiro + "<ATRIBUTO ID='CONSECUTIVO'>" + xmlTrx.DocumentElement.Attributes("CONSECUTIVO").Value + "</ATRIBUTO>"
                                                            End If
                                                            ' CUENTA is optional. CONSECUTIVO, although optional
                                                            ' here, is read without a check by the duplicate
                                                            ' test when the date is already posted.
                                                            If Not xmlTrx.DocumentElement.Attributes("CUENTA") Is Nothing Then
                                                                sXParametrosGiro = sXParametrosGiro + "<ATRIBUTO ID='CUENTA'>" + xmlTrx.DocumentElement.Attributes("CUENTA").Value + "</ATRIBUTO>"
                                                            End If
                                                            sXParametrosGiro = sXParametrosGiro + "</PARAMETROS>"

                                                            ' Disbursements are matched against the journal by
                                                            ' CONSECUTIVO, not COMPROBANTE.
                                                            If Not fechaIgual(XFecha, CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value)) OrElse (fechaIgual(XFecha, CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value)) AndAlso XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + xmlTrx.DocumentElement.Attributes("CONSECUTIVO").Value.Trim + "']") Is Nothing) Then
                                                                oGestorpres = New GSQL(gsConexion)
                                                                Xtran_cx = oGestorpres.crearTransaccion(errorn, sResp)
                                                                If Xtran_cx Is Nothing Then
                                                                    oGestorpres.closeConnection()
                                                                    Return Nothing
                                                                End If
                                                                ' The last argument is False for ordinary
                                                                ' disbursements. The advance-disbursement call in
                                                                ' the fourth pass passes True.
                                                                xRetorno = CType(procesarReintegroTRX(OCPrestamo, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sXParametrosGiro, Xtran_cx, errorn, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, 0, False), XmlDocument)
                                                                If errorn = 0 Then
                                                                    Xtran_cx.Transaction.Commit()
                                                                Else
                                                                    oError.addError("Agregar giro " + xmlTrx.DocumentElement.Attributes("FECHA").Value + " " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar giro " + xmlTrx.DocumentElement.Attributes("FECHA").Value + " prestamo", xRetorno.OuterXml)
                                                                    Xtran_cx.Transaction.Rollback()
                                                                End If
                                                                XDocTrxCuota = prestamo_getTRXCuotaTrx(0, oPrestamoMig.IdPrestamo, Xtran_cx, True, True)
                                                                ' Disbursements also add their date to XFecha. A
                                                                ' payment on the same date is then checked against
                                                                ' the journal by its COMPROBANTE.
                                                                XFecha.Add(CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value))
                                                                oGestorpres.closeConnection()
                                                            End If
                                                            If Not oProceso Is Nothing Then
                                                                oSecuencia += 1
                                                                dxAvance = ((oSecuencia * 100) / totalCreditos)
                                                                If dxAvance > oProceso.Avance Then
                                                                    oProceso.Avance = Convert.ToInt32(dxAvance)
                                                                    updateProceso(oProceso)
                                                                End If
                                                            End If
                                                        End If
                                                    End If

                                                ' ADMIN changes have no duplicate check and add
                                                ' nothing to XFecha, so they are posted each time a
                                                ' pass reaches them. The third pass handles dates up
                                                ' to FechaInicial and the monthly pass handles later
                                                ' windows. Elsewhere ADMIN goes to retomarOtrasTRX.
                                                Case "ADMIN"
                                                    If Not xmlTrx.DocumentElement.Attributes("FECHA") Is Nothing Then
                                                        ' REFERENCIA is required for ADMIN. CONSECUTIVO,
                                                        ' ESTADO and SUBESTADO are optional and are added
                                                        ' only when present.
                                                        sXParamTRX_Admin = "<PARAMETROS><ATRIBUTO ID='FPG'>" + CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value).ToString("yyyy/MM/dd") + _
                                                          "</ATRIBUTO><ATRIBUTO ID='REF'>" + xmlTrx.DocumentElement.Attributes("REFERENCIA").Value + "</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"

                                                        If Not xmlTrx.DocumentElement.Attributes("CONSECUTIVO") Is Nothing Then
                                                            sXParamTRX_Admin = sXParamTRX_Admin + "<ATRIBUTO ID='CONSECUTIVO'>" + xmlTrx.DocumentElement.Attributes("CONSECUTIVO").Value + "</ATRIBUTO>"
                                                        End If
                                                        If Not xmlTrx.DocumentElement.Attributes("ESTADO") Is Nothing Then
                                                            sXParamTRX_Admin = sXParamTRX_Admin + "<ATRIBUTO ID='ESTADO'>" + xmlTrx.DocumentElement.Attributes("ESTADO").Value + "</ATRIBUTO>"
                                                        End If
                                                        If Not xmlTrx.DocumentElement.Attributes("SUBESTADO") Is Nothing Then
                                                            sXParamTRX_Admin = sXParamTRX_Admin + "<ATRIBUTO ID='SUBESTADO'>" + xmlTrx.DocumentElement.Attributes("SUBESTADO").Value + "</ATRIBUTO>"
                                                        End If
                                                        sXParamTRX_Admin = sXParamTRX_Admin + "</PARAMETROS>"

                                                        oGestorpres = New GSQL(gsConexion)
                                                        Xtran_cx = oGestorpres.crearTransaccion(errorn, sResp)
                                                        If Xtran_cx Is Nothing Then
                                                            oGestorpres.closeConnection()
                                                            Return Nothing
                                                        End If
                                                        ' The status change goes to procesarCambioEstadoTRX
                                                        ' with the shared loan object and an empty last
                                                        ' argument.
                                                        xRetorno = CType(procesarCambioEstadoTRX(OCPrestamo, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sXParamTRX_Admin, Xtran_cx, errorn, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, ""), XmlDocument)
                                                        If errorn = 0 Then
                                                            Xtran_cx.Transaction.Commit()
                                                        Else
                                                            oError.addError("Agregar administrativo " + xmlTrx.DocumentElement.Attributes("FECHA").Value + " " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar administrativo " + xmlTrx.DocumentElement.Attributes("FECHA").Value + " prestamo", xRetorno.OuterXml)
                                                            Xtran_cx.Transaction.Rollback()
                                                        End If
                                                        oGestorpres.closeConnection()
                                                        If Not oProceso Is Nothing Then
                                                            oSecuencia += 1
                                                            dxAvance = ((oSecuencia * 100) / totalCreditos)
                                                            If dxAvance > oProceso.Avance Then
                                                                oProceso.Avance = Convert.ToInt32(dxAvance)
                                                                updateProceso(oProceso)
                                                            End If
                                                        End If
                                                    End If
                                                Case Else
                                                    xmlTrxAux = New XmlDocument
                                                    xmlTrxAux.LoadXml(xmlTrx.DocumentElement.OuterXml)
                                                    retomarOtrasTRX(xmlTrxAux, xTrxRetomadas)
                                            End Select
                                        End If
                                    Else
                                        ' The first TRX dated after FechaInicial stops the third
                                        ' pass.
                                        ExisteAmort = False
                                    End If
                                End While

                                FePINDAmort = oPrestamoMig.FechaInicial
                                ExisteAmort = True
                                ' Fresh selection for the fourth pass, starting at the first
                                ' sorted TRX.
                                iterator = XNGP.Select(xExpresionNodes)
                                ' Fourth pass. It covers the whole sorted list, whatever the date,
                                ' and acts only on GIRO rows whose CANTICIPADA is "1". Every other
                                ' type is ignored here without going to retomarOtrasTRX. The loop
                                ' stops at the first TRX that has no FECHA attribute.
                                While iterator.MoveNext And ExisteAmort
                                    sNodoCargar = iterator.Current.OuterXml
                                    xmlTrx.LoadXml(sNodoCargar)
                                    If Not xmlTrx.DocumentElement.Attributes("FECHA") Is Nothing Then
                                        If Not xmlTrx.DocumentElement.Attributes("TIPO") Is Nothing Then
                                            Select Case xmlTrx.DocumentElement.Attributes("TIPO").Value
                                                Case "GIRO"
                                                    If Not xmlTrx.DocumentElement.Attributes("FECHA") Is Nothing AndAlso Not xmlTrx.DocumentElement.Attributes("CANTICIPADA") Is Nothing Then
                                                        ' Only advance disbursements are handled. Every
                                                        ' other CANTICIPADA value and every other TIPO is
                                                        ' ignored by this pass.
                                                        If xmlTrx.DocumentElement.Attributes("CANTICIPADA").Value = "1" Then
                                                            ' In ACTUALIZACION mode, when fechaMayor reports
                                                            ' this date against the dates already posted, the
                                                            ' rest of this loan's replay is abandoned: the later
                                                            ' passes and the monthly accruals are skipped and
                                                            ' control jumps to FinPrestamoAMIG. The switch to
                                                            ' CREACION only lasts until the next loan restores
                                                            ' sTimportacion from sTImportaAux.
                                                            If fechaMayor(XFecha, CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value)) AndAlso sTimportacion.Trim.ToUpper = "ACTUALIZACION" Then
                                                                sTimportacion = "CREACION"
                                                                bExistePrestamo = False
                                                                GoTo FinPrestamoAMIG
                                                            End If
                                                            'SE CREA LIBRANZA SIN GIRO ANTICIPADO SI LA TRANSACCION ES POSTERIOR A LA FECHA INICIAL
                                                            sXParametrosGiro = "<PARAMETROS><ATRIBUTO ID='FPG'>" + CStr(oPrestamoMig.FechaInicial) + _
                                                                "</ATRIBUTO><ATRIBUTO ID='VLR'>" + CStr(Math.Round(CDec(xmlTrx.DocumentElement.Attributes("Valor").Value), 0)) + "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO>" + _
                                                                "<ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>GIRO ANTICIPADO</ATRIBUTO><ATRIBUTO ID='SUBTIPO'>" + xmlTrx.DocumentElement.Attributes("SUBTIPO").Value + "</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"

                                                            ' The FPG written above is FechaInicial, not the TRX
                                                            ' date, and it is formatted with CStr in the current
                                                            ' culture rather than "yyyy/MM/dd". REF is fixed to
                                                            ' GIRO ANTICIPADO. The duplicate check below still
                                                            ' uses the TRX's own FECHA and CONSECUTIVO.
                                                            If Not xmlTrx.DocumentElement.Attributes("CONSECUTIVO") Is Nothing Then
                                                                sXParametrosGiro = sXParametrosGiro + "<ATRIBUTO ID='CONSECUTIVO'>" + xmlTrx.DocumentElement.Attributes("CONSECUTIVO").Value + "</ATRIBUTO>"
                                                            End If
                                                            If Not xmlTrx.DocumentElement.Attributes("CUENTA") Is Nothing Then
                                                                sXParametrosGiro = sXParametrosGiro + "<ATRIBUTO ID='CUENTA'>" + xmlTrx.DocumentElement.Attributes("CUENTA").Value + "</ATRIBUTO>"
                                                            End If
                                                            sXParametrosGiro = sXParametrosGiro + "</PARAMETROS>"
                                                            ' The duplicate check reads CONSECUTIVO without a
                                                            ' check when the date is already posted.
                                                            If Not fechaIgual(XFecha, CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value)) OrElse (fechaIgual(XFecha, CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value)) AndAlso XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + xmlTrx.DocumentElement.Attributes("CONSECUTIVO").Value.Trim + "']") Is Nothing) Then
                                                                oGestorpres = New GSQL(gsConexion)
                                                                Xtran_cx = oGestorpres.crearTransaccion(errorn, sResp)
                                                                If Xtran_cx Is Nothing Then
                                                                    oGestorpres.closeConnection()
                                                                    Return Nothing
                                                                End If
                                                                ' The last argument is True only for advance
                                                                ' disbursements.
                                                                xRetorno = CType(procesarReintegroTRX(OCPrestamo, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sXParametrosGiro, Xtran_cx, errorn, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, 0, True), XmlDocument)
                                                                If errorn = 0 Then
                                                                    Xtran_cx.Transaction.Commit()
                                                                Else
                                                                    oError.addError("Agregar giro " + xmlTrx.DocumentElement.Attributes("FECHA").Value + " " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar giro " + xmlTrx.DocumentElement.Attributes("FECHA").Value + " prestamo", xRetorno.OuterXml)
                                                                    Xtran_cx.Transaction.Rollback()
                                                                End If
                                                                XDocTrxCuota = prestamo_getTRXCuotaTrx(0, oPrestamoMig.IdPrestamo, Xtran_cx, True, True)
                                                                ' Adds the TRX date to XFecha, not the FechaInicial
                                                                ' used for FPG.
                                                                XFecha.Add(CDate(xmlTrx.DocumentElement.Attributes("FECHA").Value))
                                                                oGestorpres.closeConnection()
                                                            End If
                                                            If Not oProceso Is Nothing Then
                                                                oSecuencia += 1
                                                                dxAvance = ((oSecuencia * 100) / totalCreditos)
                                                                If dxAvance > oProceso.Avance Then
                                                                    oProceso.Avance = Convert.ToInt32(dxAvance)
                                                                    updateProceso(oProceso)
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                            End Select
                                        End If
                                    Else
                                        ExisteAmort = False
                                    End If
                                End While

                                ' Cleared before the monthly pass, so only postings made in that
                                ' pass count for it.
                                bPagoAFavor = False
                                If DFechaAmortizacionInicial <> oPrestamoMig.FechaInicial Then
                                    FePINDAmort = FePINDAmort.AddMonths(1)
                                End If
                                ' The monthly pass starts one month after FechaUltimoRegistro,
                                ' which is FechaInicial.
                                FePINDAmort = FechaUltimoRegistro.AddMonths(1)
                                ' Fifth pass, month by month from one month after FechaInicial up
                                ' to FechaActual. Each month first replays the window's PAGO rows,
                                ' GIRO rows with CANTICIPADA "0" and ADMIN rows. After that,
                                ' unless the loan is TERMINADO, it applies the credit balance and
                                ' runs the accrual for the window end.
                                While FePINDAmort <= FechaActual
                                    'FILTRAR NODOS TRX Y ORDENAR POR FECHA
                                    iterator = XNGP.Select(xExpresionNodes)
                                    ' Rebuilt every month from the date-sorted iterator, so the
                                    ' window below is visited in FECHA order. The second pass
                                    ' instead reads xPP in file order.
                                    Sxtrx = "<TRXS>"
                                    ' Rebuilt each month as a flat TRXS document.
                                    Xtrx = New XmlDocument
                                    ' inode is an Object, so OuterXML is resolved by late binding
                                    ' on each navigator node.
                                    For Each inode As Object In iterator
                                        Sxtrx = Sxtrx + inode.OuterXML
                                    Next
                                    Sxtrx = Sxtrx + "</TRXS>"
                                    Xtrx.LoadXml(Sxtrx)
                                    ' Same half-open window as in the second pass, but walked in
                                    ' sorted date order.
                                    For Each inode As XmlNode In Xtrx.SelectNodes("TRXS/TRX")
                                        If Not inode.Attributes("FECHA") Is Nothing Then
                                            If CDate(inode.Attributes("FECHA").Value) > FePINDAmort.AddMonths(-1) AndAlso _
                                                CDate(inode.Attributes("FECHA").Value) <= FePINDAmort Then
                                                If Not inode.Attributes("TIPO") Is Nothing Then
                                                    Select Case inode.Attributes("TIPO").Value
                                                        ' Within the window, PAGO, GIRO and ADMIN rows are
                                                        ' posted in sorted order before the month's balance
                                                        ' application and accrual.
                                                        Case "PAGO"
                                                            If Not inode.Attributes("FECHA") Is Nothing Then
                                                                ' VLR is rounded to whole units. AMR, MANUAL and
                                                                ' ARET take the TRX values or default to 1.
                                                                sXParamTRX_E1 = "<PARAMETROS><ATRIBUTO ID='FPG'>" + CDate(inode.Attributes("FECHA").Value).ToString("yyyy/MM/dd") + _
                                                                    "</ATRIBUTO><ATRIBUTO ID='VLR'>" + CStr(Math.Round(CDec(inode.Attributes("Valor").Value))) + "</ATRIBUTO><ATRIBUTO ID='REF'>" + inode.Attributes("REFERENCIA").Value + "</ATRIBUTO>"
                                                                If Not inode.Attributes("COMPROBANTE") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='COMPROBANTE'>" + inode.Attributes("COMPROBANTE").Value + "</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("HONORARIOS") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='HONORARIOS'>" + inode.Attributes("HONORARIOS").Value + "</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("FECHAAPL") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='FECHAAPL'>" + inode.Attributes("FECHAAPL").Value + "</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("AMR") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='AMR'>" + inode.Attributes("AMR").Value + "</ATRIBUTO><ATRIBUTO ID='AMRS'>" + inode.Attributes("AMR").Value + "</ATRIBUTO>"
                                                                Else
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("FECHAPROC") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='FECHAPROC'>" + inode.Attributes("FECHAPROC").Value + "</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("MANUAL") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='MANUAL'>" + inode.Attributes("MANUAL").Value + "</ATRIBUTO>"
                                                                Else
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("ORIGEN") Is Nothing Then
                                                                    ' ORIGEN applies to this payment only. The next
                                                                    ' payment without ORIGEN goes back to the initial
                                                                    ' account.
                                                                    isCuentaOrigen = inode.Attributes("ORIGEN").Value
                                                                Else
                                                                    isCuentaOrigen = sCuentaOrigenInicial
                                                                End If
                                                                If Not inode.Attributes("ARET") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='ARET'>" + inode.Attributes("ARET").Value + "</ATRIBUTO>"
                                                                Else
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='ARET'>1</ATRIBUTO>"
                                                                End If
                                                                sXParamTRX_E1 = sXParamTRX_E1 + getCuotaConceptos(inode)
                                                                sXParamTRX_E1 = sXParamTRX_E1 + "</PARAMETROS>"

                                                                ' Listed references and DESTINO CARTERA are posted.
                                                                ' Any other reference is not posted in this pass.
                                                                Select Case inode.Attributes("REFERENCIA").Value.ToUpper
                                                                    Case "ANTICIPADO", "ANTICIPADO GCG", "RETANQUEO", "DEBITO", _
                                                                        "SINIESTRO", "SINIESTROS", "TERCEROS", "VENTANILLA", "ABONO A CAPITAL", "ABONO CAPITAL", "OTRAS LIBRANZAS", "CONDONACION DE SALDOS", "CONDONACIÓN DE SALDOS", "", "APLICACIÓN DE EXCEDENTE", "APLICACION DE EXCEDENTE", "APLICACIÓN EXCEDENTE", "APLICACION EXCEDENTE", "APLICACIÓN PARCIAL DE INTERESES INICIALES", "APLICACION PARCIAL DE INTERESES INICIALES", "DACION EN PAGO", "TRASLADO SALDOS", "TRASLADO SALDOS RETANQUEO", "CANJE", "CANJE_F", "EFECTIVO", "TRANSFERENCIA", "PAC"
                                                                        ' Same re-post rule as the second pass: new date,
                                                                        ' unmatched COMPROBANTE, rounded amount mismatch, or
                                                                        ' COMPROBANTE blank or "0".
                                                                        If (Not fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) OrElse (fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) AndAlso XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("COMPROBANTE").Value.Trim + "']") Is Nothing)) OrElse _
                                                                            (fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) AndAlso Not XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("COMPROBANTE").Value.Trim + "']") Is Nothing AndAlso Math.Round(CDec(XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("COMPROBANTE").Value.Trim + "']").Attributes("Valor").Value)) <> Math.Round(CDec(inode.Attributes("Valor").Value))) OrElse _
                                                                            (inode.Attributes("COMPROBANTE").Value.Trim = "" Or inode.Attributes("COMPROBANTE").Value.Trim = "0") Then
                                                                            oGestorpres = New GSQL(gsConexion)
                                                                            Xtran_cx = oGestorpres.crearTransaccion(errorn, sResp)
                                                                            If Xtran_cx Is Nothing Then
                                                                                oGestorpres.closeConnection()
                                                                                Return Nothing
                                                                            End If
                                                                            bSaldoAFavor = False
                                                                            sNumCreditoPago = ""
                                                                            ' This pass posts the listed references with all
                                                                            ' four flags False.
                                                                            xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", sXParamTRX_E1, Xtran_cx, errorn, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bSaldoAFavor, False, False, False, False, sNumCreditoPago, "")
                                                                            If errorn = 0 Then
                                                                                Xtran_cx.Transaction.Commit()
                                                                            Else
                                                                                oError.addError("Agregar pago " + inode.Attributes("FECHA").Value + " " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar pago " + inode.Attributes("FECHA").Value + " prestamo", xRetorno.OuterXml)
                                                                                Xtran_cx.Transaction.Rollback()
                                                                            End If
                                                                            XDocTrxCuota = prestamo_getTRXCuotaTrx(0, oPrestamoMig.IdPrestamo, Xtran_cx, True, True)
                                                                            XFecha.Add(CDate(inode.Attributes("FECHA").Value))
                                                                            If bSaldoAFavor Then
                                                                                prestamo_updMaracarPagoAnt(bSaldoAFavor, CLng(sNumCreditoPago), errorn, sResp)
                                                                            End If
                                                                            oGestorpres.closeConnection()
                                                                        End If

                                                                    Case "DESTINO CARTERA"
                                                                        If (Not fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) OrElse (fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) AndAlso XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("COMPROBANTE").Value.Trim + "']") Is Nothing)) OrElse _
                                                                            (fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) AndAlso Not XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("COMPROBANTE").Value.Trim + "']") Is Nothing AndAlso Math.Round(CDec(XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("COMPROBANTE").Value.Trim + "']").Attributes("Valor").Value)) <> Math.Round(CDec(inode.Attributes("Valor").Value))) OrElse _
                                                                            (inode.Attributes("COMPROBANTE").Value.Trim = "" Or inode.Attributes("COMPROBANTE").Value.Trim = "0") Then
                                                                            oGestorpres = New GSQL(gsConexion)
                                                                            Xtran_cx = oGestorpres.crearTransaccion(errorn, sResp)
                                                                            If Xtran_cx Is Nothing Then
                                                                                oGestorpres.closeConnection()
                                                                                Return Nothing
                                                                            End If
                                                                            bSaldoAFavor = False
                                                                            sNumCreditoPago = ""
                                                                            xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", sXParamTRX_E1, Xtran_cx, errorn, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bSaldoAFavor, True, False, False, False, sNumCreditoPago, "")
                                                                            If errorn = 0 Then
                                                                                Xtran_cx.Transaction.Commit()
                                                                            Else
                                                                                oError.addError("Agregar pago " + inode.Attributes("FECHA").Value + " " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar pago " + inode.Attributes("FECHA").Value + " prestamo", xRetorno.OuterXml)
                                                                                Xtran_cx.Transaction.Rollback()
                                                                            End If
                                                                            XDocTrxCuota = prestamo_getTRXCuotaTrx(0, oPrestamoMig.IdPrestamo, Xtran_cx, True, True)
                                                                            XFecha.Add(CDate(inode.Attributes("FECHA").Value))
                                                                            If bSaldoAFavor Then
                                                                                prestamo_updMaracarPagoAnt(bSaldoAFavor, CLng(sNumCreditoPago), errorn, sResp)
                                                                            End If
                                                                            oGestorpres.closeConnection()
                                                                        End If
                                                                End Select
                                                                ' Set for every PAGO in the window, posted or not,
                                                                ' including references that match no Case.
                                                                bPagoAFavor = True
                                                                If Not oProceso Is Nothing Then
                                                                    oSecuencia += 1
                                                                    dxAvance = ((oSecuencia * 100) / totalCreditos)
                                                                    If dxAvance > oProceso.Avance Then
                                                                        oProceso.Avance = Convert.ToInt32(dxAvance)
                                                                        updateProceso(oProceso)
                                                                    End If
                                                                End If
                                                            End If

                                                        Case "GIRO"
                                                            If Not inode.Attributes("FECHA") Is Nothing AndAlso Not inode.Attributes("CANTICIPADA") Is Nothing Then
                                                                If inode.Attributes("CANTICIPADA").Value = "0" Then
                                                                    ' REF is fixed to GIRO here and in the closing
                                                                    ' window. The third pass sends the TRX's own
                                                                    ' REFERENCIA instead.
                                                                    sXParametrosGiro = "<PARAMETROS><ATRIBUTO ID='FPG'>" + CDate(inode.Attributes("FECHA").Value).ToString("yyyy/MM/dd") + _
                                                                        "</ATRIBUTO><ATRIBUTO ID='VLR'>" + CStr(Math.Round(CDec(inode.Attributes("Valor").Value), 0)) + "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO>" + _
                                                                        "<ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>GIRO</ATRIBUTO><ATRIBUTO ID='SUBTIPO'>" + inode.Attributes("SUBTIPO").Value + "</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"

                                                                    If Not inode.Attributes("CONSECUTIVO") Is Nothing Then
                                                                        sXParametrosGiro = sXParametrosGiro + "<ATRIBUTO ID='CONSECUTIVO'>" + inode.Attributes("CONSECUTIVO").Value + "</ATRIBUTO>"
                                                                    End If
                                                                    If Not inode.Attributes("CUENTA") Is Nothing Then
                                                                        sXParametrosGiro = sXParametrosGiro + "<ATRIBUTO ID='CUENTA'>" + inode.Attributes("CUENTA").Value + "</ATRIBUTO>"
                                                                    End If
                                                                    sXParametrosGiro = sXParametrosGiro + "</PARAMETROS>"

                                                                    ' Disbursements use CONSECUTIVO with the same rule
                                                                    ' as payments. They are re-posted when the date is
                                                                    ' new, when no journal row matches, when the rounded
                                                                    ' amounts differ, or when CONSECUTIVO is blank or
                                                                    ' "0".
                                                                    If (Not fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) OrElse (fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) AndAlso XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("CONSECUTIVO").Value.Trim + "']") Is Nothing)) OrElse _
                                                                        (fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) AndAlso Not XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("CONSECUTIVO").Value.Trim + "']") Is Nothing AndAlso Math.Round(CDec(XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("CONSECUTIVO").Value.Trim + "']").Attributes("Valor").Value)) <> Math.Round(CDec(inode.Attributes("Valor").Value))) OrElse _
                                                                        (inode.Attributes("CONSECUTIVO").Value.Trim = "" Or inode.Attributes("CONSECUTIVO").Value.Trim = "0") Then
                                                                        oGestorpres = New GSQL(gsConexion)
                                                                        Xtran_cx = oGestorpres.crearTransaccion(errorn, sResp)
                                                                        If Xtran_cx Is Nothing Then
                                                                            oGestorpres.closeConnection()
                                                                            Return Nothing
                                                                        End If
                                                                        ' An ordinary disbursement, with False as the last
                                                                        ' argument, as in the third pass.
                                                                        xRetorno = CType(procesarReintegroTRX(OCPrestamo, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sXParametrosGiro, Xtran_cx, errorn, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, 0, False), XmlDocument)
                                                                        If errorn = 0 Then
                                                                            Xtran_cx.Transaction.Commit()
                                                                        Else
                                                                            oError.addError("Agregar giro " + inode.Attributes("FECHA").Value + " " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar giro " + inode.Attributes("FECHA").Value + " prestamo", xRetorno.OuterXml)
                                                                            Xtran_cx.Transaction.Rollback()
                                                                        End If
                                                                        XDocTrxCuota = prestamo_getTRXCuotaTrx(0, oPrestamoMig.IdPrestamo, Xtran_cx, True, True)
                                                                        XFecha.Add(CDate(inode.Attributes("FECHA").Value))
                                                                        ' A posted disbursement also counts as a posting for
                                                                        ' the month.
                                                                        bPagoAFavor = True
                                                                        oGestorpres.closeConnection()
                                                                    End If
                                                                    If Not oProceso Is Nothing Then
                                                                        oSecuencia += 1
                                                                        dxAvance = ((oSecuencia * 100) / totalCreditos)
                                                                        If dxAvance > oProceso.Avance Then
                                                                            oProceso.Avance = Convert.ToInt32(dxAvance)
                                                                            updateProceso(oProceso)
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If

                                                        Case "ADMIN"
                                                            If Not inode.Attributes("FECHA") Is Nothing Then
                                                                sXParamTRX_Admin = "<PARAMETROS><ATRIBUTO ID='FPG'>" + CDate(inode.Attributes("FECHA").Value).ToString("yyyy/MM/dd") + _
                                                                  "</ATRIBUTO><ATRIBUTO ID='REF'>" + inode.Attributes("REFERENCIA").Value + "</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"

                                                                If Not inode.Attributes("CONSECUTIVO") Is Nothing Then
                                                                    sXParamTRX_Admin = sXParamTRX_Admin + "<ATRIBUTO ID='CONSECUTIVO'>" + inode.Attributes("CONSECUTIVO").Value + "</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("ESTADO") Is Nothing Then
                                                                    sXParamTRX_Admin = sXParamTRX_Admin + "<ATRIBUTO ID='ESTADO'>" + inode.Attributes("ESTADO").Value + "</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("SUBESTADO") Is Nothing Then
                                                                    sXParamTRX_Admin = sXParamTRX_Admin + "<ATRIBUTO ID='SUBESTADO'>" + inode.Attributes("SUBESTADO").Value + "</ATRIBUTO>"
                                                                End If
                                                                sXParamTRX_Admin = sXParamTRX_Admin + "</PARAMETROS>"

                                                                oGestorpres = New GSQL(gsConexion)
                                                                Xtran_cx = oGestorpres.crearTransaccion(errorn, sResp)
                                                                If Xtran_cx Is Nothing Then
                                                                    oGestorpres.closeConnection()
                                                                    Return Nothing
                                                                End If
                                                                xRetorno = CType(procesarCambioEstadoTRX(OCPrestamo, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sXParamTRX_Admin, Xtran_cx, errorn, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, ""), XmlDocument)
                                                                If errorn = 0 Then
                                                                    Xtran_cx.Transaction.Commit()
                                                                Else
                                                                    oError.addError("Agregar administrativo " + inode.Attributes("FECHA").Value + " " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar administrativo " + inode.Attributes("FECHA").Value + " prestamo", xRetorno.OuterXml)
                                                                    Xtran_cx.Transaction.Rollback()
                                                                End If
                                                                oGestorpres.closeConnection()
                                                                If Not oProceso Is Nothing Then
                                                                    oSecuencia += 1
                                                                    dxAvance = ((oSecuencia * 100) / totalCreditos)
                                                                    If dxAvance > oProceso.Avance Then
                                                                        oProceso.Avance = Convert.ToInt32(dxAvance)
                                                                        updateProceso(oProceso)
                                                                    End If
                                                                End If
                                                            End If

                                                        ' Other types in the window go to retomarOtrasTRX.
                                                        Case Else
                                                            xmlTrxAux = New XmlDocument
                                                            xmlTrxAux.LoadXml(inode.OuterXml)
                                                            retomarOtrasTRX(xmlTrxAux, xTrxRetomadas)
                                                    End Select
                                                End If
                                            End If
                                        End If
                                    Next

                                    'Se abona todo el pago a favor previo al ultimo
                                    oGestorpres = New GSQL(gsConexion)
                                    ' TERMINADO is tested on the in-memory loan object. That is
                                    ' the same instance handed to the replay calls as OCPrestamo.
                                    If Not oPrestamoMig.IdEstado.Trim.ToUpper = "TERMINADO" Then
                                        ' One transaction holds the month's balance application
                                        ' and accrual.
                                        Xtran_cx = oGestorpres.crearTransaccion(errorn, sResp)
                                        If Xtran_cx Is Nothing Then
                                            oGestorpres.closeConnection()
                                            Return Nothing
                                        End If
                                        ' SaldoAFavor is already zero here when the opening credit
                                        ' balance was posted before the first pass, so the same
                                        ' balance is not applied twice. The amount is rounded to 2
                                        ' decimals, and ARET is forced to 0 for this posting.
                                        sXParametrosCausos = "<PARAMETROS><ATRIBUTO ID='FPG'>" + FePINDAmort.ToString("yyyy/MM/dd") + _
                                                    "</ATRIBUTO><ATRIBUTO ID='VLR'>" + CStr(Math.Round(oPrestamoMig.PRSTMSSALDOS.SaldoAFavor, 2)) + "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO>" + _
                                                    "<ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>APLSALDOS</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO><ATRIBUTO ID='ARET'>0</ATRIBUTO></PARAMETROS>"
                                        bSaldoAFavor = False
                                        sNumCreditoPago = ""
                                        ' The eighth argument is True only for this APLSALDOS
                                        ' posting. The balance application and procesarCausarTrx
                                        ' share Xtran_cx, so they are committed or rolled back
                                        ' together. The accrual for FePINDAmort runs after every
                                        ' posting dated inside the month's window.
                                        procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", sXParametrosCausos, Xtran_cx, errorn, True, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bSaldoAFavor, False, False, False, False, sNumCreditoPago, "")
                                        ' procesarCausarTrx receives the window end as the accrual
                                        ' date and runs in the same transaction, after APLSALDOS.
                                        procesarCausarTrx(FePINDAmort, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", Xtran_cx, errorn, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen)
                                        If errorn = 0 Then
                                            Xtran_cx.Transaction.Commit()
                                        Else
                                            ' The APLSALDOS result is not assigned, so this entry
                                            ' attaches the xRetorno left by an earlier call.
                                            oError.addError("Agregar pago " + FePINDAmort.ToString("yyyy/MM/dd") + " " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar pago " + FePINDAmort.ToString("yyyy/MM/dd") + " prestamo", xRetorno.OuterXml)
                                            Xtran_cx.Transaction.Rollback()
                                        End If
                                        ' Runs after the commit or rollback, outside the
                                        ' transaction.
                                        If bSaldoAFavor Then
                                            prestamo_updMaracarPagoAnt(bSaldoAFavor, CLng(sNumCreditoPago), errorn, sResp)
                                        End If
                                        oGestorpres.closeConnection()
                                    End If
                                    'Lista de amortizaciones siguiente
                                    FePINDAmort = FePINDAmort.AddMonths(1)

                                    If Not iterator.MoveNext AndAlso bPagoAFavor Then
                                        Exit While
                                    End If
                                End While

                                ' When the monthly loop runs to its end, FePINDAmort is the first
                                ' month end past FechaActual. This single extra window covers the
                                ' rest of the cut-off month and can include dates after
                                ' FechaActual. For example, with FechaInicial on the 10th and a
                                ' cut-off on the 25th, the window runs from after the 10th of the
                                ' cut-off month to the 10th of the next month. No balance
                                ' application or accrual is run for it.
                                Sxtrx = "<TRXS>"
                                ' Every sorted TRX is copied into the document, and the window
                                ' test below picks the ones to post.
                                Xtrx = New XmlDocument
                                For Each inode As Object In iterator
                                    Sxtrx = Sxtrx + inode.OuterXML
                                Next
                                Sxtrx = Sxtrx + "</TRXS>"
                                Xtrx.LoadXml(Sxtrx)

                                For Each inode As XmlNode In Xtrx.SelectNodes("TRXS/TRX")
                                    If Not inode.Attributes("FECHA") Is Nothing Then
                                        ' FePINDAmort is the value the monthly loop left behind.
                                        ' If that loop exited early, this window is the month
                                        ' after the last one processed.
                                        If CDate(inode.Attributes("FECHA").Value) > FePINDAmort.AddMonths(-1) AndAlso _
                                            CDate(inode.Attributes("FECHA").Value) <= FePINDAmort Then
                                            If Not inode.Attributes("TIPO") Is Nothing Then
                                                Select Case inode.Attributes("TIPO").Value
                                                    Case "PAGO"
                                                        If Not inode.Attributes("FECHA") Is Nothing Then
                                                            ' Same re-post rule as in the monthly pass. It is
                                                            ' evaluated before a transaction is opened, so a
                                                            ' skipped payment costs no connection.
                                                            If (Not fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) OrElse (fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) AndAlso XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("COMPROBANTE").Value.Trim + "']") Is Nothing)) OrElse _
                                                                (fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) AndAlso Not XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("COMPROBANTE").Value.Trim + "']") Is Nothing AndAlso Math.Round(CDec(XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("COMPROBANTE").Value.Trim + "']").Attributes("Valor").Value)) <> Math.Round(CDec(inode.Attributes("Valor").Value))) OrElse _
                                                                (inode.Attributes("COMPROBANTE").Value.Trim = "" Or inode.Attributes("COMPROBANTE").Value.Trim = "0") Then
                                                                oGestorpres = New GSQL(gsConexion)
                                                                Xtran_cx = oGestorpres.crearTransaccion(errorn, sResp)
                                                                If Xtran_cx Is Nothing Then
                                                                    oGestorpres.closeConnection()
                                                                    Return Nothing
                                                                End If
                                                                ' The parameters are built only after the
                                                                ' transaction is open, so a failure to open it still
                                                                ' returns Nothing for the whole run.
                                                                sXParamTRX_E1 = "<PARAMETROS><ATRIBUTO ID='FPG'>" + CDate(inode.Attributes("FECHA").Value).ToString("yyyy/MM/dd") + _
                                                                    "</ATRIBUTO><ATRIBUTO ID='VLR'>" + CStr(Math.Round(CDec(inode.Attributes("Valor").Value), 0)) + "</ATRIBUTO><ATRIBUTO ID='REF'>" + inode.Attributes("REFERENCIA").Value + "</ATRIBUTO>"
                                                                If Not inode.Attributes("COMPROBANTE") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='COMPROBANTE'>" + inode.Attributes("COMPROBANTE").Value + "</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("HONORARIOS") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='HONORARIOS'>" + inode.Attributes("HONORARIOS").Value + "</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("FECHAAPL") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='FECHAAPL'>" + inode.Attributes("FECHAAPL").Value + "</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("FECHAPROC") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='FECHAPROC'>" + inode.Attributes("FECHAPROC").Value + "</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("AMR") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='AMR'>" + inode.Attributes("AMR").Value + "</ATRIBUTO><ATRIBUTO ID='AMRS'>" + inode.Attributes("AMR").Value + "</ATRIBUTO>"
                                                                Else
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("MANUAL") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='MANUAL'>" + inode.Attributes("MANUAL").Value + "</ATRIBUTO>"
                                                                Else
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("ORIGEN") Is Nothing Then
                                                                    isCuentaOrigen = inode.Attributes("ORIGEN").Value
                                                                Else
                                                                    isCuentaOrigen = sCuentaOrigenInicial
                                                                End If
                                                                If Not inode.Attributes("ARET") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='ARET'>" + inode.Attributes("ARET").Value + "</ATRIBUTO>"
                                                                Else
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='ARET'>1</ATRIBUTO>"
                                                                End If
                                                                sXParamTRX_E1 = sXParamTRX_E1 + getCuotaConceptos(inode)
                                                                sXParamTRX_E1 = sXParamTRX_E1 + "</PARAMETROS>"
                                                                ' In this closing window and in the tail pass, the
                                                                ' listed references call procesarPagoTrx with the
                                                                ' flags False, True, True, False after bSaldoAFavor.
                                                                ' The monthly pass uses all False and the third pass
                                                                ' uses False, False, False, True. DESTINO CARTERA
                                                                ' uses True, False, False, False in every pass. Each
                                                                ' pass depends on its own pattern.
                                                                Select Case inode.Attributes("REFERENCIA").Value.ToUpper
                                                                    Case "ANTICIPADO", "ANTICIPADO GCG", "RETANQUEO", "DEBITO", _
                                                                        "SINIESTRO", "SINIESTROS", "TERCEROS", "VENTANILLA", "ABONO A CAPITAL", "ABONO CAPITAL", "OTRAS LIBRANZAS", "CONDONACION DE SALDOS", "CONDONACIÓN DE SALDOS", "", "APLICACIÓN DE EXCEDENTE", "APLICACION DE EXCEDENTE", "APLICACIÓN EXCEDENTE", "APLICACION EXCEDENTE", "APLICACIÓN PARCIAL DE INTERESES INICIALES", "APLICACION PARCIAL DE INTERESES INICIALES", "DACION EN PAGO", "TRASLADO SALDOS", "TRASLADO SALDOS RETANQUEO", "CANJE", "CANJE_F", "EFECTIVO", "TRANSFERENCIA", "PAC"
                                                                        bSaldoAFavor = False
                                                                        sNumCreditoPago = ""
                                                                        ' The flag pattern here is False, True, True, False.
                                                                        xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", sXParamTRX_E1, Xtran_cx, errorn, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bSaldoAFavor, False, True, True, False, sNumCreditoPago, "")
                                                                    Case "DESTINO CARTERA"
                                                                        bSaldoAFavor = False
                                                                        sNumCreditoPago = ""
                                                                        xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", sXParamTRX_E1, Xtran_cx, errorn, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bSaldoAFavor, True, False, False, False, sNumCreditoPago, "")
                                                                End Select
                                                                ' When REFERENCIA matches neither Case, no posting
                                                                ' call runs, and the open transaction is still
                                                                ' committed or rolled back according to errorn as it
                                                                ' stands.
                                                                If errorn = 0 Then
                                                                    Xtran_cx.Transaction.Commit()
                                                                Else
                                                                    oError.addError("Agregar pago " + inode.Attributes("FECHA").Value + " " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar pago " + inode.Attributes("FECHA").Value + " prestamo", xRetorno.OuterXml)
                                                                    Xtran_cx.Transaction.Rollback()
                                                                End If
                                                                ' Payments in this window do not re-read
                                                                ' XDocTrxCuota or add to XFecha. Two payments on one
                                                                ' date here are therefore both checked against the
                                                                ' journal as it was before either of them.
                                                                If bSaldoAFavor Then
                                                                    prestamo_updMaracarPagoAnt(bSaldoAFavor, CLng(sNumCreditoPago), errorn, sResp)
                                                                End If
                                                                oGestorpres.closeConnection()
                                                            End If
                                                            If Not oProceso Is Nothing Then
                                                                oSecuencia += 1
                                                                dxAvance = ((oSecuencia * 100) / totalCreditos)
                                                                If dxAvance > oProceso.Avance Then
                                                                    oProceso.Avance = Convert.ToInt32(dxAvance)
                                                                    updateProceso(oProceso)
                                                                End If
                                                            End If
                                                        End If

                                                    Case "GIRO"
                                                        If Not inode.Attributes("FECHA") Is Nothing AndAlso Not inode.Attributes("CANTICIPADA") Is Nothing Then
                                                            If inode.Attributes("CANTICIPADA").Value = "0" Then
                                                                sXParametrosGiro = "<PARAMETROS><ATRIBUTO ID='FPG'>" + CDate(inode.Attributes("FECHA").Value).ToString("yyyy/MM/dd") + _
                                                                    "</ATRIBUTO><ATRIBUTO ID='VLR'>" + CStr(Math.Round(CDec(inode.Attributes("Valor").Value), 0)) + "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO>" + _
                                                                    "<ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>GIRO</ATRIBUTO><ATRIBUTO ID='SUBTIPO'>" + inode.Attributes("SUBTIPO").Value + "</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"

                                                                If Not inode.Attributes("CONSECUTIVO") Is Nothing Then
                                                                    sXParametrosGiro = sXParametrosGiro + "<ATRIBUTO ID='CONSECUTIVO'>" + inode.Attributes("CONSECUTIVO").Value + "</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("CUENTA") Is Nothing Then
                                                                    sXParametrosGiro = sXParametrosGiro + "<ATRIBUTO ID='CUENTA'>" + inode.Attributes("CUENTA").Value + "</ATRIBUTO>"
                                                                End If
                                                                sXParametrosGiro = sXParametrosGiro + "</PARAMETROS>"
                                                                If (Not fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) OrElse (fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) AndAlso XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("CONSECUTIVO").Value.Trim + "']") Is Nothing)) OrElse _
                                                                    (fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) AndAlso Not XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("CONSECUTIVO").Value.Trim + "']") Is Nothing AndAlso Math.Round(CDec(XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("CONSECUTIVO").Value.Trim + "']").Attributes("Valor").Value)) <> Math.Round(CDec(inode.Attributes("Valor").Value))) OrElse _
                                                                    (inode.Attributes("CONSECUTIVO").Value.Trim = "" Or inode.Attributes("CONSECUTIVO").Value.Trim = "0") Then
                                                                    oGestorpres = New GSQL(gsConexion)
                                                                    Xtran_cx = oGestorpres.crearTransaccion(errorn, sResp)
                                                                    If Xtran_cx Is Nothing Then
                                                                        oGestorpres.closeConnection()
                                                                        Return Nothing
                                                                    End If
                                                                    xRetorno = CType(procesarReintegroTRX(OCPrestamo, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sXParametrosGiro, Xtran_cx, errorn, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, 0, False), XmlDocument)
                                                                    If errorn = 0 Then
                                                                        Xtran_cx.Transaction.Commit()
                                                                    Else
                                                                        oError.addError("Agregar giro " + inode.Attributes("FECHA").Value + " " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar giro " + inode.Attributes("FECHA").Value + " prestamo", xRetorno.OuterXml)
                                                                        Xtran_cx.Transaction.Rollback()
                                                                    End If
                                                                    ' Disbursements in this window still re-read the
                                                                    ' journal and add their date to XFecha.
                                                                    XDocTrxCuota = prestamo_getTRXCuotaTrx(0, oPrestamoMig.IdPrestamo, Xtran_cx, True, True)
                                                                    XFecha.Add(CDate(inode.Attributes("FECHA").Value))
                                                                    bPagoAFavor = True
                                                                    oGestorpres.closeConnection()
                                                                End If
                                                                If Not oProceso Is Nothing Then
                                                                    oSecuencia += 1
                                                                    dxAvance = ((oSecuencia * 100) / totalCreditos)
                                                                    If dxAvance > oProceso.Avance Then
                                                                        oProceso.Avance = Convert.ToInt32(dxAvance)
                                                                        updateProceso(oProceso)
                                                                    End If
                                                                End If
                                                            End If
                                                        End If

                                                    ' ADMIN rows in this closing window are not posted.
                                                    ' Like any other type, they go to retomarOtrasTRX.
                                                    Case Else
                                                        xmlTrxAux = New XmlDocument
                                                        xmlTrxAux.LoadXml(inode.OuterXml)
                                                        retomarOtrasTRX(xmlTrxAux, xTrxRetomadas)
                                                End Select
                                            End If
                                        End If
                                    End If
                                Next

                                ' A fresh selection, so the tail pass walks every sorted TRX from
                                ' the start.
                                iterator = XNGP.Select(xExpresionNodes)
                                Sxtrx = "<TRXS>"
                                Xtrx = New XmlDocument
                                For Each inode As Object In iterator
                                    Sxtrx = Sxtrx + inode.OuterXML
                                Next
                                Sxtrx = Sxtrx + "</TRXS>"
                                Xtrx.LoadXml(Sxtrx)
                                For Each inode As XmlNode In Xtrx.SelectNodes("TRXS/TRX")
                                    ' With FechaActual on the 25th and FePINDAmort on the 10th of
                                    ' the next month, a TRX on the 5th of that month fails the
                                    ' second test and belongs to the closing window, while one on
                                    ' the 12th is taken here.
                                    If Not inode.Attributes("FECHA") Is Nothing Then
                                        ' Tail pass: TRX dated after both FechaActual and the last
                                        ' window end. Only PAGO is posted here. GIRO, ADMIN and
                                        ' any other type go to retomarOtrasTRX.
                                        If CDate(inode.Attributes("FECHA").Value) > FechaActual And CDate(inode.Attributes("FECHA").Value) > FePINDAmort Then
                                            If Not inode.Attributes("TIPO") Is Nothing Then
                                                Select Case inode.Attributes("TIPO").Value
                                                    Case "PAGO"
                                                        If Not inode.Attributes("FECHA") Is Nothing Then
                                                            ' Checked before the transaction opens. As in the
                                                            ' closing window, a posting here updates neither
                                                            ' XFecha nor XDocTrxCuota.
                                                            If (Not fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) OrElse (fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) AndAlso XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("COMPROBANTE").Value.Trim + "']") Is Nothing)) OrElse _
                                                                (fechaIgual(XFecha, CDate(inode.Attributes("FECHA").Value)) AndAlso Not XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("COMPROBANTE").Value.Trim + "']") Is Nothing AndAlso Math.Round(CDec(XDocTrxCuota.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" + inode.Attributes("COMPROBANTE").Value.Trim + "']").Attributes("Valor").Value)) <> Math.Round(CDec(inode.Attributes("Valor").Value))) OrElse _
                                                                (inode.Attributes("COMPROBANTE").Value.Trim = "" Or inode.Attributes("COMPROBANTE").Value.Trim = "0") Then
                                                                oGestorpres = New GSQL(gsConexion)
                                                                Xtran_cx = oGestorpres.crearTransaccion(errorn, sResp)
                                                                If Xtran_cx Is Nothing Then
                                                                    oGestorpres.closeConnection()
                                                                    Return Nothing
                                                                End If
                                                                sXParamTRX_E1 = "<PARAMETROS><ATRIBUTO ID='FPG'>" + CDate(inode.Attributes("FECHA").Value).ToString("yyyy/MM/dd") + _
                                                                    "</ATRIBUTO><ATRIBUTO ID='VLR'>" + CStr(Math.Round(CDec(inode.Attributes("Valor").Value), 0)) + "</ATRIBUTO><ATRIBUTO ID='REF'>" + inode.Attributes("REFERENCIA").Value + "</ATRIBUTO>"
                                                                If Not inode.Attributes("COMPROBANTE") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='COMPROBANTE'>" + inode.Attributes("COMPROBANTE").Value + "</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("HONORARIOS") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='HONORARIOS'>" + inode.Attributes("HONORARIOS").Value + "</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("FECHAAPL") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='FECHAAPL'>" + inode.Attributes("FECHAAPL").Value + "</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("FECHAPROC") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='FECHAPROC'>" + inode.Attributes("FECHAPROC").Value + "</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("AMR") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='AMR'>" + inode.Attributes("AMR").Value + "</ATRIBUTO><ATRIBUTO ID='AMRS'>" + inode.Attributes("AMR").Value + "</ATRIBUTO>"
                                                                Else
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("MANUAL") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='MANUAL'>" + inode.Attributes("MANUAL").Value + "</ATRIBUTO>"
                                                                Else
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"
                                                                End If
                                                                If Not inode.Attributes("ORIGEN") Is Nothing Then
                                                                    isCuentaOrigen = inode.Attributes("ORIGEN").Value
                                                                Else
                                                                    isCuentaOrigen = sCuentaOrigenInicial
                                                                End If
                                                                If Not inode.Attributes("ARET") Is Nothing Then
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='ARET'>" + inode.Attributes("ARET").Value + "</ATRIBUTO>"
                                                                Else
                                                                    sXParamTRX_E1 = sXParamTRX_E1 + "<ATRIBUTO ID='ARET'>1</ATRIBUTO>"
                                                                End If
                                                                sXParamTRX_E1 = sXParamTRX_E1 + getCuotaConceptos(inode)
                                                                sXParamTRX_E1 = sXParamTRX_E1 + "</PARAMETROS>"
                                                                Select Case inode.Attributes("REFERENCIA").Value.ToUpper
                                                                    Case "ANTICIPADO", "ANTICIPADO GCG", "RETANQUEO", "DEBITO", _
                                                                        "SINIESTRO", "SINIESTROS", "TERCEROS", "VENTANILLA", "ABONO A CAPITAL", "ABONO CAPITAL", "OTRAS LIBRANZAS", "CONDONACION DE SALDOS", "CONDONACIÓN DE SALDOS", "", "APLICACIÓN DE EXCEDENTE", "APLICACION DE EXCEDENTE", "APLICACIÓN EXCEDENTE", "APLICACION EXCEDENTE", "APLICACIÓN PARCIAL DE INTERESES INICIALES", "APLICACION PARCIAL DE INTERESES INICIALES", "DACION EN PAGO", "TRASLADO SALDOS", "TRASLADO SALDOS RETANQUEO", "CANJE", "CANJE_F", "EFECTIVO", "TRANSFERENCIA", "PAC"
                                                                        bSaldoAFavor = False
                                                                        sNumCreditoPago = ""
                                                                        ' Same flag pattern as in the closing window.
                                                                        xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", sXParamTRX_E1, Xtran_cx, errorn, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bSaldoAFavor, False, True, True, False, sNumCreditoPago, "")
                                                                    Case "DESTINO CARTERA"
                                                                        bSaldoAFavor = False
                                                                        sNumCreditoPago = ""
                                                                        xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", sXParamTRX_E1, Xtran_cx, errorn, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bSaldoAFavor, True, False, False, False, sNumCreditoPago, "")
                                                                End Select
                                                                If errorn = 0 Then
                                                                    Xtran_cx.Transaction.Commit()
                                                                Else
                                                                    oError.addError("Agregar pago " + inode.Attributes("FECHA").Value + " " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " al agregar pago " + inode.Attributes("FECHA").Value + " prestamo", xRetorno.OuterXml)
                                                                    Xtran_cx.Transaction.Rollback()
                                                                End If
                                                                If bSaldoAFavor Then
                                                                    prestamo_updMaracarPagoAnt(bSaldoAFavor, CLng(sNumCreditoPago), errorn, sResp)
                                                                End If
                                                                oGestorpres.closeConnection()
                                                            End If
                                                            If Not oProceso Is Nothing Then
                                                                oSecuencia += 1
                                                                dxAvance = ((oSecuencia * 100) / totalCreditos)
                                                                If dxAvance > oProceso.Avance Then
                                                                    oProceso.Avance = Convert.ToInt32(dxAvance)
                                                                    updateProceso(oProceso)
                                                                End If
                                                            End If
                                                        End If
                                                    ' GIRO, ADMIN and other types after the cut-off are
                                                    ' not posted. They go to retomarOtrasTRX.
                                                    Case Else
                                                        xmlTrxAux = New XmlDocument
                                                        xmlTrxAux.LoadXml(inode.OuterXml)
                                                        retomarOtrasTRX(xmlTrxAux, xTrxRetomadas)
                                                End Select
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
' Reached at the end of normal processing and by GoTo from the advance-file skips and the fourth
' pass. errorn here is the code of the last operation. The per-loan state is cleared below for the
' next loan.
FinPrestamoAMIG:
                        ' Adds this loan's final code to the running sum, whether or not the loan
                        ' was replayed.
                        numCreditoActual = CInt(numCreditoActual + errorn)
                        ' A failure in whichever step ran last, such as a rolled-back posting or
                        ' the reload, marks the whole loan as failed in sErrores.
                        If Not errorn = 0 Then
                            oError.addError("Pagos " + CStr(oPrestamoMig.Ctivo), "Error:" + CStr(errorn) + " pagos ", "")
                            sErrores = sErrores + "Pagos prestamo " + CStr(oPrestamoMig.Ctivo) + " no registrados , "
                            Trace.we7Trace.GetInstance.escribir(1, "Error en Libranza " + CStr(oPrestamoMig.Ctivo), "Entro")
                        ElseIf errorn = 0 Then
                            ' With errorn at 0, a Nothing loan means the reload found nothing, and
                            ' the error names the loan by sIdCreditoActual.
                            If Not oPrestamoMig Is Nothing Then
                                Trace.we7Trace.GetInstance.escribir(1, "Cargada Libranza " + CStr(oPrestamoMig.Ctivo), "Entro")
                            Else
                                oError.addError("Agregar pagos prestamo " + sIdCreditoActual, "Prestamo " + sIdCreditoActual + " no existe en BD", "")
                                Trace.we7Trace.GetInstance.escribir(1, "Credito " + sIdCreditoActual + "No existe en BD", "Entro")
                                sErrores = sErrores + "Credito " + sIdCreditoActual + "No existe en BD, "
                            End If
                        End If
                        sIdCreditoActual = ""
                        sXRes = ""
                        AmortRevivir = ""
                        ' The next loan's creation branch tests errorn, so a code left here would
                        ' skip it unless a delete in between set errorn again.
                        errorn = 0
                    End If
                Catch ex As Exception
                    ' Loans that fail before CTIVO is read leave sXRes empty and are not recorded
                    ' here.
                    If sXRes <> "" Then
                        sErrores = sErrores + "Error prestamo" + sIdCreditoActual + ", "
                        Dim xError2 As String = "Cargado Prestamo " + sIdCreditoActual + " " + ex.Message
                        oError.addError("Cargue prestamo " + sIdCreditoActual, xError2, "")
                        Trace.we7Trace.GetInstance.escribir(1, xError2, "Entro")
                        sXRes = ""
                        ' The running sum restarts after a caught failure.
                        numCreditoActual = 0
                    End If
                End Try
            Next
            ' Progress is forced to 100 once every loan has been visited.
            If Not oProceso Is Nothing Then
                dxAvance = 100
                If dxAvance > oProceso.Avance Then
                    oProceso.Avance = Convert.ToInt32(dxAvance)
                    updateProceso(oProceso)
                End If
            End If
        Catch ex As Exception
            ' Returns before the error log file is written, so entries collected in oError up to
            ' this point are not saved. Only this result carries a DESCRIPCION element.
            Dim xError As String = "Cargada Prestamo " + sIdCreditoActual + " " + ex.Message
            oError.addError("Cargue prestamo " + sIdCreditoActual, xError, "")
            Trace.we7Trace.GetInstance.escribir(1, xError, "Entro")
            ' SecurityElement.Escape replaces XML special characters in the message so it can go
            ' inside ERROR. DESCRIPCION is a fixed value.
            xmlResult.LoadXml("<RESPUESTA><ERROR>La migración presentó errores vuelva a reprocesar" + System.Security.SecurityElement.Escape(ex.Message) + "</ERROR><DESCRIPCION>10004</DESCRIPCION></RESPUESTA>")
            Return xmlResult
        End Try

        ' The error log is saved only when there are errors and oProceso was given. The file is
        ' named after IdProceso, and its directory is created first.
        If Not oError.isEmpty Then
            ' The output directory under aoStorage.PathBase is created whenever errors exist, even
            ' when no oProceso is given and no file is written.
            If Not System.IO.Directory.Exists(aoStorage.PathBase + "/MIGRACION/Output") Then
                System.IO.Directory.CreateDirectory(aoStorage.PathBase + "/MIGRACION/Output")
            End If
            If Not oProceso Is Nothing Then
                ' Save receives the file path, the count of processed TRX, the TRX total, and the
                ' start and end times as yyyy-MM-dd HH:mm:ss. Its return value is stored in
                ' ErrDesc.
                oProceso.ErrDesc = oError.Save(aoStorage.PathBase + "/MIGRACION/Output/" + oProceso.IdProceso + ".xml", CStr(oSecuencia), CStr(totalCreditos), oProceso.FechaInicio.ToString("yyyy-MM-dd HH:mm:ss"), Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            End If
        End If
        ' ERROR is 0 only when no loan-level summary was added to sErrores. Failures of individual
        ' postings go to the log file but not into this text.
        If sErrores = "" Then
            xmlResult.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            ' sErrores is placed into the element as it is, without escaping.
            xmlResult.LoadXml("<RESPUESTA><ERROR>" + sErrores + "</ERROR></RESPUESTA>")
        End If
        ' Sets the function result by name, and execution then reaches End Function, which returns
        ' it.
        prestamo_AddMGRv1 = xmlResult

    End Function

End Class
