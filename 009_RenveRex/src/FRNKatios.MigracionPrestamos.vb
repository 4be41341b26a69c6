' Migrates a batch of loans described in XML into the loan store, one PRESTAMO at a time. Each
' loan is deleted and recreated, updated, or created from its ENCABEZADO and SALDOS, then receives
' its charges, policy intervals and product concepts, and then has its TRX history replayed.
' prestamo_AddMGR does this by calling other FRNKatios members, and most writes run in their own
' GSQL transaction, committed or rolled back on the lFila status the callee leaves. The replay
' walks the loan's date-sorted TRX in seven passes, in order: DESTINO CARTERA payments up to the
' loan's start, the same month by month up to a cut-off, every TRX up to the start, advance
' disbursements, every TRX month by month with balance and causation postings, the window after
' the cut-off, and anything later. A failing loan is recorded in oIError and sHerror and the batch
' moves on, while progress goes to oProceso as a share of all TRX in the file.
Imports System.Xml
Imports System.Data.SqlClient
Imports System.IO
Imports PrisaDex
Imports ElraZo
Imports System.Math

Partial Public Class FRNKatios

    ''' <summary>
    ''' Returns a RESPUESTA document whose ERROR is 0 when no loan added to sHerror, or the
    ''' concatenated sHerror messages otherwise. A failure outside the per-loan handler instead
    ''' returns an ERROR text with DESCRIPCION 10004. A failed crearTransaccion returns Nothing and
    ''' abandons the rest of the batch. With bServicio True, xMigracion names a file read through
    ''' aoStorage; with False it is the XML text itself. bAplicaTRX gates the TRX replay, a
    ''' non-Nothing isFechaCorte replaces the current date as the replay cut-off, and oProceso, when
    ''' given, receives progress updates and the error file description.
    ''' </summary>
    Public Function prestamo_AddMGR(ByVal xMigracion As String, ByVal bAplicaTRX As Boolean, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String, ByRef oProceso As ProcesosEA, Optional ByVal isFechaCorte As String = Nothing, Optional ByVal bServicio As Boolean = True) As XmlDocument
        Trace.we7Trace.GetInstance.escribir(1, "Empezo migracion Prestamos", "Entro")
        ' lFila is the status code passed to nearly every callee below and tested after each call;
        ' 0 is treated as success and any other value is reported and, inside a transaction, leads
        ' to rollback. cantidadTRXS is the divisor for every progress update.
        Dim oXML As New XmlDocument(), oXMLC As New XmlDocument(), lFila As Long, cantidadTRXS As Integer
        Dim oXLocal As XmlDocument, xLibranzas As XmlDocument, xCartera As XmlDocument
        Dim ocargos As PrestamosCargos, oIError As New IError
        Dim oOPrstmsCargoIntervalo As PrstmsCargoIntervalo
        'Variables TRX
        Dim XnavConc As Xml.XPath.XPathNavigator
        Dim XIterConc As Xml.XPath.XPathNodeIterator, nodExpConc As Xml.XPath.XPathExpression, NodoOrdenConc As Xml.XPath.XPathExpression
        Dim pGSQL As GSQL, sr As IO.StringReader, xpathDoc As Xml.XPath.XPathDocument
        ' FeChactual holds the computed progress percentage as a Decimal, sHerror accumulates the
        ' short failure texts returned to the caller, and sErrorTrx receives the message text from
        ' each crearTransaccion call.
        Dim co As SqlClient.SqlParameter, FeChactual As Decimal, sHerror As String, sErrorTrx As String, NArchivo As String
        Dim sDescripcion As String = ""
        Dim sIdtrx_scoe As String, sNombre As String, sDescripcion2 As String
        Dim oGDatos As Globales
        oGDatos = Globales.GetInstance()

        Dim xmlPrestamos As New XmlDocument
        ' ConceptosBorrar gathers the charges of the loan being created, the CARGOS entries plus
        ' the default POLIZA charge, so that all of them can be inserted in a single transaction.
        Dim ConceptosBorrar As List(Of PrestamosCargos)
        Dim oxAttr As XmlAttribute, oxNodo As XmlNode
        Dim xCopia As XmlDocument, xTrxs As XmlDocument, xDocC As XmlDocument, xDatosBase2 As XmlDocument
        Dim xRetorno As New XmlDocument
        co = New SqlClient.SqlParameter
        ConceptosBorrar = New List(Of PrestamosCargos)
        ocargos = New PrestamosCargos
        sHerror = ""
        Dim sTxtCadena As String = "<TRXS>"
        xTrxs = New XmlDocument
        ' oArrayCTRX is handed to retomarOtrasTRX for every TRX whose TIPO none of the passes
        ' handles. It is created once for the whole batch and never cleared here, so whatever that
        ' call stores carries over from one loan to the next.
        Dim oArrayCTRX As New Dictionary(Of String, Boolean)
        xDatosBase2 = New XmlDocument
        ' tipoProceso is the mode of the loan in progress and is overwritten by the FORZAR,
        ' ACTUALIZACION and advance-GIRO branches. tipoProcesoLocal keeps the file-level mode so
        ' that each loan starts again from it.
        Dim tipoProceso As String = "CREACION", tipoProcesoLocal As String  'Indica el tipo de proceso CREACION/ACTUALIZACION
        tipoProcesoLocal = tipoProceso
        ' SincronizarFC adds up lFila values from charge insertions and from each loan's final
        ' status. The per-loan Catch resets it to 0 in one of its branches.
        Dim SincronizarFC As Integer = 0
        Dim sRevisarTActivos As String = ""
        ' nTrasaccionActual counts the TRX handled by the replay passes. It is the numerator of
        ' every progress percentage and is also written into the error file next to cantidadTRXS.
        Dim nTrasaccionActual As Decimal = 0
        ' fechasAplicadas lists the dates of TRX already posted for the current loan. Together
        ' with the journal in oXLocal it decides whether a later TRX on the same date is posted
        ' again.
        Dim fechasAplicadas As New List(Of DateTime)
        Dim ArchivoLibranzas As String, ArchivoLibranzas2 As String
        ' Two optional local XML files are read if present. The first is loaded into xCartera. The
        ' second is loaded into xLibranzas, which restricts which loans are processed and also
        ' forces the cut-off date used by the replay.
        ArchivoLibranzas = "C://Desarrollo/BD/xLibranasAdelanto.xml"
        ArchivoLibranzas2 = "C://Desarrollo/BD/xLibranzasEspecificas.xml"
        Dim bCargar As Boolean = True
        Dim ctivo As String = ""
        xCopia = New XmlDocument
        ' bExisteSaldoAFavor and sIdPrestamoAplicarAnticipado are reset before every payment call
        ' and read after it. When the call leaves bExisteSaldoAFavor True,
        ' prestamo_updMaracarPagoAnt is invoked with the id converted by CLng.
        Dim bExisteSaldoAFavor As Boolean = False
        Dim sIdPrestamoAplicarAnticipado As String = ""
        ' sTipoPagoAPlicarSdoFavor stays "-1" unless /PRESTAMOS/@CuentaSaldoFavor is present. Any
        ' other value replaces the origin account for the ordinary payments posted in the third
        ' replay pass.
        Dim sTipoPagoAPlicarSdoFavor As String = "-1"

        Dim giroAnt As Boolean, sCtivo As String
        Dim dFechaInicialLocal As DateTime
        Dim querys1 As String, Answer As String, sConceptos As String
        Dim xConceptosLocal As XmlDocument, oPrestamoConceptos As XmlNode
        Dim oPrestamosLocal As XmlDocument, oXPrestamoC As XmlDocument, xPrestamosConceptosLocal As XmlDocument
        Dim bpasapaga As Boolean, bExisteCartera As Boolean, bEncontrado As Boolean
        Dim dfechahoy As DateTime, dfechafinanticipadas As DateTime, dfechaFinohasta As DateTime, dFechaGiro As DateTime
        Dim consee As Integer, dFechaProceso As DateTime, dFechaBase As DateTime
        Dim sTrx As String, nOdoXmlPre As XmlDocument, iCont As Integer
        ' sCuentaOrigenInicial keeps the caller's account because isCuentaOrigen is reassigned by
        ' ORIGEN attributes and by CuentaSaldoFavor. It is copied back at the start of each loan
        ' and for each payment TRX without ORIGEN.
        Dim sCuentaOrigenInicial As String = isCuentaOrigen

        Try
            ' The two input paths differ only in where the XML comes from: a stored file for the
            ' service, or the xMigracion text for direct calls. Both then count the TRX and read
            ' TIMPORTACION the same way.
            If bServicio Then
                ' existeFisico must confirm the file before getXML reads it. NArchivo is passed to
                ' both calls.
                If aoStorage.existeFisico(xMigracion, NArchivo) Then
                    'Se lee el archivo de migracion
                    xmlPrestamos = aoStorage.getXML(xMigracion, NArchivo)
                    ' Progress is measured against the number of TRX across every loan in the
                    ' file, not per loan. Both input paths take this count.
                    cantidadTRXS = xmlPrestamos.SelectNodes("/PRESTAMOS/PRESTAMO/TRXS/TRX").Count

                    ' TIMPORTACION on the root sets the mode for every loan. Without it the mode
                    ' stays CREACION. The comparisons below ignore case and surrounding spaces,
                    ' and a value other than FORZAR, ACTUALIZACION or CREACION skips both creation
                    ' and update, so the loan only goes through the reload and replay steps.
                    If xmlPrestamos.SelectSingleNode("/PRESTAMOS") IsNot Nothing Then
                        If xmlPrestamos.SelectSingleNode("/PRESTAMOS").Attributes("TIMPORTACION") IsNot Nothing Then
                            tipoProceso = xmlPrestamos.SelectSingleNode("/PRESTAMOS").Attributes("TIMPORTACION").Value
                            tipoProcesoLocal = tipoProceso
                        End If
                    End If
                Else
                    ' This exception is caught by the outer handler, which returns the error
                    ' response with DESCRIPCION 10004; no loan is processed.
                    Throw New Exception("No existe XML")
                End If
            Else
                ' Malformed XML raises an XmlException here, which the outer handler turns into
                ' the 10004 error response.
                xmlPrestamos.LoadXml(xMigracion)
                cantidadTRXS = xmlPrestamos.SelectNodes("/PRESTAMOS/PRESTAMO/TRXS/TRX").Count
                If xmlPrestamos.SelectSingleNode("/PRESTAMOS") IsNot Nothing Then
                    If xmlPrestamos.SelectSingleNode("/PRESTAMOS").Attributes("TIMPORTACION") IsNot Nothing Then
                        tipoProceso = xmlPrestamos.SelectSingleNode("/PRESTAMOS").Attributes("TIMPORTACION").Value
                        tipoProcesoLocal = tipoProceso
                    End If
                End If
            End If

            ' CuentaSaldoFavor is read once for the whole file and applies to every loan.
            If xmlPrestamos.SelectSingleNode("/PRESTAMOS/@CuentaSaldoFavor") IsNot Nothing Then
                sTipoPagoAPlicarSdoFavor = xmlPrestamos.SelectSingleNode("/PRESTAMOS/@CuentaSaldoFavor").InnerText
            End If
            sCtivo = ""
            giroAnt = False

            If File.Exists(ArchivoLibranzas) Then
                xCartera = New XmlDocument
                xCartera.Load(ArchivoLibranzas)
            End If

            ' When the restriction file exists, xLibranzas stays non-Nothing for the whole batch.
            ' That turns on both the CTIVO filter and the forced cut-off date further down.
            If File.Exists(ArchivoLibranzas2) Then
                xLibranzas = New XmlDocument
                xLibranzas.Load(ArchivoLibranzas2)
            End If

            'Ciclo para procesar cada prestamo
            For Each nodo As XmlNode In xmlPrestamos.SelectNodes("/PRESTAMOS/PRESTAMO")
                ' Each loan has its own Try, so an exception in one loan, including a bad number
                ' or date conversion or a missing attribute, is recorded and the loop continues
                ' with the next PRESTAMO.
                Try
                    ' bCargar and ctivo are cleared for each loan so the filter decision and the
                    ' raw CTIVO used by the Catch never come from the previous loan.
                    bCargar = False
                    ctivo = ""

                    ' ctivo keeps the raw CTIVO text. The restriction filter compares it, and the
                    ' Catch reports it when the loan failed before sCtivo was set.
                    If nodo.SelectSingleNode("ENCABEZADO") IsNot Nothing Then
                        If nodo.SelectSingleNode("ENCABEZADO/CTIVO") IsNot Nothing Then
                            ctivo = nodo.SelectSingleNode("ENCABEZADO/CTIVO").InnerText
                        End If
                    End If
                    ' With the restriction file loaded, a loan is processed only if some
                    ' CREDITOS/CREDITO element's trimmed text equals its trimmed CTIVO. Without
                    ' the file every loan is processed. For example, a list holding 500 admits a
                    ' loan whose CTIVO is " 500 " and skips 501. A blank CTIVO passes only if the
                    ' list has an empty CREDITO.
                    If xLibranzas IsNot Nothing Then
                        If ctivo.Trim() = "" Then
                            bCargar = False
                        End If
                        If Not bCargar Then
                            For Each rxLib As XmlNode In xLibranzas.SelectNodes("CREDITOS/CREDITO")
                                If rxLib.InnerText.Trim() = ctivo.Trim() Then
                                    bCargar = True
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        bCargar = True
                    End If

                    If bCargar Then
                        ' Restoring tipoProceso and isCuentaOrigen here is needed because the
                        ' branches below and the payment passes overwrite both. Without it, one
                        ' loan's mode or origin account would leak into the next.
                        tipoProceso = tipoProcesoLocal
                        isCuentaOrigen = sCuentaOrigenInicial
                        ' A fresh PRSTSM is built for every loan. valorSaldoFavorAnt and
                        ' saldosLibranza start at 0 and False, and only the update path or a
                        ' SALDOAFAVOR value changes them.
                        Dim oPrstms As New PRSTSM(loParametros)
                        Dim saldosLibranza As Boolean = False
                        Dim valorSaldoFavorAnt As Decimal = 0
                        Dim sIDPrestamo As String = String.Empty
                        Dim txtCtivoSaldoFavorAnt As String = String.Empty
                        fechasAplicadas = Nothing
                        ' A new list per loan means duplicate detection by date never matches
                        ' dates posted for another loan.
                        fechasAplicadas = New List(Of DateTime)

                        If nodo.SelectSingleNode("ENCABEZADO") IsNot Nothing Then
                            If nodo.SelectSingleNode("ENCABEZADO/CTIVO") IsNot Nothing Then
                                ' CTIVO goes through CDec, so sCtivo is its normalized numeric
                                ' text; for example "00123" becomes "123". A non-numeric CTIVO
                                ' raises here, and the Catch then reports the raw ctivo because
                                ' sCtivo is still empty.
                                oPrstms.Ctivo = CDec(nodo.SelectSingleNode("ENCABEZADO/CTIVO").InnerText)
                                sCtivo = CStr(oPrstms.Ctivo)
                                txtCtivoSaldoFavorAnt = sCtivo
                            End If
                        End If

                        ' Dic 27 2013 se agrega que cuando un proyecto se envia como forzar se 
                        ' debe verificar si el prestamo se cargo correctamente, de lo contrario se debe
                        ' crear desde el principio ya que se esta controlando por el mecanismo que pueda
                        ' haber inconsitencias en el prestamo, por ejemplo, al cargar varias veces un prestamo
                        ' en una carga normal, siempre da prestamo ya cargado y no deja continuar, por esto y para
                        ' evitar errores si llega como forza se debe borrar el prestamo y crearlo de cero.
                        If tipoProceso.ToUpper().Trim() = "FORZAR" Then
                            ' deletePrstms receives the loan's DESCRIPCION when running as a
                            ' service, sCtivo on the direct path, and an empty text when
                            ' DESCRIPCION is absent.
                            If nodo IsNot Nothing AndAlso nodo.SelectSingleNode("ENCABEZADO/DESCRIPCION") IsNot Nothing Then
                                If bServicio Then
                                    deletePrstms(sCtivo, nodo.SelectSingleNode("ENCABEZADO/DESCRIPCION").InnerText)
                                Else
                                    deletePrstms(sCtivo, sCtivo)
                                End If
                            Else
                                deletePrstms(sCtivo, "")
                            End If
                            If lFila = -707070707 Then lFila = 0

                            ' After the deletion the loan continues down the creation branch as if
                            ' it had never existed.
                            tipoProceso = "CREACION"

                        ElseIf tipoProceso.ToUpper().Trim() = "ACTUALIZACION" Then
                            'Validar que existe
                            xDatosBase2 = getPrestamosConsulta(sCtivo)
                            ' The loan counts as existing only when the consultation returns an
                            ' idprestamo attribute on /RESPUESTA/Prestamos.
                            If xDatosBase2.SelectSingleNode("/RESPUESTA/Prestamos/@idprestamo") IsNot Nothing Then   'Se encontro el prestamo
                                If nodo.SelectSingleNode("ENCABEZADO/FECHAINICIAL") IsNot Nothing Then
                                    dFechaInicialLocal = CDate(nodo.SelectSingleNode("ENCABEZADO/FECHAINICIAL").InnerText)
                                End If

                                tipoProceso = "ACTUALIZACION"
                                If nodo.SelectSingleNode("ENCABEZADO/PRODUCTO") IsNot Nothing Then
                                    ' migracionPrestamo applies the update with the product and,
                                    ' when present, FECHAINICIAL, and reports through lFila.
                                    migracionPrestamo(sCtivo, "ACTUALIZACION", nodo.SelectSingleNode("ENCABEZADO/PRODUCTO").InnerText, lFila, dFechaInicialLocal)
                                    ' The value -707070707 returned in lFila is turned into 0, so
                                    ' the error check below does not report it.
                                    If lFila = -707070707 Then lFila = 0

                                    If nodo.SelectSingleNode("SALDOS/SALDOAFAVOR") IsNot Nothing Then
                                        If nodo.SelectSingleNode("SALDOS/SALDOAFAVOR").InnerText <> "" Then
                                            ' The favorable balance from the file is parsed with
                                            ' CDbl, kept as a Decimal and set aside. After the
                                            ' loan is reloaded it is added to the stored balance,
                                            ' and saldosLibranza True lets the anticipated-balance
                                            ' posting run.
                                            valorSaldoFavorAnt = CDec(CDbl(nodo.SelectSingleNode("SALDOS/SALDOAFAVOR").InnerText))
                                            saldosLibranza = True
                                        Else
                                            valorSaldoFavorAnt = 0
                                        End If
                                    End If
                                Else
                                    ' Without PRODUCTO the update is not attempted. Status 999 is
                                    ' reported by the check below, and tipoProceso remains
                                    ' ACTUALIZACION, so the creation branch is skipped as well.
                                    lFila = 999
                                End If
                            Else
                                ' A loan requested for update that does not exist is created
                                ' instead.
                                tipoProceso = "CREACION"
                            End If
                            ' Only the update branch reaches this check. It records
                            ' migracionPrestamo's non-zero status or the 999 set above.
                            If lFila <> 0 Then
                                oIError.addError("ACTUALIZACION O CREACION " & sCtivo, "Error:" & lFila & " al agregar prestamo", "")
                                sHerror &= "Error:" & lFila & " al agregar prestamo, "
                            End If
                        End If

                        'Procesos para los activos nuevos
                        If tipoProceso.Trim.ToUpper() = "CREACION" Then

                            ' The loan object is rebuilt, discarding anything set on the first
                            ' instance. The CTIVO reads are therefore repeated below.
                            oPrstms = New PRSTSM(loParametros)
                            saldosLibranza = False
                            sIDPrestamo = String.Empty
                            txtCtivoSaldoFavorAnt = String.Empty
                            If nodo.SelectSingleNode("ENCABEZADO") IsNot Nothing Then
                                If nodo.SelectSingleNode("ENCABEZADO/CTIVO") IsNot Nothing Then
                                    oPrstms.Ctivo = CDec(nodo.SelectSingleNode("ENCABEZADO/CTIVO").InnerText)
                                    sCtivo = CStr(oPrstms.Ctivo)
                                    txtCtivoSaldoFavorAnt = sCtivo
                                End If
                            End If

                            ' A loan without a usable CTIVO cannot be created. A missing element
                            ' throws below, and an empty one already fails in the CDec above.
                            ' Setting sCtivo to a non-empty text sends the Catch into its branch
                            ' that reports sIdtrx_scoe.
                            If nodo.SelectSingleNode("ENCABEZADO") IsNot Nothing Then
                                If nodo.SelectSingleNode("ENCABEZADO/IDPRESTAMO") IsNot Nothing Then
                                    sIDPrestamo = nodo.SelectSingleNode("ENCABEZADO/IDPRESTAMO").InnerText
                                End If
                                If nodo.SelectSingleNode("ENCABEZADO/CTIVO") IsNot Nothing Then
                                    If nodo.SelectSingleNode("ENCABEZADO/CTIVO").InnerText <> "" Then
                                        txtCtivoSaldoFavorAnt = nodo.SelectSingleNode("ENCABEZADO/CTIVO").InnerText
                                    Else
                                        sCtivo = "Ctivo"
                                        Throw New Exception("No hay Ctivo para una de las libranzas")
                                    End If
                                Else
                                    sCtivo = "Ctivo"
                                    Throw New Exception("No hay Ctivo para una de las libranzas")
                                End If
                            End If

                            saldosLibranza = False

                            ' Creation only proceeds while lFila carries no error. A non-zero
                            ' value skips the add and goes straight to the reload with the code
                            ' still set.
                            If lFila = 0 Then   'No existe
                                If nodo.SelectSingleNode("ENCABEZADO") IsNot Nothing Then
                                    ' gsIdKatios is a member of the class and identifies the owner
                                    ' of every loan created in this run.
                                    oPrstms.IdKatios = gsIdKatios
                                    If nodo.SelectSingleNode("ENCABEZADO/NDOC") IsNot Nothing Then
                                        oPrstms.NDoc = nodo.SelectSingleNode("ENCABEZADO/NDOC").InnerText
                                    End If
                                    If nodo.SelectSingleNode("ENCABEZADO/TDOC") IsNot Nothing Then
                                        oPrstms.TDoc = nodo.SelectSingleNode("ENCABEZADO/TDOC").InnerText
                                    End If
                                    ' IdPrestamo is made a non-Nothing string here. IDPRESTAMO, if
                                    ' present, overwrites it further down.
                                    If oPrstms.IdPrestamo Is Nothing Then
                                        oPrstms.IdPrestamo = String.Empty
                                    End If
                                    If nodo.SelectSingleNode("ENCABEZADO/FPAGO") IsNot Nothing Then
                                        If nodo.SelectSingleNode("ENCABEZADO/FPAGO").InnerText <> "" Then
                                            ' A non-empty FPAGO becomes the replay cut-off. When
                                            ' the restriction file is loaded, a fixed date
                                            ' replaces it. isFechaCorte is not reset per loan, so
                                            ' a loan without FPAGO keeps the cut-off left by an
                                            ' earlier loan or passed by the caller.
                                            isFechaCorte = nodo.SelectSingleNode("ENCABEZADO/FPAGO").InnerText
                                            If xLibranzas IsNot Nothing Then isFechaCorte = "2015-06-30"
                                        End If
                                    End If

                                    ' sNombre is only assigned when NPAGADURIA is non-empty and is
                                    ' passed to prestamos_add.
                                    If nodo.SelectSingleNode("ENCABEZADO/NPAGADURIA") IsNot Nothing Then
                                        If nodo.SelectSingleNode("ENCABEZADO/NPAGADURIA").InnerText <> "" Then
                                            sNombre = nodo.SelectSingleNode("ENCABEZADO/NPAGADURIA").InnerText
                                        End If
                                    End If
                                    ' The owner name is looked up by the TDoc-NDoc key and
                                    ' upper-cased. If the lookup raises, the person is created
                                    ' with the name NN and that name is used. If the creation also
                                    ' fails, the error is recorded and sDescripcion2 stays
                                    ' empty.
                                    sDescripcion2 = ""
                                    Try
                                        sDescripcion2 = empresa_getNombrePersona(oPrstms.TDoc & "-" & oPrstms.NDoc, gsIdKatios).ToUpper
                                    Catch ex As Exception
                                        Try
                                            empresa_AddPersona(Idkatios, oPrstms.TDoc, oPrstms.NDoc, "NN", "", "", "", "", "", "", "", "")
                                            sDescripcion2 = "NN"
                                        Catch exPersona As Exception
                                            oIError.addError("Persona prestamo " & sCtivo, exPersona.Message, "")
                                        End Try
                                    End Try
                                    ' The description joins DESCRIPCION and the owner name with a
                                    ' dash. For example, "LIB 10" with a newly created owner
                                    ' becomes "LIB 10-NN", and "LIB 10-" when the owner lookup and
                                    ' the creation both failed.
                                    If nodo.SelectSingleNode("ENCABEZADO/DESCRIPCION") IsNot Nothing Then oPrstms.Descripcion = nodo.SelectSingleNode("ENCABEZADO/DESCRIPCION").InnerText & "-" & sDescripcion2
                                    If nodo.SelectSingleNode("ENCABEZADO/DINCORPORACION") IsNot Nothing Then
                                        If nodo.SelectSingleNode("ENCABEZADO/DINCORPORACION").InnerText.Trim() <> "" Then
                                            ' DINCORPORACION and DIASINCORPORACION both feed
                                            ' DiasIncorporacion. When both are non-empty, the
                                            ' later DIASINCORPORACION assignment wins.
                                            oPrstms.DiasIncorporacion = CInt(nodo.SelectSingleNode("ENCABEZADO/DINCORPORACION").InnerText)
                                        End If
                                    End If
                                    If nodo.SelectSingleNode("ENCABEZADO/IDTIPOPRESTAMO") IsNot Nothing Then oPrstms.IdTipoPrestamo = nodo.SelectSingleNode("ENCABEZADO/IDTIPOPRESTAMO").InnerText

                                    ' FechaCreacion prefers a non-blank FECHAAUTORIZACION and
                                    ' falls back to FECHACREACION. If both are missing or blank,
                                    ' the property keeps its default.
                                    If nodo.SelectSingleNode("ENCABEZADO/FECHAAUTORIZACION") IsNot Nothing AndAlso nodo.SelectSingleNode("ENCABEZADO/FECHAAUTORIZACION").InnerText.Trim() <> "" Then
                                        oPrstms.FechaCreacion = CDate(nodo.SelectSingleNode("ENCABEZADO/FECHAAUTORIZACION").InnerText)
                                    ElseIf nodo.SelectSingleNode("ENCABEZADO/FECHACREACION") IsNot Nothing AndAlso nodo.SelectSingleNode("ENCABEZADO/FECHACREACION").InnerText.Trim() <> "" Then
                                        oPrstms.FechaCreacion = CDate(nodo.SelectSingleNode("ENCABEZADO/FECHACREACION").InnerText)
                                    End If

                                    ' FechaInicial anchors the whole TRX replay: the passes up to
                                    ' the start date and every monthly window are measured from
                                    ' it. CDate parses with the current culture.
                                    If nodo.SelectSingleNode("ENCABEZADO/FECHAINICIAL") IsNot Nothing Then oPrstms.FechaInicial = CDate(nodo.SelectSingleNode("ENCABEZADO/FECHAINICIAL").InnerText)
                                    If nodo.SelectSingleNode("ENCABEZADO/FECHADESEMBOLSO") IsNot Nothing Then oPrstms.FechaDesembolso = CDate(nodo.SelectSingleNode("ENCABEZADO/FECHADESEMBOLSO").InnerText)
                                    If nodo.SelectSingleNode("ENCABEZADO/PLAZO") IsNot Nothing Then oPrstms.Plazo = CInt(nodo.SelectSingleNode("ENCABEZADO/PLAZO").InnerText)
                                    If nodo.SelectSingleNode("ENCABEZADO/IDESTADO") IsNot Nothing Then oPrstms.IdEstado = nodo.SelectSingleNode("ENCABEZADO/IDESTADO").InnerText
                                    ' SOLIDARIOS is stored as the element's full XML text,
                                    ' including its children, not as parsed values.
                                    If nodo.SelectSingleNode("ENCABEZADO/SOLIDARIOS") IsNot Nothing Then oPrstms.Solidarios = nodo.SelectSingleNode("ENCABEZADO/SOLIDARIOS").OuterXml
                                    If nodo.SelectSingleNode("ENCABEZADO/CTIVO") IsNot Nothing Then
                                        ' Re-reading CTIVO keeps sCtivo as the normalized CTIVO
                                        ' until prestamos_add returns.
                                        oPrstms.Ctivo = CDec(nodo.SelectSingleNode("ENCABEZADO/CTIVO").InnerText)
                                        sCtivo = CStr(oPrstms.Ctivo)
                                    End If
                                    If nodo.SelectSingleNode("ENCABEZADO/PRODUCTO") IsNot Nothing Then oPrstms.Producto = nodo.SelectSingleNode("ENCABEZADO/PRODUCTO").InnerText.Trim
                                    ' cargarImpuestosAlPrestamo runs after Producto and the fields
                                    ' above are assigned. Moving it earlier would run it before
                                    ' those values are set.
                                    oPrstms.cargarImpuestosAlPrestamo()

                                    If nodo.SelectSingleNode("ENCABEZADO/EMPRESA") IsNot Nothing Then oPrstms.Empresa = nodo.SelectSingleNode("ENCABEZADO/EMPRESA").InnerText
                                    If nodo.SelectSingleNode("ENCABEZADO/ASOCIADO1") IsNot Nothing Then oPrstms.Asociado1 = nodo.SelectSingleNode("ENCABEZADO/ASOCIADO1").InnerText
                                    If nodo.SelectSingleNode("ENCABEZADO/ASOCIADO2") IsNot Nothing Then oPrstms.Asociado2 = nodo.SelectSingleNode("ENCABEZADO/ASOCIADO2").InnerText
                                    If nodo.SelectSingleNode("ENCABEZADO/ASOCIADO3") IsNot Nothing Then oPrstms.Asociado3 = nodo.SelectSingleNode("ENCABEZADO/ASOCIADO3").InnerText

                                    ' Every created loan starts with SubEstado GIRADO whatever the
                                    ' file says. Later state changes only come from ADMIN TRX.
                                    oPrstms.SubEstado = "GIRADO"

                                    If nodo.SelectSingleNode("ENCABEZADO/PGCODIGO") IsNot Nothing Then oPrstms.PGCodigo = nodo.SelectSingleNode("ENCABEZADO/PGCODIGO").InnerText
                                    If nodo.SelectSingleNode("ENCABEZADO/KASOCIADA") IsNot Nothing Then oPrstms.KAsociada = nodo.SelectSingleNode("ENCABEZADO/KASOCIADA").InnerText
                                    ' Comercial is stored with a "1-" prefix; a COMERCIAL of 77
                                    ' becomes "1-77".
                                    If nodo.SelectSingleNode("ENCABEZADO/COMERCIAL") IsNot Nothing Then oPrstms.Comercial = "1-" & nodo.SelectSingleNode("ENCABEZADO/COMERCIAL").InnerText
                                    ' IDPRESTAMO from the file replaces the empty default.
                                    ' Whatever IdPrestamo holds after prestamos_add decides below
                                    ' whether charges are registered.
                                    If nodo.SelectSingleNode("ENCABEZADO/IDPRESTAMO") IsNot Nothing Then oPrstms.IdPrestamo = nodo.SelectSingleNode("ENCABEZADO/IDPRESTAMO").InnerText
                                    If nodo.SelectSingleNode("ENCABEZADO/NoPrestamo") IsNot Nothing Then oPrstms.NoPrestamo = nodo.SelectSingleNode("ENCABEZADO/NoPrestamo").InnerText
                                    If nodo.SelectSingleNode("ENCABEZADO/Nombre") IsNot Nothing Then oPrstms.Nombre = nodo.SelectSingleNode("ENCABEZADO/Nombre").InnerText
                                    If nodo.SelectSingleNode("ENCABEZADO/TDOCFONDEADOR") IsNot Nothing Then oPrstms.TDocFondeador = nodo.SelectSingleNode("ENCABEZADO/TDOCFONDEADOR").InnerText
                                    If nodo.SelectSingleNode("ENCABEZADO/NDOCFONDEADOR") IsNot Nothing Then oPrstms.NDocFondeador = nodo.SelectSingleNode("ENCABEZADO/NDOCFONDEADOR").InnerText
                                    If nodo.SelectSingleNode("ENCABEZADO/TDOCPAGADURIA") IsNot Nothing Then oPrstms.TDocPagaduria = nodo.SelectSingleNode("ENCABEZADO/TDOCPAGADURIA").InnerText
                                    If nodo.SelectSingleNode("ENCABEZADO/NDOCPAGADURIA") IsNot Nothing Then oPrstms.NDocPagaduria = nodo.SelectSingleNode("ENCABEZADO/NDOCPAGADURIA").InnerText

                                    If nodo.SelectSingleNode("ENCABEZADO/CAPITALINICIAL") IsNot Nothing Then oPrstms.CapitalInicial = CDbl(nodo.SelectSingleNode("ENCABEZADO/CAPITALINICIAL").InnerText)
                                    ' CAPITALSOLICITADO also seeds SaldoDesembolsado, converted to
                                    ' Decimal, so a new loan starts fully disbursed at the
                                    ' requested capital.
                                    If nodo.SelectSingleNode("ENCABEZADO/CAPITALSOLICITADO") IsNot Nothing Then
                                        oPrstms.CapitalSolicitado = CDbl(nodo.SelectSingleNode("ENCABEZADO/CAPITALSOLICITADO").InnerText)
                                        oPrstms.SaldoDesembolsado = CDec(oPrstms.CapitalSolicitado)
                                    End If

                                    If nodo.SelectSingleNode("ENCABEZADO/INTERESES") IsNot Nothing Then oPrstms.Interes = CDbl(nodo.SelectSingleNode("ENCABEZADO/INTERESES").InnerText)
                                    If nodo.SelectSingleNode("ENCABEZADO/DIASINCORPORACION") IsNot Nothing Then
                                        If nodo.SelectSingleNode("ENCABEZADO/DIASINCORPORACION").InnerText <> "" Then
                                            oPrstms.DiasIncorporacion = CInt(nodo.SelectSingleNode("ENCABEZADO/DIASINCORPORACION").InnerText)
                                        End If
                                    End If
                                    If nodo.SelectSingleNode("ENCABEZADO/SOLICITUD") IsNot Nothing Then oPrstms.Solicitud = nodo.SelectSingleNode("ENCABEZADO/SOLICITUD").InnerText
                                    If nodo.SelectSingleNode("ENCABEZADO/METODOINCORPORACION") IsNot Nothing Then oPrstms.MetodoIncorporacion = nodo.SelectSingleNode("ENCABEZADO/METODOINCORPORACION").InnerText
                                    If nodo.SelectSingleNode("ENCABEZADO/VALORCUOTACORRIENTE") IsNot Nothing Then oPrstms.ValorCuotaCorriente = CDec(nodo.SelectSingleNode("ENCABEZADO/VALORCUOTACORRIENTE").InnerText)
                                    If nodo.SelectSingleNode("ENCABEZADO/VALORCUOTATOTAL") IsNot Nothing Then oPrstms.ValorCuotaTotal = CDec(nodo.SelectSingleNode("ENCABEZADO/VALORCUOTATOTAL").InnerText)
                                    If nodo.SelectSingleNode("ENCABEZADO/OFCODIGO") IsNot Nothing Then
                                        ' An empty OFCODIGO leaves OFCodigo untouched instead of
                                        ' failing the CDec conversion.
                                        If nodo.SelectSingleNode("ENCABEZADO/OFCODIGO").InnerText <> "" Then oPrstms.OFCodigo = CDec(nodo.SelectSingleNode("ENCABEZADO/OFCODIGO").InnerText)
                                    End If
                                End If

                                ' The default concept set flags AVAL, SCOMPLEMENTARIOS and
                                ' GCOBRANZA with 0. EXCEPCION below may replace it.
                                sConceptos = "<CONCEPTOS>"
                                sConceptos &= "<CONCEPTO NOMBRE=""AVAL"" VALOR=""" & 0 & """ />"
                                sConceptos &= "<CONCEPTO NOMBRE=""SCOMPLEMENTARIOS"" VALOR=""" & 0 & """ />"
                                sConceptos &= "<CONCEPTO NOMBRE=""GCOBRANZA"" VALOR=""" & 0 & """ />"
                                sConceptos &= "</CONCEPTOS>"
                                ' EXCEPCION is trimmed and compared case-sensitively. C sets all
                                ' three flags to 1, A sets only AVAL, and G sets only GCOBRANZA.
                                ' Any other value, including a lower-case letter, keeps all three
                                ' at 0.
                                If nodo.SelectSingleNode("ENCABEZADO/EXCEPCION") IsNot Nothing Then
                                    Dim sExcepcion As String = nodo.SelectSingleNode("ENCABEZADO/EXCEPCION").InnerText.Trim
                                    If sExcepcion = "C" Then
                                        sConceptos = "<CONCEPTOS>"
                                        sConceptos &= "<CONCEPTO NOMBRE=""AVAL"" VALOR=""" & 1 & """ />"
                                        sConceptos &= "<CONCEPTO NOMBRE=""SCOMPLEMENTARIOS"" VALOR=""" & 1 & """ />"
                                        sConceptos &= "<CONCEPTO NOMBRE=""GCOBRANZA"" VALOR=""" & 1 & """ />"
                                        sConceptos &= "</CONCEPTOS>"
                                    ElseIf sExcepcion = "A" Then
                                        sConceptos = "<CONCEPTOS>"
                                        sConceptos &= "<CONCEPTO NOMBRE=""AVAL"" VALOR=""" & 1 & """ />"
                                        sConceptos &= "<CONCEPTO NOMBRE=""SCOMPLEMENTARIOS"" VALOR=""" & 0 & """ />"
                                        sConceptos &= "<CONCEPTO NOMBRE=""GCOBRANZA"" VALOR=""" & 0 & """ />"
                                        sConceptos &= "</CONCEPTOS>"
                                    ElseIf sExcepcion = "G" Then
                                        sConceptos = "<CONCEPTOS>"
                                        sConceptos &= "<CONCEPTO NOMBRE=""AVAL"" VALOR=""" & 0 & """ />"
                                        sConceptos &= "<CONCEPTO NOMBRE=""SCOMPLEMENTARIOS"" VALOR=""" & 0 & """ />"
                                        sConceptos &= "<CONCEPTO NOMBRE=""GCOBRANZA"" VALOR=""" & 1 & """ />"
                                        sConceptos &= "</CONCEPTOS>"
                                    End If
                                End If
                                ' Conceptos receives the concept flags as an XML string.
                                oPrstms.Conceptos = sConceptos

                                ' Each SALDOS child is optional. An absent child leaves the
                                ' PrestamosSdos default, an empty one sets 0 or Nothing, and a
                                ' present value is parsed with CDbl.
                                Dim xPrestamo As New PrestamosSdos
                                If nodo.SelectSingleNode("SALDOS") IsNot Nothing Then
                                    If nodo.SelectSingleNode("SALDOS/CCAUSADAS") IsNot Nothing Then
                                        If nodo.SelectSingleNode("SALDOS/CCAUSADAS").InnerText <> "" Then
                                            ' Installment counts go through CDbl and then CInt, so
                                            ' fractional text is rounded half to even: "2.5" gives
                                            ' 2 and "3.5" gives 4.
                                            xPrestamo.Ccausadas = CInt(CDbl(nodo.SelectSingleNode("SALDOS/CCAUSADAS").InnerText))
                                        Else
                                            xPrestamo.Ccausadas = 0
                                        End If
                                    End If
                                    If nodo.SelectSingleNode("SALDOS/CPAGADAS") IsNot Nothing Then
                                        If nodo.SelectSingleNode("SALDOS/CPAGADAS").InnerText <> "" Then
                                            xPrestamo.Cpagadas = CInt(CDbl(nodo.SelectSingleNode("SALDOS/CPAGADAS").InnerText))
                                        Else
                                            xPrestamo.Cpagadas = 0
                                        End If
                                    End If
                                    If nodo.SelectSingleNode("SALDOS/CVENCIDAS") IsNot Nothing Then
                                        If nodo.SelectSingleNode("SALDOS/CVENCIDAS").InnerText <> "" Then
                                            xPrestamo.Cvencidas = CInt(CDbl(nodo.SelectSingleNode("SALDOS/CVENCIDAS").InnerText))
                                        Else
                                            xPrestamo.Cvencidas = 0
                                        End If
                                    End If
                                    If nodo.SelectSingleNode("SALDOS/FECHAULTIMOPAGO") IsNot Nothing Then
                                        If nodo.SelectSingleNode("SALDOS/FECHAULTIMOPAGO").InnerText <> "" AndAlso nodo.SelectSingleNode("SALDOS/FECHAULTIMOPAGO").InnerText <> "0" Then
                                            ' FECHAULTIMOPAGO must be exactly yyyy-MM-dd, parsed
                                            ' with the invariant culture. Empty or "0" means no
                                            ' last payment, and any other format raises and fails
                                            ' the loan.
                                            xPrestamo.FechaUltimoPago = DateTime.ParseExact(nodo.SelectSingleNode("SALDOS/FECHAULTIMOPAGO").InnerText, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                                        Else
                                            xPrestamo.FechaUltimoPago = Nothing
                                        End If
                                    End If
                                    If nodo.SelectSingleNode("SALDOS/CAPITALVENCIDO") IsNot Nothing Then
                                        If nodo.SelectSingleNode("SALDOS/CAPITALVENCIDO").InnerText <> "" Then
                                            xPrestamo.CapitalVencido = CDbl(nodo.SelectSingleNode("SALDOS/CAPITALVENCIDO").InnerText)
                                        Else
                                            xPrestamo.CapitalVencido = Nothing
                                        End If
                                    End If
                                    If nodo.SelectSingleNode("SALDOS/SALDOAFAVOR") IsNot Nothing Then
                                        If nodo.SelectSingleNode("SALDOS/SALDOAFAVOR").InnerText <> "" Then
                                            xPrestamo.SaldoAFavor = CDbl(nodo.SelectSingleNode("SALDOS/SALDOAFAVOR").InnerText)
                                            ' saldosLibranza True later triggers the anticipated
                                            ' posting of the favorable balance at the loan's start
                                            ' date, provided the balance is still positive after
                                            ' the reload.
                                            saldosLibranza = True
                                        Else
                                            xPrestamo.SaldoAFavor = 0
                                        End If
                                    End If
                                    If nodo.SelectSingleNode("SALDOS/SACTUAL") IsNot Nothing Then
                                        If nodo.SelectSingleNode("SALDOS/SACTUAL").InnerText <> "" Then
                                            ' SCActual is kept as text of the parsed Double, so
                                            ' "1500.50" becomes "1500.5" under a culture using a
                                            ' period.
                                            xPrestamo.SCActual = CStr(CDbl(nodo.SelectSingleNode("SALDOS/SACTUAL").InnerText))
                                        Else
                                            xPrestamo.SCActual = CStr(0)
                                        End If
                                    End If
                                    If nodo.SelectSingleNode("SALDOS/INTERESCAPITAL") IsNot Nothing Then
                                        If nodo.SelectSingleNode("SALDOS/INTERESCAPITAL").InnerText <> "" Then
                                            xPrestamo.IMTOTAL = CDbl(nodo.SelectSingleNode("SALDOS/INTERESCAPITAL").InnerText)
                                        Else
                                            xPrestamo.IMTOTAL = Nothing
                                        End If
                                    End If
                                    If nodo.SelectSingleNode("SALDOS/SALDOCAPITAL") IsNot Nothing Then
                                        If nodo.SelectSingleNode("SALDOS/SALDOCAPITAL").InnerText <> "" Then
                                            xPrestamo.SaldoCapital = CDbl(nodo.SelectSingleNode("SALDOS/SALDOCAPITAL").InnerText)
                                        Else
                                            xPrestamo.SaldoCapital = Nothing
                                        End If
                                    End If
                                    If nodo.SelectSingleNode("SALDOS/SCAK") IsNot Nothing Then
                                        If nodo.SelectSingleNode("SALDOS/SCAK").InnerText <> "" Then
                                            xPrestamo.SCAK = CDbl(nodo.SelectSingleNode("SALDOS/SCAK").InnerText)
                                        Else
                                            xPrestamo.SCAK = Nothing
                                        End If
                                    End If
                                    If nodo.SelectSingleNode("SALDOS/SCAI") IsNot Nothing Then
                                        If nodo.SelectSingleNode("SALDOS/SCAI").InnerText <> "" Then
                                            xPrestamo.SCAI = CDbl(nodo.SelectSingleNode("SALDOS/SCAI").InnerText)
                                        Else
                                            xPrestamo.SCAI = Nothing
                                        End If
                                    End If
                                    If nodo.SelectSingleNode("SALDOS/SCAS") IsNot Nothing Then
                                        If nodo.SelectSingleNode("SALDOS/SCAS").InnerText <> "" Then
                                            xPrestamo.SCAS = CDbl(nodo.SelectSingleNode("SALDOS/SCAS").InnerText)
                                        Else
                                            xPrestamo.SCAS = Nothing
                                        End If
                                    End If
                                    If nodo.SelectSingleNode("SALDOS/SCAA") IsNot Nothing Then
                                        If nodo.SelectSingleNode("SALDOS/SCAA").InnerText <> "" Then
                                            xPrestamo.SCAA = CDbl(nodo.SelectSingleNode("SALDOS/SCAA").InnerText)
                                        Else
                                            xPrestamo.SCAA = Nothing
                                        End If
                                    End If
                                    If nodo.SelectSingleNode("SALDOS/KPAGADO") IsNot Nothing Then
                                        If nodo.SelectSingleNode("SALDOS/KPAGADO").InnerText <> "" Then
                                            xPrestamo.KPAGADO = CDbl(nodo.SelectSingleNode("SALDOS/KPAGADO").InnerText)
                                        Else
                                            xPrestamo.KPAGADO = Nothing
                                        End If
                                    End If
                                    If nodo.SelectSingleNode("SALDOS/IPAGADO") IsNot Nothing Then
                                        If nodo.SelectSingleNode("SALDOS/IPAGADO").InnerText <> "" Then
                                            xPrestamo.IPAGADO = CDbl(nodo.SelectSingleNode("SALDOS/IPAGADO").InnerText)
                                        Else
                                            xPrestamo.IPAGADO = Nothing
                                        End If
                                    End If
                                End If

                                ' The balances are attached even when SALDOS is absent, in which
                                ' case a default PrestamosSdos is sent.
                                oPrstms.PRSTMSSALDOS = xPrestamo
                                oPrstms.CrearCuenta = 1

                                'Si no existe lo creo
                                xRetorno = prestamos_add(oPrstms, lFila, sNombre)

                                ' prestamos_add reports through lFila. Its response XML is kept in
                                ' the error record so the failure can be inspected.
                                If lFila <> 0 Then
                                    oIError.addError("Agregar prestamo " & oPrstms.Ctivo, "Error:" & lFila & " al agregar prestamo", xRetorno.OuterXml)
                                End If

                                ' From here sCtivo holds IdPrestamo rather than CTIVO, while
                                ' sIdtrx_scoe keeps CTIVO. Error texts below and the Catch's
                                ' choice of branch depend on these two values.
                                sCtivo = oPrstms.IdPrestamo
                                sDescripcion = oPrstms.Descripcion.TrimEnd
                                sIdtrx_scoe = CStr(oPrstms.Ctivo)

                                'Registrar los cargos
                                If CInt(oPrstms.IdPrestamo) <> 0 Then
                                    ' The list is rebuilt for every loan, with or without a
                                    ' CARGOS node.
                                    ConceptosBorrar.Clear()
                                    ' Every CARGO attribute is optional. Valor goes through CDbl
                                    ' then CDec, ValorCargo through CDbl, and an empty Valor or
                                    ' ValorCargo becomes 0. FinIncluido is converted with CInt, so
                                    ' non-numeric text fails the loan. Each charge is tied to the
                                    ' loan's IdPrestamo.
                                    If nodo.SelectSingleNode("CARGOS") IsNot Nothing Then
                                        For Each nodoCargos As XmlNode In nodo.SelectNodes("CARGOS/CARGO")
                                            Dim oCargo As New PrestamosCargos
                                            If nodoCargos.Attributes("TipoCargo") IsNot Nothing Then oCargo.TipoCargo = nodoCargos.Attributes("TipoCargo").InnerText
                                            If nodoCargos.Attributes("Nombre") IsNot Nothing Then oCargo.Nombre = nodoCargos.Attributes("Nombre").InnerText
                                            If nodoCargos.Attributes("Valor") IsNot Nothing Then
                                                If nodoCargos.Attributes("Valor").InnerText <> "" Then
                                                    oCargo.Valor = CDec(CDbl(nodoCargos.Attributes("Valor").InnerText))
                                                Else
                                                    oCargo.Valor = 0
                                                End If
                                            End If
                                            If nodoCargos.Attributes("ValorCargo") IsNot Nothing Then
                                                If nodoCargos.Attributes("ValorCargo").InnerText <> "" Then
                                                    oCargo.ValorCargo = CDbl(nodoCargos.Attributes("ValorCargo").InnerText)
                                                Else
                                                    oCargo.ValorCargo = 0
                                                End If
                                            End If
                                            If nodoCargos.Attributes("FinIncluido") IsNot Nothing Then oCargo.FinIncluido = CInt(nodoCargos.Attributes("FinIncluido").InnerText)
                                            If nodoCargos.Attributes("Metodo") IsNot Nothing Then oCargo.Metodo = nodoCargos.Attributes("Metodo").InnerText
                                            If nodoCargos.Attributes("Cuenta") IsNot Nothing Then oCargo.Cuenta = nodoCargos.Attributes("Cuenta").InnerText
                                            oCargo.IdPrestamo = oPrstms.IdPrestamo
                                            ConceptosBorrar.Add(oCargo)
                                        Next
                                    End If
                                    'Agregar los intervalos de la poliza
                                    If nodo.SelectSingleNode("POLIZAS/POLIZA") IsNot Nothing Then
                                        ' xCopia is reset to an empty INTERVALO root for this loan
                                        ' before the policy rows are appended.
                                        xCopia.LoadXml("<INTERVALO/>")
                                        For Each nodoPoliza As XmlNode In nodo.SelectNodes("POLIZAS/POLIZA")
                                            oxNodo = xCopia.CreateNode(XmlNodeType.Element, "PRSTMSCARGOINTERVALO", "")
                                            ' A POLIZA missing Cuota, NumCuotas or ValorMensual
                                            ' still produces a PRSTMSCARGOINTERVALO element, only
                                            ' with no attributes. Any POLIZA therefore makes the
                                            ' count test below true.
                                            If nodoPoliza.Attributes("Cuota") IsNot Nothing AndAlso nodoPoliza.Attributes("NumCuotas") IsNot Nothing AndAlso nodoPoliza.Attributes("ValorMensual") IsNot Nothing Then
                                                oxAttr = xCopia.CreateAttribute("INICIO")
                                                oxAttr.Value = nodoPoliza.Attributes("Cuota").Value
                                                oxNodo.Attributes.Append(oxAttr)

                                                oxAttr = xCopia.CreateAttribute("FIN")
                                                ' FIN is the last installment covered, counted
                                                ' inclusively. For example, Cuota 4 with NumCuotas
                                                ' 12 gives INICIO 4 and FIN 15. A NumCuotas of 0 or
                                                ' less makes FIN equal INICIO.
                                                If CInt(nodoPoliza.Attributes("NumCuotas").Value) > 0 Then
                                                    oxAttr.Value = CStr(CInt(nodoPoliza.Attributes("Cuota").Value) + CInt(nodoPoliza.Attributes("NumCuotas").Value) - 1)
                                                Else
                                                    oxAttr.Value = CStr(CInt(nodoPoliza.Attributes("Cuota").Value))
                                                End If
                                                oxNodo.Attributes.Append(oxAttr)

                                                oxAttr = xCopia.CreateAttribute("VALOR")
                                                ' ValorMensual is parsed with CDec, so non-numeric
                                                ' text raises and fails the loan.
                                                oxAttr.Value = CStr(CDec(nodoPoliza.Attributes("ValorMensual").Value))
                                                oxNodo.Attributes.Append(oxAttr)
                                            End If
                                            ' ImportNode copies the element into the document
                                            ' before appending it, so each POLIZA adds its own
                                            ' interval row under INTERVALO.
                                            xCopia.DocumentElement.AppendChild(xCopia.ImportNode(oxNodo, True))
                                        Next

                                        'Se crea la poliza por defecto
                                        If xCopia.SelectNodes("INTERVALO/PRSTMSCARGOINTERVALO").Count > 0 Then
                                            ' ocargos is a single instance declared for the whole
                                            ' method and refilled for each loan. Because
                                            ' ConceptosBorrar is cleared per loan, each list holds
                                            ' it only once. The default charge is a fixed CUOTA
                                            ' named POLIZA with zero values, and its amounts come
                                            ' from the intervals.
                                            ocargos.TipoCargo = "CUOTA"
                                            ocargos.Nombre = "POLIZA"
                                            ocargos.Valor = 0
                                            ocargos.ValorCargo = 0
                                            ocargos.FinIncluido = CInt("0")
                                            ocargos.Metodo = "FIJO"
                                            ocargos.Cuenta = ""
                                            ocargos.IdPrestamo = oPrstms.IdPrestamo

                                            ' cargarIntervalos attaches the interval rows to the
                                            ' POLIZA charge. getXMLPrstmsIntervalo later turns
                                            ' them back into XML for the insert.
                                            oPrstms.cargarIntervalos(ocargos, xCopia)
                                            ConceptosBorrar.Add(ocargos)
                                        End If
                                    End If

                                    ' lFila still holds the prestamos_add status here. A failed
                                    ' add skips the charge transaction below and is reported
                                    ' twice, once here and once after it.
                                    If lFila <> 0 Then
                                        oIError.addError("Cargos prestamo " & oPrstms.Ctivo, "Cargos no registrados", "")
                                        sHerror &= "Prestamo" & oPrstms.IdPrestamo & " no registrados ,"
                                    End If
                                    If lFila = 0 Then
                                        Dim oSqlCmd1 As SqlCommand
                                        pGSQL = New GSQL(gsConexion)
                                        ' All charges of the loan share one transaction. If
                                        ' crearTransaccion fails, the whole migration returns
                                        ' Nothing, so later loans are skipped and no error file is
                                        ' written.
                                        oSqlCmd1 = pGSQL.crearTransaccion(lFila, sErrorTrx)
                                        If oSqlCmd1 Is Nothing Then
                                            pGSQL.closeConnection()
                                            Return Nothing
                                        End If

                                        ' lFila is overwritten by every charge call, so
                                        ' lFilaCargos keeps the last non-zero status. For example,
                                        ' statuses 0, 5 and 0 leave lFila at 0 but lFilaCargos at
                                        ' 5, which is copied back and causes the rollback.
                                        Dim lFilaCargos As Long = 0
                                        For Each ocargos2 As PrestamosCargos In ConceptosBorrar
                                            xCopia = New XmlDocument
                                            ' Each charge gets its own RESPUESTA document holding
                                            ' its interval XML. Charges from CARGOS normally carry
                                            ' no intervals, while the default POLIZA carries the
                                            ' policy rows.
                                            xCopia.LoadXml("<RESPUESTA>" & oPrstms.getXMLPrstmsIntervalo(ocargos2) & "</RESPUESTA>")
                                            xRetorno = prestamosCargos_add(oPrstms.IdPrestamo, ocargos2.TipoCargo, ocargos2.Nombre, ocargos2.Valor, ocargos2.FinIncluido,
                                                                           ocargos2.Metodo, ocargos2.Cuenta, ocargos2.ValorCargo, oSqlCmd1, lFila, xCopia)

                                            If lFila <> 0 Then
                                                oIError.addError("Agregar cargos prestamo " & oPrstms.Ctivo, "Error:" & lFila & " al agregar cargo " & ocargos2.Nombre & " prestamo", xRetorno.OuterXml)
                                                lFilaCargos = lFila
                                            End If
                                            ' Every charge status, failed or not, is added to
                                            ' SincronizarFC.
                                            SincronizarFC = CInt(SincronizarFC + lFila)
                                        Next
                                        ' Commit or rollback depends on whether any charge call
                                        ' failed.
                                        If lFilaCargos <> 0 Then lFila = lFilaCargos
                                        If lFila = 0 Then
                                            oSqlCmd1.Transaction.Commit()
                                        Else
                                            oSqlCmd1.Transaction.Rollback()
                                        End If
                                        ' The connection is closed and pGSQL released after commit
                                        ' or rollback, so each charge batch uses its own
                                        ' connection.
                                        pGSQL.closeConnection()
                                        pGSQL = Nothing
                                    End If

                                    ' This check repeats the report with the final status, whether
                                    ' it came from prestamos_add or from a charge.
                                    If lFila <> 0 Then
                                        oIError.addError("Agregar cargos prestamo " & oPrstms.Ctivo, "Error:" & lFila & " al agregar cargo prestamo", xRetorno.OuterXml)
                                        sHerror &= "Prestamo cargos " & oPrstms.IdPrestamo & " no registrados ,"
                                    End If
                                Else
                                    ' This branch runs when IdPrestamo converts to 0. Setting
                                    ' lFila to 1000 marks the loan as failed before the reload;
                                    ' the replay only starts when lFila is 0 at that point.
                                    oIError.addError("Agregar  prestamo " & oPrstms.Ctivo, "Error:" & lFila & " al agregar cargo prestamo", "")
                                    Trace.we7Trace.GetInstance.escribir(1, "Error en Libranza " & sCtivo, "Entro")
                                    sHerror &= "Prestamo  " & sCtivo & " no se pudo agregar , "
                                    lFila = 1000
                                End If
                            End If
                        End If
                        ' sIdtrx_scoe is refreshed from the loan's Ctivo for every loaded loan,
                        ' whatever branch ran, so the final messages name the right loan.
                        sIdtrx_scoe = CStr(oPrstms.Ctivo)

                        'Procesar pagos, anulaciones, desembolso y correciones
                        oPrstms = get_OPrestamo(CStr(oPrstms.Ctivo), lFila, "2")

                        ' valorSaldoFavorAnt is non-zero only on the update path. It is added to
                        ' the balance of the reloaded loan; a reloaded 100 plus 50 from the file
                        ' gives 150, which the anticipated-balance posting then uses.
                        oPrstms.PRSTMSSALDOS.SaldoAFavor += CDbl(valorSaldoFavorAnt)
                        xPrestamosConceptosLocal = New XmlDocument
                        oPrestamosLocal = New XmlDocument
                        ' The product lookup must return a /RESPUESTA/row with a PagoCuota
                        ' attribute whose value is itself XML. A missing row or attribute raises
                        ' here and fails the loan.
                        xPrestamosConceptosLocal = empresa_DProductosxFondo(oPrstms.Producto)
                        oPrestamoConceptos = xPrestamosConceptosLocal.SelectSingleNode("/RESPUESTA/row")
                        oPrestamosLocal.LoadXml(oPrestamoConceptos.Attributes("PagoCuota").Value)

                        'Get conceptos
                        xConceptosLocal = New XmlDocument
                        Answer = "<CONCEPTOS>"
                        ' getSConceptos builds the CONCEPTO entries from the product's PagoCuota
                        ' definition and the loan node. The result is wrapped in CONCEPTOS and
                        ' must parse as XML.
                        Answer &= getSConceptos("PL-FE-S", oPrestamosLocal, nodo)
                        Answer &= "</CONCEPTOS>"

                        xConceptosLocal.LoadXml(Answer)
                        ' An empty concept list opens no transaction. Otherwise the concepts are
                        ' inserted or updated in their own transaction, independent of the charge
                        ' transaction.
                        If xConceptosLocal.SelectSingleNode("CONCEPTOS").HasChildNodes Then
                            lFila = 0 : sErrorTrx = ""
                            Dim oSqlCmdQ As SqlCommand
                            pGSQL = New GSQL(gsConexion)
                            'insertUpdate Conceptos
                            oSqlCmdQ = pGSQL.crearTransaccion(lFila, sErrorTrx)
                            If oSqlCmdQ Is Nothing Then
                                pGSQL.closeConnection()
                                Return Nothing
                            End If
                            ' prestamosConcepto_InsertUpdate receives the raw Answer text, not the
                            ' parsed document, and reports through lFila.
                            prestamosConcepto_InsertUpdate(oPrstms.IdPrestamo, Answer, oSqlCmdQ, lFila)
                            If lFila = 0 Then
                                oSqlCmdQ.Transaction.Commit()
                            Else
                                oIError.addError("Agregar saldo a favor anticipado " & oPrstms.Ctivo, "Error:" & lFila & " al agregar saldo a favor " & oPrstms.PRSTMSSALDOS.SaldoAFavor & " prestamo", xRetorno.OuterXml)
                                oSqlCmdQ.Transaction.Rollback()
                            End If
                            pGSQL.closeConnection()
                        End If
                        Answer = ""

                        ' A loan that is missing or has an empty IdPrestamo skips the whole replay
                        ' and goes straight to the final status handling.
                        If oPrstms Is Nothing Then
                            tipoProceso = "CREACION"
                            giroAnt = False
                        Else
                            If oPrstms.IdPrestamo.Trim = "" Then
                                tipoProceso = "CREACION"
                                giroAnt = False
                            Else
                                ' The initial amortization schedule is generated before any TRX is
                                ' replayed, so the postings below work against it.
                                oPrstms.crearAmortizacionInicial()

                                oXPrestamoC = New XmlDocument
                                ' The product document is attached as XProductoO. OCPrestamo,
                                ' which is not declared in this method, points at the same loan
                                ' object, and the reintegro and state-change calls below receive
                                ' it as their loan.
                                oXPrestamoC = empresa_DProductosxFondo(oPrstms.Producto)
                                oPrstms.XProductoO = oXPrestamoC
                                OCPrestamo = oPrstms
                                ' The replay runs only when the loan has at least one TRX, the
                                ' caller asked for TRX application through bAplicaTRX, and lFila
                                ' is 0 after the reload.
                                If nodo.SelectSingleNode("TRXS") IsNot Nothing AndAlso bAplicaTRX AndAlso nodo.SelectSingleNode("TRXS").SelectNodes("TRX").Count > 0 AndAlso lFila = 0 Then
                                    nOdoXmlPre = New XmlDocument
                                    bpasapaga = False
                                    sTrx = String.Empty
                                    sTxtCadena = "<TRXS>"
                                    xTrxs = New XmlDocument
                                    ' The loan node is re-parsed into an XPathDocument so its TRX
                                    ' can be selected with a sort. That document's root is
                                    ' PRESTAMO, hence the PRESTAMO/TRXS/TRX path.
                                    sr = New IO.StringReader(nodo.OuterXml)
                                    xpathDoc = New Xml.XPath.XPathDocument(sr)
                                    XnavConc = xpathDoc.CreateNavigator()
                                    nodExpConc = XnavConc.Compile("PRESTAMO/TRXS/TRX")
                                    NodoOrdenConc = XnavConc.Compile("@FECHA")
                                    ' The TRX are ordered by their FECHA attribute through
                                    ' KTSCompare. The passes that stop at the first TRX beyond a
                                    ' date rely on this order, and each pass re-selects the
                                    ' compiled expression to get a fresh iterator from the first
                                    ' TRX.
                                    nodExpConc.AddSort(NodoOrdenConc, New KTSCompare())
                                    XIterConc = XnavConc.Select(nodExpConc)
                                    dFechaProceso = oPrstms.FechaInicial
                                    consee = 1
                                    OCPrestamo = oPrstms
                                    bEncontrado = True
                                    bExisteCartera = False
                                    ' dfechafinanticipadas records FechaInicial before any
                                    ' posting. The third pass stops at it, and the fifth pass
                                    ' starts one month after it unless FechaInicial changed in
                                    ' between.
                                    dfechafinanticipadas = oPrstms.FechaInicial
                                    dfechahoy = DateTime.Now
                                    ' The cut-off for the monthly windows is the current date
                                    ' unless isFechaCorte was supplied or set from FPAGO. CDate
                                    ' parses it with the current culture.
                                    If isFechaCorte IsNot Nothing Then
                                        dfechahoy = CDate(isFechaCorte)
                                    End If

                                    'para saldo a favor anticipado
                                    If saldosLibranza AndAlso oPrstms.PRSTMSSALDOS.SaldoAFavor > 0 Then
                                        ' The favorable balance is posted at the loan's start
                                        ' date, rounded to two decimals, with reference
                                        ' ANTICIPADAS; a balance of 1234.567 is sent as 1234.57.
                                        ' The field is cleared before the call, so the later
                                        ' APLSALDOS postings read 0 from it unless another call
                                        ' sets it again.
                                        querys1 = "<PARAMETROS><ATRIBUTO ID='FPG'>" & oPrstms.FechaInicial.ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & Round(oPrstms.PRSTMSSALDOS.SaldoAFavor, 2) & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>ANTICIPADAS</ATRIBUTO></PARAMETROS>"
                                        oPrstms.PRSTMSSALDOS.SaldoAFavor = 0

                                        pGSQL = New GSQL(gsConexion)
                                        ' Each posting step opens its own connection and
                                        ' transaction. A Nothing command returns Nothing from the
                                        ' whole migration, abandoning the remaining loans and the
                                        ' error file.
                                        Dim oSqlCmd2 As SqlCommand = pGSQL.crearTransaccion(lFila, sErrorTrx)
                                        If oSqlCmd2 Is Nothing Then
                                            pGSQL.closeConnection()
                                            Return Nothing
                                        End If
                                        Try
                                            ' procesarGenCXCCXPTRX posts the balance as
                                            ' PAGOCLIENTE from isCuentaOrigen, and the transaction
                                            ' is committed only when lFila is 0. The Finally
                                            ' closes the connection even if the call raises; that
                                            ' exception then fails the loan.
                                            xRetorno = CType(procesarGenCXCCXPTRX(oPrstms, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, querys1, oSqlCmd2, lFila, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, 0, "PAGOCLIENTE", True), XmlDocument)
                                            If lFila = 0 Then
                                                oSqlCmd2.Transaction.Commit()
                                            Else
                                                oIError.addError("Agregar saldo a favor anticipado " & oPrstms.Ctivo, "Error:" & lFila & " al agregar saldo a favor " & oPrstms.PRSTMSSALDOS.SaldoAFavor & " prestamo", xRetorno.OuterXml)
                                                oSqlCmd2.Transaction.Rollback()
                                            End If
                                        Finally
                                            pGSQL.closeConnection()
                                        End Try
                                    End If

                                    ' First of the seven replay passes: it walks the sorted TRX
                                    ' from the start and stops at the first one dated after
                                    ' FechaInicial. Only PAGO entries with reference DESTINO
                                    ' CARTERA are posted here; everything else waits for the later
                                    ' passes.
                                    bEncontrado = True
                                    XIterConc = XnavConc.Select(nodExpConc)
                                    While XIterConc.MoveNext() And bEncontrado
                                        sTrx = XIterConc.Current.OuterXml
                                        nOdoXmlPre.LoadXml(sTrx)
                                        ' Every TRX reached here must carry FECHA. A missing one
                                        ' raises and fails the loan, because this pass reads the
                                        ' attribute without checking it.
                                        If CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value) <= oPrstms.FechaInicial Then
                                            ' Duplicate rule: a TRX posts if fechaIgual gives
                                            ' False for its date against fechasAplicadas, or if it
                                            ' gives True but the loan journal in oXLocal has no
                                            ' Diario row whose Dato1 equals its COMPROBANTE. Two
                                            ' DESTINO CARTERA payments on one date thus post once
                                            ' each, unless the second's voucher is already
                                            ' journaled.
                                            If nOdoXmlPre.DocumentElement.Attributes("TIPO") IsNot Nothing AndAlso
                                               (Not fechaIgual(fechasAplicadas, CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value)) OrElse
                                                (fechaIgual(fechasAplicadas, CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value)) AndAlso nOdoXmlPre.DocumentElement.Attributes("COMPROBANTE") IsNot Nothing AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nOdoXmlPre.DocumentElement.Attributes("COMPROBANTE").Value.Trim() & "']") Is Nothing)) Then
                                                ' Only PAGO is handled in this pass; GIRO, ADMIN and
                                                ' other types are left for later passes.
                                                Select Case nOdoXmlPre.DocumentElement.Attributes("TIPO").Value
                                                    Case "PAGO"
                                                        If nOdoXmlPre.DocumentElement.Attributes("FECHA") IsNot Nothing Then
                                                            ' Parameters are passed as PARAMETROS/ATRIBUTO XML.
                                                            ' FPG is the TRX date in yyyy/MM/dd, VLR its Valor
                                                            ' unrounded, REF its REFERENCIA, and MANUAL is
                                                            ' always 1. Valor and REFERENCIA must be present.
                                                            querys1 = "<PARAMETROS><ATRIBUTO ID='FPG'>" & CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value).ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & CDec(nOdoXmlPre.DocumentElement.Attributes("Valor").Value) & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>" & nOdoXmlPre.DocumentElement.Attributes("REFERENCIA").Value & "</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"
                                                            If nOdoXmlPre.DocumentElement.Attributes("COMPROBANTE") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='COMPROBANTE'>" & nOdoXmlPre.DocumentElement.Attributes("COMPROBANTE").Value & "</ATRIBUTO>"
                                                            If nOdoXmlPre.DocumentElement.Attributes("HONORARIOS") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='HONORARIOS'>" & nOdoXmlPre.DocumentElement.Attributes("HONORARIOS").Value & "</ATRIBUTO>"
                                                            If nOdoXmlPre.DocumentElement.Attributes("FECHAAPL") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='FECHAAPL'>" & nOdoXmlPre.DocumentElement.Attributes("FECHAAPL").Value & "</ATRIBUTO>"
                                                            ' ARET defaults to 1 when the TRX does not supply
                                                            ' it; the other optional attributes are simply
                                                            ' omitted.
                                                            If nOdoXmlPre.DocumentElement.Attributes("ARET") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='ARET'>" & nOdoXmlPre.DocumentElement.Attributes("ARET").Value & "</ATRIBUTO>" Else querys1 &= "<ATRIBUTO ID='ARET'>1</ATRIBUTO>"
                                                            If nOdoXmlPre.DocumentElement.Attributes("FECHAPROC") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='FECHAPROC'>" & nOdoXmlPre.DocumentElement.Attributes("FECHAPROC").Value & "</ATRIBUTO>"

                                                            querys1 &= "</PARAMETROS>"
                                                            ' The REFERENCIA match is upper-case and exact; only
                                                            ' DESTINO CARTERA is posted in this pass.
                                                            Select Case nOdoXmlPre.DocumentElement.Attributes("REFERENCIA").Value.ToUpper
                                                                Case "DESTINO CARTERA"
                                                                    ' The same duplicate rule is applied again before a
                                                                    ' transaction is opened.
                                                                    If Not fechaIgual(fechasAplicadas, CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value)) OrElse
                                                                       (fechaIgual(fechasAplicadas, CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nOdoXmlPre.DocumentElement.Attributes("COMPROBANTE").Value.Trim() & "']") Is Nothing) Then
                                                                        pGSQL = New GSQL(gsConexion)
                                                                        Dim oSqlCmd3 As SqlCommand = pGSQL.crearTransaccion(lFila, sErrorTrx)
                                                                        If oSqlCmd3 Is Nothing Then
                                                                            pGSQL.closeConnection()
                                                                            Return Nothing
                                                                        End If
                                                                        bExisteSaldoAFavor = False
                                                                        sIdPrestamoAplicarAnticipado = ""
                                                                        ' Four Boolean arguments follow bExisteSaldoAFavor.
                                                                        ' DESTINO CARTERA payments pass True, False, False,
                                                                        ' False in every pass, and the other payment
                                                                        ' references use different combinations in different
                                                                        ' passes.
                                                                        xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", querys1, oSqlCmd3, lFila, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bExisteSaldoAFavor, True, False, False, False, sIdPrestamoAplicarAnticipado, "")
                                                                        ' bExisteCartera is set whether the payment
                                                                        ' committed or not. Only the window loop of the next
                                                                        ' pass reads it.
                                                                        bExisteCartera = True
                                                                        If lFila = 0 Then
                                                                            oSqlCmd3.Transaction.Commit()
                                                                        Else
                                                                            oIError.addError("Agregar pago " & nOdoXmlPre.DocumentElement.Attributes("FECHA").Value & " " & oPrstms.Ctivo, "Error:" & lFila & " al agregar pago " & nOdoXmlPre.DocumentElement.Attributes("FECHA").Value & " prestamo", xRetorno.OuterXml)
                                                                            oSqlCmd3.Transaction.Rollback()
                                                                        End If

                                                                        ' After commit or rollback, oXLocal is reloaded with
                                                                        ' the loan's journal through the same command and
                                                                        ' the date is recorded. Both are needed for the
                                                                        ' duplicate rule applied to later TRX.
                                                                        oXLocal = prestamo_getTRXCuotaTrx(0, oPrstms.IdPrestamo, oSqlCmd3, True, True)
                                                                        fechasAplicadas.Add(CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value))

                                                                        ' procesarPagoTrx can set bExisteSaldoAFavor and
                                                                        ' sIdPrestamoAplicarAnticipado. When it does, the
                                                                        ' referenced loan is marked through
                                                                        ' prestamo_updMaracarPagoAnt outside the payment
                                                                        ' transaction.
                                                                        If bExisteSaldoAFavor Then
                                                                            prestamo_updMaracarPagoAnt(bExisteSaldoAFavor, CLng(sIdPrestamoAplicarAnticipado), lFila, sErrorTrx)
                                                                        End If

                                                                        pGSQL.closeConnection()
                                                                    End If
                                                                    ' Progress counts the TRX even when the duplicate
                                                                    ' rule skipped the posting.
                                                                    If oProceso IsNot Nothing Then
                                                                        nTrasaccionActual = nTrasaccionActual + 1
                                                                        ' Progress is the share of counted TRX over
                                                                        ' cantidadTRXS. With 8 TRX, the third gives 37.5,
                                                                        ' which Convert.ToInt32 rounds half to even to 38. A
                                                                        ' TRX can be counted in more than one pass, and the
                                                                        ' <= 100 test keeps Avance from being pushed past
                                                                        ' 100.
                                                                        FeChactual = nTrasaccionActual * 100 / cantidadTRXS
                                                                        If FeChactual > oProceso.Avance AndAlso FeChactual <= 100 Then
                                                                            oProceso.Avance = Convert.ToInt32(FeChactual)
                                                                            updateProceso(oProceso)
                                                                        End If
                                                                    End If
                                                            End Select
                                                        End If
                                                End Select
                                            End If
                                        Else
                                            bEncontrado = False
                                        End If
                                    End While

                                    ' Second pass: DESTINO CARTERA payments month by month, from
                                    ' one month after FechaInicial up to the cut-off. dFechaBase
                                    ' keeps the start date as it stands now, so the fifth pass can
                                    ' detect that it changed.
                                    dFechaProceso = OCPrestamo.FechaInicial
                                    dFechaProceso = dFechaProceso.AddMonths(1)
                                    dFechaBase = OCPrestamo.FechaInicial
                                    ' Each window runs from one month before dFechaProceso,
                                    ' exclusive, up to dFechaProceso, inclusive. With a start on
                                    ' day 15 of a month and a cut-off on day 20 three months
                                    ' later, the windows end on day 15 of each of the next three
                                    ' months. AddMonths clamps a day 31 start, and later window
                                    ' ends keep the clamped day.
                                    While dFechaProceso <= dfechahoy
                                        XIterConc = XnavConc.Select(nodExpConc)
                                        iCont = XIterConc.Count
                                        ' This pass reads TRX in document order straight from the
                                        ' loan node, not through the sorted iterator.
                                        For Each nodoTrxMes As XmlNode In nodo.SelectNodes("TRXS/TRX")
                                            If nodoTrxMes.Attributes("FECHA") IsNot Nothing Then
                                                If CDate(nodoTrxMes.Attributes("FECHA").Value) > dFechaProceso.AddMonths(-1) AndAlso CDate(nodoTrxMes.Attributes("FECHA").Value) <= dFechaProceso Then
                                                    If nodoTrxMes.Attributes("TIPO") IsNot Nothing Then
                                                        Select Case nodoTrxMes.Attributes("TIPO").Value
                                                            Case "PAGO"
                                                                If nodoTrxMes.Attributes("FECHA") IsNot Nothing Then
                                                                    querys1 = "<PARAMETROS><ATRIBUTO ID='FPG'>" & CDate(nodoTrxMes.Attributes("FECHA").Value).ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & CDec(nodoTrxMes.Attributes("Valor").Value) & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>" & nodoTrxMes.Attributes("REFERENCIA").Value & "</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"
                                                                    If nodoTrxMes.Attributes("COMPROBANTE") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='COMPROBANTE'>" & nodoTrxMes.Attributes("COMPROBANTE").Value & "</ATRIBUTO>"
                                                                    If nodoTrxMes.Attributes("HONORARIOS") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='HONORARIOS'>" & nodoTrxMes.Attributes("HONORARIOS").Value & "</ATRIBUTO>"
                                                                    If nodoTrxMes.Attributes("FECHAAPL") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='FECHAAPL'>" & nodoTrxMes.Attributes("FECHAAPL").Value & "</ATRIBUTO>"
                                                                    If nodoTrxMes.Attributes("FECHAPROC") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='FECHAPROC'>" & nodoTrxMes.Attributes("FECHAPROC").Value & "</ATRIBUTO>"
                                                                    If nodoTrxMes.Attributes("ARET") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='ARET'>" & nodoTrxMes.Attributes("ARET").Value & "</ATRIBUTO>" Else querys1 &= "<ATRIBUTO ID='ARET'>1</ATRIBUTO>"
                                                                    querys1 &= "</PARAMETROS>"
                                                                    Select Case nodoTrxMes.Attributes("REFERENCIA").Value.ToUpper
                                                                        Case "DESTINO CARTERA"
                                                                            ' Beyond the basic duplicate rule, a payment is
                                                                            ' posted again when its journal entry's Valor
                                                                            ' differs after rounding to a whole number, or when
                                                                            ' its COMPROBANTE is blank or "0". For example, a
                                                                            ' journaled 1000.4 against a file value of 1000.6
                                                                            ' compares 1000 with 1001 and posts again.
                                                                            If Not fechaIgual(fechasAplicadas, CDate(nodoTrxMes.Attributes("FECHA").Value)) OrElse
                                                                               (fechaIgual(fechasAplicadas, CDate(nodoTrxMes.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrxMes.Attributes("COMPROBANTE").Value.Trim() & "']") Is Nothing) OrElse
                                                                               (fechaIgual(fechasAplicadas, CDate(nodoTrxMes.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrxMes.Attributes("COMPROBANTE").Value.Trim() & "']") IsNot Nothing AndAlso Round(CDec(oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrxMes.Attributes("COMPROBANTE").Value.Trim() & "']").Attributes("Valor").Value)) <> Round(CDec(nodoTrxMes.Attributes("Valor").Value))) OrElse
                                                                               (nodoTrxMes.Attributes("COMPROBANTE").Value.Trim() = "" Or nodoTrxMes.Attributes("COMPROBANTE").Value.Trim() = "0") Then
                                                                                pGSQL = New GSQL(gsConexion)
                                                                                Dim oSqlCmd4 As SqlCommand = pGSQL.crearTransaccion(lFila, sErrorTrx)
                                                                                If oSqlCmd4 Is Nothing Then
                                                                                    pGSQL.closeConnection()
                                                                                    Return Nothing
                                                                                End If
                                                                                bExisteSaldoAFavor = False
                                                                                sIdPrestamoAplicarAnticipado = ""
                                                                                xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", querys1, oSqlCmd4, lFila, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bExisteSaldoAFavor, True, False, False, False, sIdPrestamoAplicarAnticipado, "")
                                                                                bExisteCartera = True
                                                                                If lFila = 0 Then
                                                                                    oSqlCmd4.Transaction.Commit()
                                                                                Else
                                                                                    oIError.addError("Agregar pago " & nodoTrxMes.Attributes("FECHA").Value & " " & oPrstms.Ctivo, "Error:" & lFila & " al agregar pago " & nodoTrxMes.Attributes("FECHA").Value & " prestamo", xRetorno.OuterXml)
                                                                                    oSqlCmd4.Transaction.Rollback()
                                                                                End If
                                                                                oXLocal = prestamo_getTRXCuotaTrx(0, oPrstms.IdPrestamo, oSqlCmd4, True, True)
                                                                                fechasAplicadas.Add(CDate(nodoTrxMes.Attributes("FECHA").Value))
                                                                                If bExisteSaldoAFavor Then
                                                                                    prestamo_updMaracarPagoAnt(bExisteSaldoAFavor, CLng(sIdPrestamoAplicarAnticipado), lFila, sErrorTrx)
                                                                                End If
                                                                                pGSQL.closeConnection()
                                                                            End If
                                                                            If oProceso IsNot Nothing Then
                                                                                nTrasaccionActual = nTrasaccionActual + 1
                                                                                FeChactual = nTrasaccionActual * 100 / cantidadTRXS
                                                                                If FeChactual > oProceso.Avance AndAlso FeChactual <= 100 Then
                                                                                    oProceso.Avance = Convert.ToInt32(FeChactual)
                                                                                    updateProceso(oProceso)
                                                                                End If
                                                                            End If
                                                                    End Select
                                                                End If
                                                        End Select
                                                    End If
                                                End If
                                            End If
                                        Next
                                        ' The window then advances one month whether or not any
                                        ' TRX fell inside it.
                                        dFechaProceso = dFechaProceso.AddMonths(1)
                                        ' The loop ends early only when MoveNext on the iterator
                                        ' re-selected for this window returns False and a DESTINO
                                        ' CARTERA payment set bExisteCartera. Otherwise it runs
                                        ' until dFechaProceso passes dfechahoy.
                                        If Not XIterConc.MoveNext() AndAlso bExisteCartera Then
                                            Exit While
                                        End If
                                    End While

                                    ' Third pass: every TRX dated up to dfechafinanticipadas, in
                                    ' sorted order, stopping at the first later one. Payments,
                                    ' regular GIRO, ADMIN and other types are all handled here.
                                    dFechaProceso = oPrstms.FechaInicial
                                    bEncontrado = True
                                    XIterConc = XnavConc.Select(nodExpConc)
                                    While XIterConc.MoveNext() And bEncontrado
                                        sTrx = XIterConc.Current.OuterXml
                                        nOdoXmlPre.LoadXml(sTrx)
                                        ' The limit is the start date captured before the
                                        ' anticipated-balance posting, not the loan's current
                                        ' FechaInicial.
                                        If CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value) <= dfechafinanticipadas Then
                                            If nOdoXmlPre.DocumentElement.Attributes("TIPO") IsNot Nothing Then
                                                Select Case nOdoXmlPre.DocumentElement.Attributes("TIPO").Value
                                                    Case "PAGO"
                                                        If nOdoXmlPre.DocumentElement.Attributes("FECHA") IsNot Nothing Then
                                                            ' VLR is rounded to a whole number, half to even, so
                                                            ' 1500.5 is sent as 1500 and 1501.5 as 1502.
                                                            querys1 = "<PARAMETROS>" &
                                                                      "<ATRIBUTO ID='FPG'>" & CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value).ToString("yyyy/MM/dd") & "</ATRIBUTO>" &
                                                                      "<ATRIBUTO ID='VLR'>" & Round(CDec(nOdoXmlPre.DocumentElement.Attributes("Valor").Value), 0) & "</ATRIBUTO>" &
                                                                      "<ATRIBUTO ID='REF'>" & nOdoXmlPre.DocumentElement.Attributes("REFERENCIA").Value & "</ATRIBUTO>"
                                                            If nOdoXmlPre.DocumentElement.Attributes("COMPROBANTE") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='COMPROBANTE'>" & nOdoXmlPre.DocumentElement.Attributes("COMPROBANTE").Value & "</ATRIBUTO>"
                                                            If nOdoXmlPre.DocumentElement.Attributes("HONORARIOS") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='HONORARIOS'>" & nOdoXmlPre.DocumentElement.Attributes("HONORARIOS").Value & "</ATRIBUTO>"
                                                            If nOdoXmlPre.DocumentElement.Attributes("FECHAAPL") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='FECHAAPL'>" & nOdoXmlPre.DocumentElement.Attributes("FECHAAPL").Value & "</ATRIBUTO>"
                                                            If nOdoXmlPre.DocumentElement.Attributes("FECHAAPL") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='FECHAAPL'>" & nOdoXmlPre.DocumentElement.Attributes("FECHAAPL").Value & "</ATRIBUTO>"
                                                            ' A TRX-level AMR is sent as both AMR and AMRS.
                                                            ' Without it, both default to 1.
                                                            If nOdoXmlPre.DocumentElement.Attributes("AMR") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='AMR'>" & nOdoXmlPre.DocumentElement.Attributes("AMR").Value & "</ATRIBUTO><ATRIBUTO ID='AMRS'>" & nOdoXmlPre.DocumentElement.Attributes("AMR").Value & "</ATRIBUTO>" Else querys1 &= "<ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO>"
                                                            If nOdoXmlPre.DocumentElement.Attributes("ARET") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='ARET'>" & nOdoXmlPre.DocumentElement.Attributes("ARET").Value & "</ATRIBUTO>" Else querys1 &= "<ATRIBUTO ID='ARET'>1</ATRIBUTO>"
                                                            ' MANUAL and ARET default to 1 when absent, while a
                                                            ' value in the TRX is passed through as it stands.
                                                            If nOdoXmlPre.DocumentElement.Attributes("MANUAL") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='MANUAL'>" & nOdoXmlPre.DocumentElement.Attributes("MANUAL").Value & "</ATRIBUTO>" Else querys1 &= "<ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"
                                                            ' isCuentaOrigen is a ByVal parameter that ORIGEN
                                                            ' overwrites here. A TRX without ORIGEN goes back to
                                                            ' the account passed in, as does each new loan.
                                                            If nOdoXmlPre.DocumentElement.Attributes("ORIGEN") IsNot Nothing Then
                                                                ' Dic09.2016 para validar la cuenta de origen.
                                                                isCuentaOrigen = nOdoXmlPre.DocumentElement.Attributes("ORIGEN").Value
                                                            Else
                                                                isCuentaOrigen = sCuentaOrigenInicial
                                                            End If
                                                            If nOdoXmlPre.DocumentElement.Attributes("FECHAPROC") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='FECHAPROC'>" & nOdoXmlPre.DocumentElement.Attributes("FECHAPROC").Value & "</ATRIBUTO>"
                                                            ' The installment concepts from getCuotaConceptos
                                                            ' are appended last, before PARAMETROS is closed.
                                                            querys1 &= getCuotaConceptos(nOdoXmlPre.DocumentElement)
                                                            querys1 &= "</PARAMETROS>"
                                                            Select Case nOdoXmlPre.DocumentElement.Attributes("REFERENCIA").Value.ToUpper
                                                                ' ANTICIPADO and ANTICIPADO GCG payments post
                                                                ' nothing in this pass, yet they still count towards
                                                                ' progress below.
                                                                Case "ANTICIPADO", "ANTICIPADO GCG"
                                                                ' The listed references are posted as ordinary
                                                                ' payments. The list holds both accented and
                                                                ' unaccented spellings because the match is exact
                                                                ' after ToUpper, and the empty string lets a blank
                                                                ' REFERENCIA through. Any unlisted reference posts
                                                                ' nothing.
                                                                Case "RETANQUEO", "DEBITO", "SINIESTRO", "SINIESTROS", "TERCEROS", "VENTANILLA", "ABONO A CAPITAL", "ABONO CAPITAL", "OTRAS LIBRANZAS", "CONDONACION DE SALDOS", "CONDONACIÓN DE SALDOS", "", "APLICACIÓN DE EXCEDENTE", "APLICACION DE EXCEDENTE", "APLICACIÓN EXCEDENTE", "APLICACION EXCEDENTE", "APLICACIÓN PARCIAL DE INTERESES INICIALES", "APLICACION PARCIAL DE INTERESES INICIALES", "DACION EN PAGO", "TRASLADO SALDOS", "TRASLADO SALDOS RETANQUEO", "CANJE", "CANJE_F", "EFECTIVO", "TRANSFERENCIA", "PAC"
                                                                    If Not fechaIgual(fechasAplicadas, CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value)) OrElse
                                                                       (fechaIgual(fechasAplicadas, CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nOdoXmlPre.DocumentElement.Attributes("COMPROBANTE").Value.Trim() & "']") Is Nothing) Then
                                                                        pGSQL = New GSQL(gsConexion)
                                                                        Dim oSqlCmd5 As SqlCommand = pGSQL.crearTransaccion(lFila, sErrorTrx)
                                                                        If oSqlCmd5 Is Nothing Then
                                                                            pGSQL.closeConnection()
                                                                            Return Nothing
                                                                        End If
                                                                        bExisteSaldoAFavor = False
                                                                        sIdPrestamoAplicarAnticipado = ""
                                                                        ' When the file set CuentaSaldoFavor, it replaces
                                                                        ' the origin account for these payments and
                                                                        ' overrides any ORIGEN read above. The replacement
                                                                        ' remains until a later payment or loan sets it again.
                                                                        If sTipoPagoAPlicarSdoFavor <> "-1" Then
                                                                            isCuentaOrigen = sTipoPagoAPlicarSdoFavor
                                                                        End If
                                                                        ' Ordinary payments in this pass pass False, False,
                                                                        ' False, True as the four flags after
                                                                        ' bExisteSaldoAFavor, and use isCuentaOrigen as
                                                                        ' adjusted above.
                                                                        xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", querys1, oSqlCmd5, lFila, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bExisteSaldoAFavor, False, False, False, True, sIdPrestamoAplicarAnticipado, "")

                                                                        If lFila = 0 Then
                                                                            oSqlCmd5.Transaction.Commit()
                                                                        Else
                                                                            oIError.addError("Agregar pago " & nOdoXmlPre.DocumentElement.Attributes("FECHA").Value & " " & oPrstms.Ctivo, "Error:" & lFila & " al agregar pago " & nOdoXmlPre.DocumentElement.Attributes("FECHA").Value & " prestamo", xRetorno.OuterXml)
                                                                            oSqlCmd5.Transaction.Rollback()
                                                                        End If

                                                                        oXLocal = prestamo_getTRXCuotaTrx(0, oPrstms.IdPrestamo, oSqlCmd5, True, True)
                                                                        fechasAplicadas.Add(CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value))
                                                                        If bExisteSaldoAFavor Then
                                                                            prestamo_updMaracarPagoAnt(bExisteSaldoAFavor, CLng(sIdPrestamoAplicarAnticipado), lFila, sErrorTrx)
                                                                        End If

                                                                        pGSQL.closeConnection()
                                                                    End If

                                                                ' DESTINO CARTERA payments seen by the first pass
                                                                ' come up again here. The duplicate rule, fed by the
                                                                ' dates and journal recorded then, keeps them from
                                                                ' posting twice when their COMPROBANTE is already
                                                                ' journaled.
                                                                Case "DESTINO CARTERA"
                                                                    If Not fechaIgual(fechasAplicadas, CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value)) OrElse
                                                                       (fechaIgual(fechasAplicadas, CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nOdoXmlPre.DocumentElement.Attributes("COMPROBANTE").Value.Trim() & "']") Is Nothing) Then
                                                                        pGSQL = New GSQL(gsConexion)
                                                                        Dim oSqlCmd6 As SqlCommand = pGSQL.crearTransaccion(lFila, sErrorTrx)
                                                                        If oSqlCmd6 Is Nothing Then
                                                                            pGSQL.closeConnection()
                                                                            Return Nothing
                                                                        End If
                                                                        bExisteSaldoAFavor = False
                                                                        sIdPrestamoAplicarAnticipado = ""
                                                                        xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", querys1, oSqlCmd6, lFila, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bExisteSaldoAFavor, True, False, False, False, sIdPrestamoAplicarAnticipado, "")

                                                                        If lFila = 0 Then
                                                                            oSqlCmd6.Transaction.Commit()
                                                                        Else
                                                                            oIError.addError("Agregar pago " & nOdoXmlPre.DocumentElement.Attributes("FECHA").Value & " " & oPrstms.Ctivo, "Error:" & lFila & " al agregar pago " & nOdoXmlPre.DocumentElement.Attributes("FECHA").Value & " prestamo", xRetorno.OuterXml)
                                                                            oSqlCmd6.Transaction.Rollback()
                                                                        End If

                                                                        oXLocal = prestamo_getTRXCuotaTrx(0, oPrstms.IdPrestamo, oSqlCmd6, True, True)
                                                                        fechasAplicadas.Add(CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value))

                                                                        If bExisteSaldoAFavor Then
                                                                            prestamo_updMaracarPagoAnt(bExisteSaldoAFavor, CLng(sIdPrestamoAplicarAnticipado), lFila, sErrorTrx)
                                                                        End If

                                                                        pGSQL.closeConnection()
                                                                    End If
                                                            End Select
                                                            ' Every PAGO with a FECHA in this pass is counted
                                                            ' for progress, including those the duplicate rule
                                                            ' or the reference filter skipped.
                                                            If oProceso IsNot Nothing Then
                                                                nTrasaccionActual = nTrasaccionActual + 1
                                                                FeChactual = nTrasaccionActual * 100 / cantidadTRXS
                                                                If FeChactual > oProceso.Avance AndAlso FeChactual <= 100 Then
                                                                    oProceso.Avance = Convert.ToInt32(FeChactual)
                                                                    updateProceso(oProceso)
                                                                End If
                                                            End If
                                                        End If

                                                    ' A GIRO needs FECHA and CANTICIPADA. CANTICIPADA 0
                                                    ' is posted here, 1 is left to the fourth pass, and
                                                    ' any other value is ignored.
                                                    Case "GIRO"
                                                        If nOdoXmlPre.DocumentElement.Attributes("FECHA") IsNot Nothing AndAlso nOdoXmlPre.DocumentElement.Attributes("CANTICIPADA") IsNot Nothing Then
                                                            If nOdoXmlPre.DocumentElement.Attributes("CANTICIPADA").Value = "0" Then
                                                                ' Valor is rounded to a whole number and SUBTIPO is
                                                                ' read without a presence check, so a GIRO lacking
                                                                ' either raises and fails the loan.
                                                                querys1 = "<PARAMETROS>" &
                                                                          "<ATRIBUTO ID='FPG'>" & CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value).ToString("yyyy/MM/dd") & "</ATRIBUTO>" &
                                                                          "<ATRIBUTO ID='VLR'>" & Round(CDec(nOdoXmlPre.DocumentElement.Attributes("Valor").Value)) & "</ATRIBUTO>" &
                                                                          "<ATRIBUTO ID='AMR'>1</ATRIBUTO>" &
                                                                          "<ATRIBUTO ID='AMRS'>1</ATRIBUTO>" &
                                                                          "<ATRIBUTO ID='REF'>" & nOdoXmlPre.DocumentElement.Attributes("REFERENCIA").Value & "</ATRIBUTO>" &
                                                                          "<ATRIBUTO ID='SUBTIPO'>" & nOdoXmlPre.DocumentElement.Attributes("SUBTIPO").Value & "</ATRIBUTO>" &
                                                                          "<ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"

                                                                If nOdoXmlPre.DocumentElement.Attributes("CONSECUTIVO") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='CONSECUTIVO'>" & nOdoXmlPre.DocumentElement.Attributes("CONSECUTIVO").Value & "</ATRIBUTO>"
                                                                If nOdoXmlPre.DocumentElement.Attributes("CUENTA") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='CUENTA'>" & nOdoXmlPre.DocumentElement.Attributes("CUENTA").Value & "</ATRIBUTO>"

                                                                querys1 &= "</PARAMETROS>"
                                                                ' For GIRO the duplicate rule looks up the journal
                                                                ' by CONSECUTIVO instead of COMPROBANTE, so
                                                                ' CONSECUTIVO must be present when the date was
                                                                ' already applied.
                                                                If Not fechaIgual(fechasAplicadas, CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value)) OrElse
                                                                   (fechaIgual(fechasAplicadas, CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nOdoXmlPre.DocumentElement.Attributes("CONSECUTIVO").Value.Trim() & "']") Is Nothing) Then
                                                                    pGSQL = New GSQL(gsConexion)
                                                                    Dim oSqlCmd7 As SqlCommand = pGSQL.crearTransaccion(lFila, sErrorTrx)
                                                                    If oSqlCmd7 Is Nothing Then
                                                                        pGSQL.closeConnection()
                                                                        Return Nothing
                                                                    End If
                                                                    ' Regular disbursements pass False as the last
                                                                    ' argument of procesarReintegroTRX; the advance ones
                                                                    ' in the fourth pass pass True.
                                                                    xRetorno = CType(procesarReintegroTRX(OCPrestamo, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, querys1, oSqlCmd7, lFila, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, 0, False), XmlDocument)

                                                                    If lFila = 0 Then
                                                                        oSqlCmd7.Transaction.Commit()
                                                                    Else
                                                                        oIError.addError("Agregar giro " & nOdoXmlPre.DocumentElement.Attributes("FECHA").Value & " " & oPrstms.Ctivo, "Error:" & lFila & " al agregar giro " & nOdoXmlPre.DocumentElement.Attributes("FECHA").Value & " prestamo", xRetorno.OuterXml)
                                                                        oSqlCmd7.Transaction.Rollback()
                                                                    End If

                                                                    oXLocal = prestamo_getTRXCuotaTrx(0, oPrstms.IdPrestamo, oSqlCmd7, True, True)
                                                                    fechasAplicadas.Add(CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value))
                                                                    pGSQL.closeConnection()
                                                                End If
                                                                If oProceso IsNot Nothing Then
                                                                    nTrasaccionActual = nTrasaccionActual + 1
                                                                    FeChactual = nTrasaccionActual * 100 / cantidadTRXS
                                                                    If FeChactual > oProceso.Avance AndAlso FeChactual <= 100 Then
                                                                        oProceso.Avance = Convert.ToInt32(FeChactual)
                                                                        updateProceso(oProceso)
                                                                    End If
                                                                End If
                                                            End If
                                                        End If

                                                    ' ADMIN entries change state through
                                                    ' procesarCambioEstadoTRX. They skip the duplicate
                                                    ' rule, do not reload the journal and do not record
                                                    ' their date.
                                                    Case "ADMIN"
                                                        If nOdoXmlPre.DocumentElement.Attributes("FECHA") IsNot Nothing Then
                                                            querys1 = "<PARAMETROS>" &
                                                                      "<ATRIBUTO ID='FPG'>" & CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value).ToString("yyyy/MM/dd") & "</ATRIBUTO>" &
                                                                      "<ATRIBUTO ID='REF'>" & nOdoXmlPre.DocumentElement.Attributes("REFERENCIA").Value & "</ATRIBUTO>" &
                                                                      "<ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"

                                                            If nOdoXmlPre.DocumentElement.Attributes("CONSECUTIVO") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='CONSECUTIVO'>" & nOdoXmlPre.DocumentElement.Attributes("CONSECUTIVO").Value & "</ATRIBUTO>"
                                                            If nOdoXmlPre.DocumentElement.Attributes("ESTADO") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='ESTADO'>" & nOdoXmlPre.DocumentElement.Attributes("ESTADO").Value & "</ATRIBUTO>"
                                                            If nOdoXmlPre.DocumentElement.Attributes("SUBESTADO") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='SUBESTADO'>" & nOdoXmlPre.DocumentElement.Attributes("SUBESTADO").Value & "</ATRIBUTO>"
                                                            querys1 &= "</PARAMETROS>"
                                                            ' The state change gets its own transaction and
                                                            ' connection, committed only when lFila is 0.
                                                            pGSQL = New GSQL(gsConexion)
                                                            Dim oSqlCmd8 As SqlCommand = pGSQL.crearTransaccion(lFila, sErrorTrx)
                                                            If oSqlCmd8 Is Nothing Then
                                                                pGSQL.closeConnection()
                                                                Return Nothing
                                                            End If
                                                            xRetorno = CType(procesarCambioEstadoTRX(OCPrestamo, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, querys1, oSqlCmd8, lFila, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, ""), XmlDocument)
                                                            If lFila = 0 Then
                                                                oSqlCmd8.Transaction.Commit()
                                                            Else
                                                                oIError.addError("Agregar administrativo " & nOdoXmlPre.DocumentElement.Attributes("FECHA").Value & " " & oPrstms.Ctivo, "Error:" & lFila & " al agregar administrativo " & nOdoXmlPre.DocumentElement.Attributes("FECHA").Value & " prestamo", xRetorno.OuterXml)
                                                                oSqlCmd8.Transaction.Rollback()
                                                            End If
                                                            pGSQL.closeConnection()

                                                            If oProceso IsNot Nothing Then
                                                                nTrasaccionActual = nTrasaccionActual + 1
                                                                FeChactual = nTrasaccionActual * 100 / cantidadTRXS
                                                                If FeChactual > oProceso.Avance AndAlso FeChactual <= 100 Then
                                                                    oProceso.Avance = Convert.ToInt32(FeChactual)
                                                                    updateProceso(oProceso)
                                                                End If
                                                            End If
                                                        End If

                                                    Case Else
                                                        xDocC = New XmlDocument
                                                        xDocC.LoadXml(nOdoXmlPre.DocumentElement.OuterXml)
                                                        ' Types no pass handles are copied into their own
                                                        ' document and handed to retomarOtrasTRX together
                                                        ' with the batch-wide oArrayCTRX.
                                                        retomarOtrasTRX(xDocC, oArrayCTRX)
                                                End Select
                                            End If
                                        Else
                                            bEncontrado = False
                                        End If
                                    End While

                                    ' Fourth pass: advance disbursements, GIRO with CANTICIPADA 1,
                                    ' at any date. The walk stops only at a TRX without FECHA.
                                    dFechaProceso = oPrstms.FechaInicial
                                    bEncontrado = True
                                    XIterConc = XnavConc.Select(nodExpConc)
                                    While XIterConc.MoveNext() And bEncontrado
                                        sTrx = XIterConc.Current.OuterXml
                                        nOdoXmlPre.LoadXml(sTrx)

                                        ' Dic 12 de 2015 Se valido si la fecha del nodo como tal existe, de lo contrario
                                        ' no entraba al nodo.
                                        If nOdoXmlPre.DocumentElement.Attributes("FECHA") IsNot Nothing Then
                                            If nOdoXmlPre.DocumentElement.Attributes("TIPO") IsNot Nothing Then
                                                Select Case nOdoXmlPre.DocumentElement.Attributes("TIPO").Value
                                                    Case "GIRO"
                                                        If nOdoXmlPre.DocumentElement.Attributes("FECHA") IsNot Nothing AndAlso nOdoXmlPre.DocumentElement.Attributes("CANTICIPADA") IsNot Nothing Then
                                                            If nOdoXmlPre.DocumentElement.Attributes("CANTICIPADA").Value = "1" Then
                                                                ' On an update run, when fechaMayor reports true for
                                                                ' this date against fechasAplicadas, the advance
                                                                ' disbursement is not posted and the loan's
                                                                ' remaining passes are abandoned.
                                                                If fechaMayor(fechasAplicadas, CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value)) AndAlso tipoProceso.Trim.ToUpper() = "ACTUALIZACION" Then
                                                                    tipoProceso = "CREACION" : giroAnt = False
                                                                    ' Jumping to FinPrestamo skips the monthly causation
                                                                    ' and every later pass for this loan. tipoProceso is
                                                                    ' restored from tipoProcesoLocal when the next loan
                                                                    ' starts.
                                                                    GoTo FinPrestamo
                                                                Else
                                                                    ' An advance disbursement is dated at the loan's
                                                                    ' FechaInicial, converted with the default
                                                                    ' Date-to-String conversion, not the TRX date. Its
                                                                    ' REF is always GIRO ANTICIPADO, whatever REFERENCIA
                                                                    ' says.
                                                                    querys1 = "<PARAMETROS><ATRIBUTO ID='FPG'>" & oPrstms.FechaInicial & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & Round(CDec(nOdoXmlPre.DocumentElement.Attributes("Valor").Value), 0) & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>GIRO ANTICIPADO</ATRIBUTO><ATRIBUTO ID='SUBTIPO'>" & nOdoXmlPre.DocumentElement.Attributes("SUBTIPO").Value & "</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"

                                                                    If nOdoXmlPre.DocumentElement.Attributes("CONSECUTIVO") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='CONSECUTIVO'>" & nOdoXmlPre.DocumentElement.Attributes("CONSECUTIVO").Value & "</ATRIBUTO>"
                                                                    If nOdoXmlPre.DocumentElement.Attributes("CUENTA") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='CUENTA'>" & nOdoXmlPre.DocumentElement.Attributes("CUENTA").Value & "</ATRIBUTO>"

                                                                    querys1 &= "</PARAMETROS>"

                                                                    If Not fechaIgual(fechasAplicadas, CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value)) OrElse
                                                                       (fechaIgual(fechasAplicadas, CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nOdoXmlPre.DocumentElement.Attributes("CONSECUTIVO").Value.Trim() & "']") Is Nothing) Then
                                                                        pGSQL = New GSQL(gsConexion)
                                                                        Dim oSqlCmd9 As SqlCommand = pGSQL.crearTransaccion(lFila, sErrorTrx)
                                                                        If oSqlCmd9 Is Nothing Then
                                                                            pGSQL.closeConnection()
                                                                            Return Nothing
                                                                        End If
                                                                        ' The True last argument is what distinguishes an
                                                                        ' advance reintegro from the regular ones.
                                                                        xRetorno = CType(procesarReintegroTRX(OCPrestamo, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, querys1, oSqlCmd9, lFila, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, 0, True), XmlDocument)

                                                                        If lFila = 0 Then
                                                                            oSqlCmd9.Transaction.Commit()
                                                                        Else
                                                                            oIError.addError("Agregar giro " & nOdoXmlPre.DocumentElement.Attributes("FECHA").Value & " " & oPrstms.Ctivo, "Error:" & lFila & " al agregar giro " & nOdoXmlPre.DocumentElement.Attributes("FECHA").Value & " prestamo", xRetorno.OuterXml)
                                                                            oSqlCmd9.Transaction.Rollback()
                                                                        End If
                                                                        oXLocal = prestamo_getTRXCuotaTrx(0, oPrstms.IdPrestamo, oSqlCmd9, True, True)
                                                                        fechasAplicadas.Add(CDate(nOdoXmlPre.DocumentElement.Attributes("FECHA").Value))
                                                                        pGSQL.closeConnection()
                                                                    End If
                                                                End If
                                                                ' Progress counts every advance GIRO reached here,
                                                                ' posted or skipped by the duplicate rule.
                                                                If oProceso IsNot Nothing Then
                                                                    nTrasaccionActual = nTrasaccionActual + 1
                                                                    FeChactual = nTrasaccionActual * 100 / cantidadTRXS
                                                                    If FeChactual > oProceso.Avance AndAlso FeChactual <= 100 Then
                                                                        oProceso.Avance = Convert.ToInt32(FeChactual)
                                                                        updateProceso(oProceso)
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                End Select
                                            End If
                                        Else
                                            bEncontrado = False
                                        End If
                                    End While

                                    ' Fifth pass: month-by-month windows from one month after the
                                    ' start date up to the cut-off. Every TRX type is handled, and
                                    ' each window ends by posting the favorable balance and the
                                    ' causation.
                                    dFechaGiro = System.DateTime.Now
                                    bExisteCartera = False
                                    dfechaFinohasta = System.DateTime.Now
                                    dFechaProceso = dfechafinanticipadas.AddMonths(1)
                                    ' dFechaBase holds FechaInicial as it stood before the second
                                    ' pass. If the calls since then changed the loan's
                                    ' FechaInicial, the windows start one month after the new date
                                    ' instead.
                                    If dFechaBase <> oPrstms.FechaInicial Then
                                        dFechaProceso = oPrstms.FechaInicial.AddMonths(1)
                                    End If

                                    ' The window test and the early exit are the same as in the
                                    ' second pass, but here bExisteCartera is also set by any PAGO
                                    ' in a window and by posted regular GIROs.
                                    While dFechaProceso <= dfechahoy
                                        XIterConc = XnavConc.Select(nodExpConc)
                                        sTxtCadena = "<TRXS>"
                                        xTrxs = New XmlDocument
                                        ' xTrxs is rebuilt for every window from the sorted
                                        ' iterator, so TRX within a window are handled in date
                                        ' order, unlike the second pass.
                                        For Each oTrx As Object In XIterConc
                                            sTxtCadena += oTrx.OuterXML
                                        Next
                                        sTxtCadena &= "</TRXS>"
                                        xTrxs.LoadXml(sTxtCadena)
                                        For Each nodoTrx As XmlNode In xTrxs.SelectNodes("TRXS/TRX")
                                            If nodoTrx.Attributes("FECHA") IsNot Nothing Then
                                                If CDate(nodoTrx.Attributes("FECHA").Value) > dFechaProceso.AddMonths(-1) AndAlso CDate(nodoTrx.Attributes("FECHA").Value) <= dFechaProceso Then
                                                    If nodoTrx.Attributes("TIPO") IsNot Nothing Then
                                                        Select Case nodoTrx.Attributes("TIPO").Value
                                                            Case "PAGO"
                                                                If nodoTrx.Attributes("FECHA") IsNot Nothing Then
                                                                    querys1 = "<PARAMETROS>" &
                                                                              "<ATRIBUTO ID='FPG'>" & CDate(nodoTrx.Attributes("FECHA").Value).ToString("yyyy/MM/dd") & "</ATRIBUTO>" &
                                                                              "<ATRIBUTO ID='VLR'>" & Round(CDec(nodoTrx.Attributes("Valor").Value)) & "</ATRIBUTO>" &
                                                                              "<ATRIBUTO ID='REF'>" & nodoTrx.Attributes("REFERENCIA").Value & "</ATRIBUTO>"
                                                                    If nodoTrx.Attributes("COMPROBANTE") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='COMPROBANTE'>" & nodoTrx.Attributes("COMPROBANTE").Value & "</ATRIBUTO>"
                                                                    If nodoTrx.Attributes("HONORARIOS") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='HONORARIOS'>" & nodoTrx.Attributes("HONORARIOS").Value & "</ATRIBUTO>"
                                                                    If nodoTrx.Attributes("FECHAAPL") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='FECHAAPL'>" & nodoTrx.Attributes("FECHAAPL").Value & "</ATRIBUTO>"
                                                                    If nodoTrx.Attributes("AMR") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='AMR'>" & nodoTrx.Attributes("AMR").Value & "</ATRIBUTO><ATRIBUTO ID='AMRS'>" & nodoTrx.Attributes("AMR").Value & "</ATRIBUTO>" Else querys1 &= "<ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO>"
                                                                    If nodoTrx.Attributes("ARET") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='ARET'>" & nodoTrx.Attributes("ARET").Value & "</ATRIBUTO>" Else querys1 &= "<ATRIBUTO ID='ARET'>1</ATRIBUTO>"
                                                                    If nodoTrx.Attributes("FECHAPROC") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='FECHAPROC'>" & nodoTrx.Attributes("FECHAPROC").Value & "</ATRIBUTO>"
                                                                    If nodoTrx.Attributes("MANUAL") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='MANUAL'>" & nodoTrx.Attributes("MANUAL").Value & "</ATRIBUTO>" Else querys1 &= "<ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"
                                                                    ' As in the third pass, ORIGEN sets the origin
                                                                    ' account for this payment and its absence restores
                                                                    ' the caller's account. CuentaSaldoFavor is not
                                                                    ' applied in this pass.
                                                                    If nodoTrx.Attributes("ORIGEN") IsNot Nothing Then
                                                                        ' Dic 09.2016 para validar la cuenta origen
                                                                        isCuentaOrigen = nodoTrx.Attributes("ORIGEN").Value
                                                                    Else
                                                                        isCuentaOrigen = sCuentaOrigenInicial
                                                                    End If
                                                                    querys1 &= getCuotaConceptos(nodoTrx)
                                                                    querys1 &= "</PARAMETROS>"
                                                                    ' The reference lists match those of the third pass:
                                                                    ' ANTICIPADO posts nothing, the listed references
                                                                    ' post as ordinary payments, and DESTINO CARTERA
                                                                    ' uses its own flag set.
                                                                    Select Case nodoTrx.Attributes("REFERENCIA").Value.ToUpper
                                                                        Case "ANTICIPADO", "ANTICIPADO GCG"
                                                                        Case "RETANQUEO", "DEBITO", "SINIESTRO", "SINIESTROS", "TERCEROS", "VENTANILLA", "ABONO A CAPITAL", "ABONO CAPITAL", "OTRAS LIBRANZAS", "CONDONACION DE SALDOS", "CONDONACIÓN DE SALDOS", "", "APLICACIÓN DE EXCEDENTE", "APLICACION DE EXCEDENTE", "APLICACIÓN EXCEDENTE", "APLICACION EXCEDENTE", "APLICACIÓN PARCIAL DE INTERESES INICIALES", "APLICACION PARCIAL DE INTERESES INICIALES", "DACION EN PAGO", "TRASLADO SALDOS", "TRASLADO SALDOS RETANQUEO", "CANJE", "CANJE_F", "EFECTIVO", "TRANSFERENCIA", "PAC"
                                                                            ' Ordinary payments use the extended duplicate rule
                                                                            ' here: a rounded value mismatch or a blank or "0"
                                                                            ' COMPROBANTE also forces a posting.
                                                                            If Not fechaIgual(fechasAplicadas, CDate(nodoTrx.Attributes("FECHA").Value)) OrElse
                                                                               (fechaIgual(fechasAplicadas, CDate(nodoTrx.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrx.Attributes("COMPROBANTE").Value.Trim() & "']") Is Nothing) OrElse
                                                                               (fechaIgual(fechasAplicadas, CDate(nodoTrx.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrx.Attributes("COMPROBANTE").Value.Trim() & "']") IsNot Nothing AndAlso Round(CDec(oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrx.Attributes("COMPROBANTE").Value.Trim() & "']").Attributes("Valor").Value)) <> Round(CDec(nodoTrx.Attributes("Valor").Value))) OrElse
                                                                               (nodoTrx.Attributes("COMPROBANTE").Value.Trim() = "" Or nodoTrx.Attributes("COMPROBANTE").Value.Trim() = "0") Then
                                                                                pGSQL = New GSQL(gsConexion)
                                                                                Dim oSqlCmd10 As SqlCommand = pGSQL.crearTransaccion(lFila, sErrorTrx)
                                                                                If oSqlCmd10 Is Nothing Then
                                                                                    pGSQL.closeConnection()
                                                                                    Return Nothing
                                                                                End If
                                                                                bExisteSaldoAFavor = False
                                                                                sIdPrestamoAplicarAnticipado = ""
                                                                                ' Ordinary payments in the monthly pass pass False
                                                                                ' for all four flags after bExisteSaldoAFavor.
                                                                                xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", querys1, oSqlCmd10, lFila, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bExisteSaldoAFavor, False, False, False, False, sIdPrestamoAplicarAnticipado, "")

                                                                                If lFila = 0 Then
                                                                                    oSqlCmd10.Transaction.Commit()
                                                                                Else
                                                                                    oIError.addError("Agregar pago " & nodoTrx.Attributes("FECHA").Value & " " & oPrstms.Ctivo, "Error:" & lFila & " al agregar pago " & nodoTrx.Attributes("FECHA").Value & " prestamo", xRetorno.OuterXml)
                                                                                    oSqlCmd10.Transaction.Rollback()
                                                                                End If

                                                                                oXLocal = prestamo_getTRXCuotaTrx(0, oPrstms.IdPrestamo, oSqlCmd10, True, True)
                                                                                fechasAplicadas.Add(CDate(nodoTrx.Attributes("FECHA").Value))
                                                                                If bExisteSaldoAFavor Then
                                                                                    prestamo_updMaracarPagoAnt(bExisteSaldoAFavor, CLng(sIdPrestamoAplicarAnticipado), lFila, sErrorTrx)
                                                                                End If

                                                                                pGSQL.closeConnection()
                                                                            End If

                                                                        Case "DESTINO CARTERA"
                                                                            ' DESTINO CARTERA uses the same extended duplicate
                                                                            ' rule as the ordinary references above.
                                                                            If Not fechaIgual(fechasAplicadas, CDate(nodoTrx.Attributes("FECHA").Value)) OrElse
                                                                               (fechaIgual(fechasAplicadas, CDate(nodoTrx.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrx.Attributes("COMPROBANTE").Value.Trim() & "']") Is Nothing) OrElse
                                                                               (fechaIgual(fechasAplicadas, CDate(nodoTrx.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrx.Attributes("COMPROBANTE").Value.Trim() & "']") IsNot Nothing AndAlso Round(CDec(oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrx.Attributes("COMPROBANTE").Value.Trim() & "']").Attributes("Valor").Value)) <> Round(CDec(nodoTrx.Attributes("Valor").Value))) OrElse
                                                                               (nodoTrx.Attributes("COMPROBANTE").Value.Trim() = "" Or nodoTrx.Attributes("COMPROBANTE").Value.Trim() = "0") Then
                                                                                pGSQL = New GSQL(gsConexion)
                                                                                Dim oSqlCmd11 As SqlCommand = pGSQL.crearTransaccion(lFila, sErrorTrx)
                                                                                If oSqlCmd11 Is Nothing Then
                                                                                    pGSQL.closeConnection()
                                                                                    Return Nothing
                                                                                End If
                                                                                bExisteSaldoAFavor = False
                                                                                sIdPrestamoAplicarAnticipado = ""
                                                                                xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", querys1, oSqlCmd11, lFila, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bExisteSaldoAFavor, True, False, False, False, sIdPrestamoAplicarAnticipado, "")

                                                                                If lFila = 0 Then
                                                                                    oSqlCmd11.Transaction.Commit()
                                                                                Else
                                                                                    oIError.addError("Agregar pago " & nodoTrx.Attributes("FECHA").Value & " " & oPrstms.Ctivo, "Error:" & lFila & " al agregar pago " & nodoTrx.Attributes("FECHA").Value & " prestamo", xRetorno.OuterXml)
                                                                                    oSqlCmd11.Transaction.Rollback()
                                                                                End If

                                                                                oXLocal = prestamo_getTRXCuotaTrx(0, oPrstms.IdPrestamo, oSqlCmd11, True, True)
                                                                                fechasAplicadas.Add(CDate(nodoTrx.Attributes("FECHA").Value))

                                                                                If bExisteSaldoAFavor Then
                                                                                    prestamo_updMaracarPagoAnt(bExisteSaldoAFavor, CLng(sIdPrestamoAplicarAnticipado), lFila, sErrorTrx)
                                                                                End If

                                                                                pGSQL.closeConnection()
                                                                            End If
                                                                    End Select
                                                                    ' Any PAGO inside the window sets bExisteCartera,
                                                                    ' posted or not, which allows the early exit once
                                                                    ' the iterator is exhausted.
                                                                    bExisteCartera = True
                                                                    If oProceso IsNot Nothing Then
                                                                        nTrasaccionActual = nTrasaccionActual + 1
                                                                        FeChactual = nTrasaccionActual * 100 / cantidadTRXS
                                                                        If FeChactual > oProceso.Avance AndAlso FeChactual <= 100 Then
                                                                            oProceso.Avance = Convert.ToInt32(FeChactual)
                                                                            updateProceso(oProceso)
                                                                        End If
                                                                    End If
                                                                End If

                                                            Case "GIRO"
                                                                If nodoTrx.Attributes("FECHA") IsNot Nothing AndAlso nodoTrx.Attributes("CANTICIPADA") IsNot Nothing Then
                                                                    ' Regular disbursements in a window send REF GIRO
                                                                    ' instead of the TRX's REFERENCIA, with Valor
                                                                    ' rounded to a whole number.
                                                                    If nodoTrx.Attributes("CANTICIPADA").Value = "0" Then
                                                                        querys1 = "<PARAMETROS><ATRIBUTO ID='FPG'>" & CDate(nodoTrx.Attributes("FECHA").Value).ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & Round(CDec(nodoTrx.Attributes("Valor").Value), 0) & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>GIRO</ATRIBUTO><ATRIBUTO ID='SUBTIPO'>" & nodoTrx.Attributes("SUBTIPO").Value & "</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"
                                                                        If nodoTrx.Attributes("CONSECUTIVO") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='CONSECUTIVO'>" & nodoTrx.Attributes("CONSECUTIVO").Value & "</ATRIBUTO>"
                                                                        If nodoTrx.Attributes("CUENTA") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='CUENTA'>" & nodoTrx.Attributes("CUENTA").Value & "</ATRIBUTO>"
                                                                        querys1 &= "</PARAMETROS>"
                                                                        ' For GIRO the extended duplicate rule keys on
                                                                        ' CONSECUTIVO: a rounded value mismatch or a blank
                                                                        ' or "0" CONSECUTIVO forces a posting.
                                                                        If Not fechaIgual(fechasAplicadas, CDate(nodoTrx.Attributes("FECHA").Value)) OrElse
                                                                           (fechaIgual(fechasAplicadas, CDate(nodoTrx.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrx.Attributes("CONSECUTIVO").Value.Trim() & "']") Is Nothing) OrElse
                                                                           (fechaIgual(fechasAplicadas, CDate(nodoTrx.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrx.Attributes("CONSECUTIVO").Value.Trim() & "']") IsNot Nothing AndAlso Round(CDec(oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrx.Attributes("CONSECUTIVO").Value.Trim() & "']").Attributes("Valor").Value)) <> Round(CDec(nodoTrx.Attributes("Valor").Value))) OrElse
                                                                           (nodoTrx.Attributes("CONSECUTIVO").Value.Trim() = "" Or nodoTrx.Attributes("CONSECUTIVO").Value.Trim() = "0") Then
                                                                            pGSQL = New GSQL(gsConexion)
                                                                            Dim oSqlCmd12 As SqlCommand = pGSQL.crearTransaccion(lFila, sErrorTrx)
                                                                            If oSqlCmd12 Is Nothing Then
                                                                                pGSQL.closeConnection()
                                                                                Return Nothing
                                                                            End If
                                                                            ' The reintegro acts on OCPrestamo, which still
                                                                            ' points at this loan.
                                                                            xRetorno = CType(procesarReintegroTRX(OCPrestamo, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, querys1, oSqlCmd12, lFila, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, 0, False), XmlDocument)
                                                                            If lFila = 0 Then
                                                                                oSqlCmd12.Transaction.Commit()
                                                                            Else
                                                                                oIError.addError("Agregar giro " & nodoTrx.Attributes("FECHA").Value & " " & oPrstms.Ctivo, "Error:" & lFila & " al agregar giro " & nodoTrx.Attributes("FECHA").Value & " prestamo", xRetorno.OuterXml)
                                                                                oSqlCmd12.Transaction.Rollback()
                                                                            End If
                                                                            oXLocal = prestamo_getTRXCuotaTrx(0, oPrstms.IdPrestamo, oSqlCmd12, True, True)
                                                                            fechasAplicadas.Add(CDate(nodoTrx.Attributes("FECHA").Value))
                                                                            ' Unlike PAGO, a GIRO sets bExisteCartera only when
                                                                            ' it was actually posted.
                                                                            bExisteCartera = True
                                                                            pGSQL.closeConnection()
                                                                        End If
                                                                        If oProceso IsNot Nothing Then
                                                                            nTrasaccionActual = nTrasaccionActual + 1
                                                                            FeChactual = nTrasaccionActual * 100 / cantidadTRXS
                                                                            If FeChactual > oProceso.Avance AndAlso FeChactual <= 100 Then
                                                                                oProceso.Avance = Convert.ToInt32(FeChactual)
                                                                                updateProceso(oProceso)
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If

                                                            ' ADMIN entries in a window behave as in the third
                                                            ' pass: a state change in its own transaction, with
                                                            ' no duplicate rule and no journal reload.
                                                            Case "ADMIN"
                                                                If nodoTrx.Attributes("FECHA") IsNot Nothing Then
                                                                    querys1 = "<PARAMETROS><ATRIBUTO ID='FPG'>" & CDate(nodoTrx.Attributes("FECHA").Value).ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='REF'>" & nodoTrx.Attributes("REFERENCIA").Value & "</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"
                                                                    If nodoTrx.Attributes("CONSECUTIVO") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='CONSECUTIVO'>" & nodoTrx.Attributes("CONSECUTIVO").Value & "</ATRIBUTO>"
                                                                    If nodoTrx.Attributes("ESTADO") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='ESTADO'>" & nodoTrx.Attributes("ESTADO").Value & "</ATRIBUTO>"
                                                                    If nodoTrx.Attributes("SUBESTADO") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='SUBESTADO'>" & nodoTrx.Attributes("SUBESTADO").Value & "</ATRIBUTO>"
                                                                    querys1 &= "</PARAMETROS>"
                                                                    pGSQL = New GSQL(gsConexion)
                                                                    Dim oSqlCmd13 As SqlCommand = pGSQL.crearTransaccion(lFila, sErrorTrx)
                                                                    If oSqlCmd13 Is Nothing Then
                                                                        pGSQL.closeConnection()
                                                                        Return Nothing
                                                                    End If
                                                                    xRetorno = CType(procesarCambioEstadoTRX(OCPrestamo, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, querys1, oSqlCmd13, lFila, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, ""), XmlDocument)
                                                                    If lFila = 0 Then
                                                                        oSqlCmd13.Transaction.Commit()
                                                                    Else
                                                                        oIError.addError("Agregar administrativo " & nodoTrx.Attributes("FECHA").Value & " " & oPrstms.Ctivo, "Error:" & lFila & " al agregar administrativo " & nodoTrx.Attributes("FECHA").Value & " prestamo", xRetorno.OuterXml)
                                                                        oSqlCmd13.Transaction.Rollback()
                                                                    End If
                                                                    pGSQL.closeConnection()
                                                                    If oProceso IsNot Nothing Then
                                                                        nTrasaccionActual = nTrasaccionActual + 1
                                                                        FeChactual = nTrasaccionActual * 100 / cantidadTRXS
                                                                        If FeChactual > oProceso.Avance AndAlso FeChactual <= 100 Then
                                                                            oProceso.Avance = Convert.ToInt32(FeChactual)
                                                                            updateProceso(oProceso)
                                                                        End If
                                                                    End If
                                                                End If

                                                            ' Unhandled TIPO values in the window go to
                                                            ' retomarOtrasTRX, the same as in the third pass.
                                                            Case Else
                                                                xDocC = New XmlDocument
                                                                xDocC.LoadXml(nodoTrx.OuterXml)
                                                                retomarOtrasTRX(xDocC, oArrayCTRX)
                                                        End Select
                                                    End If
                                                End If
                                            End If
                                        Next

                                        ' After the window's TRX, a loan whose IdEstado is not
                                        ' TERMINADO gets one closing transaction with the
                                        ' favorable balance posting and the month's causation.
                                        pGSQL = New GSQL(gsConexion)
                                        If oPrstms.IdEstado.Trim().ToUpper() <> "TERMINADO" Then
                                            Dim oSqlCmd14 As SqlCommand = pGSQL.crearTransaccion(lFila, sErrorTrx)
                                            If oSqlCmd14 Is Nothing Then
                                                pGSQL.closeConnection()
                                                Return Nothing
                                            End If
                                            ' APLSALDOS posts the loan's current favorable
                                            ' balance, rounded to two decimals, at the window end
                                            ' date. A balance of 1234.567 is sent as 1234.57.
                                            querys1 = "<PARAMETROS><ATRIBUTO ID='FPG'>" & dFechaProceso.ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & Round(oPrstms.PRSTMSSALDOS.SaldoAFavor, 2) & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>APLSALDOS</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO></PARAMETROS>"
                                            bExisteSaldoAFavor = False
                                            sIdPrestamoAplicarAnticipado = ""
                                            ' The True in the eighth argument is used only by this
                                            ' balance posting; no other procesarPagoTrx call
                                            ' passes it.
                                            procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", querys1, oSqlCmd14, lFila, True, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bExisteSaldoAFavor, False, False, False, False, sIdPrestamoAplicarAnticipado, "")
                                            ' lFilaSaldo keeps the balance posting's status
                                            ' because procesarCausarTrx overwrites lFila. For
                                            ' example, a balance status of 3 followed by a
                                            ' causation status of 0 restores lFila to 3 and rolls
                                            ' both back.
                                            Dim lFilaSaldo As Long = lFila
                                            ' Causation shares the transaction with the
                                            ' favorable-balance posting, and the commit requires
                                            ' both calls to succeed.
                                            procesarCausarTrx(dFechaProceso, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", oSqlCmd14, lFila, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen)
                                            If lFilaSaldo <> 0 Then lFila = lFilaSaldo
                                            If lFila = 0 Then
                                                oSqlCmd14.Transaction.Commit()
                                            Else
                                                oIError.addError("Agregar pago " & dFechaProceso.ToString("yyyy/MM/dd") & " " & oPrstms.Ctivo, "Error:" & lFila & " al agregar pago " & dFechaProceso.ToString("yyyy/MM/dd") & " prestamo", xRetorno.OuterXml)
                                                oSqlCmd14.Transaction.Rollback()
                                            End If
                                            ' The marking of an anticipated payment for another
                                            ' loan runs after the closing transaction ends, on its
                                            ' own.
                                            If bExisteSaldoAFavor Then
                                                prestamo_updMaracarPagoAnt(bExisteSaldoAFavor, CLng(sIdPrestamoAplicarAnticipado), lFila, sErrorTrx)
                                            End If
                                            pGSQL.closeConnection()
                                        End If
                                        ' The window advances one month and the loop applies the
                                        ' same early exit test as the second pass.
                                        dFechaProceso = dFechaProceso.AddMonths(1)
                                        If Not XIterConc.MoveNext() AndAlso bExisteCartera Then
                                            Exit While
                                        End If
                                    End While

                                    ' Sixth pass: the one window ending at the final
                                    ' dFechaProceso. After a normal loop end this is the first
                                    ' window end beyond the cut-off, so it holds the cut-off date
                                    ' itself and any later TRX up to that window end.
                                    XIterConc = XnavConc.Select(nodExpConc)
                                    sTxtCadena = "<TRXS>"
                                    xTrxs = New XmlDocument
                                    For Each oTrx As Object In XIterConc
                                        sTxtCadena += oTrx.OuterXML
                                    Next
                                    sTxtCadena &= "</TRXS>"
                                    xTrxs.LoadXml(sTxtCadena)
                                    For Each nodoTrxFinal As XmlNode In xTrxs.SelectNodes("TRXS/TRX")
                                        If nodoTrxFinal.Attributes("FECHA") IsNot Nothing Then
                                            ' The window bounds match the monthly passes: after
                                            ' one month before dFechaProceso, up to and including
                                            ' dFechaProceso.
                                            If CDate(nodoTrxFinal.Attributes("FECHA").Value) > dFechaProceso.AddMonths(-1) AndAlso CDate(nodoTrxFinal.Attributes("FECHA").Value) <= dFechaProceso Then
                                                If nodoTrxFinal.Attributes("TIPO") IsNot Nothing Then
                                                    Select Case nodoTrxFinal.Attributes("TIPO").Value
                                                        Case "PAGO"
                                                            If nodoTrxFinal.Attributes("FECHA") IsNot Nothing Then
                                                                If Not fechaIgual(fechasAplicadas, CDate(nodoTrxFinal.Attributes("FECHA").Value)) OrElse
                                                                   (fechaIgual(fechasAplicadas, CDate(nodoTrxFinal.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrxFinal.Attributes("COMPROBANTE").Value.Trim() & "']") Is Nothing) OrElse
                                                                   (fechaIgual(fechasAplicadas, CDate(nodoTrxFinal.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrxFinal.Attributes("COMPROBANTE").Value.Trim() & "']") IsNot Nothing AndAlso Round(CDec(oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrxFinal.Attributes("COMPROBANTE").Value.Trim() & "']").Attributes("Valor").Value)) <> Round(CDec(nodoTrxFinal.Attributes("Valor").Value))) OrElse
                                                                   (nodoTrxFinal.Attributes("COMPROBANTE").Value.Trim() = "" Or nodoTrxFinal.Attributes("COMPROBANTE").Value.Trim() = "0") Then
                                                                    ' The payment transaction is opened before the
                                                                    ' reference is known, so an ANTICIPADO payment
                                                                    ' commits or rolls back an empty transaction
                                                                    ' according to the lFila that crearTransaccion left.
                                                                    pGSQL = New GSQL(gsConexion)
                                                                    Dim oSqlCmd15 As SqlCommand = pGSQL.crearTransaccion(lFila, sErrorTrx)
                                                                    If oSqlCmd15 Is Nothing Then
                                                                        pGSQL.closeConnection()
                                                                        Return Nothing
                                                                    End If
                                                                    ' VLR is rounded to a whole number; optional
                                                                    ' attributes are added only when present, and AMR,
                                                                    ' ARET and MANUAL default to 1.
                                                                    querys1 = "<PARAMETROS><ATRIBUTO ID='FPG'>" & CDate(nodoTrxFinal.Attributes("FECHA").Value).ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & Round(CDec(nodoTrxFinal.Attributes("Valor").Value), 0) & "</ATRIBUTO><ATRIBUTO ID='REF'>" & nodoTrxFinal.Attributes("REFERENCIA").Value & "</ATRIBUTO>"
                                                                    If nodoTrxFinal.Attributes("COMPROBANTE") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='COMPROBANTE'>" & nodoTrxFinal.Attributes("COMPROBANTE").Value & "</ATRIBUTO>"
                                                                    If nodoTrxFinal.Attributes("HONORARIOS") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='HONORARIOS'>" & nodoTrxFinal.Attributes("HONORARIOS").Value & "</ATRIBUTO>"
                                                                    If nodoTrxFinal.Attributes("FECHAAPL") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='FECHAAPL'>" & nodoTrxFinal.Attributes("FECHAAPL").Value & "</ATRIBUTO>"
                                                                    If nodoTrxFinal.Attributes("FECHAPROC") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='FECHAPROC'>" & nodoTrxFinal.Attributes("FECHAPROC").Value & "</ATRIBUTO>"
                                                                    If nodoTrxFinal.Attributes("ARET") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='ARET'>" & nodoTrxFinal.Attributes("ARET").Value & "</ATRIBUTO>" Else querys1 &= "<ATRIBUTO ID='ARET'>1</ATRIBUTO>"
                                                                    If nodoTrxFinal.Attributes("AMR") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='AMR'>" & nodoTrxFinal.Attributes("AMR").Value & "</ATRIBUTO><ATRIBUTO ID='AMRS'>" & nodoTrxFinal.Attributes("AMR").Value & "</ATRIBUTO>" Else querys1 &= "<ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO>"
                                                                    If nodoTrxFinal.Attributes("MANUAL") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='MANUAL'>" & nodoTrxFinal.Attributes("MANUAL").Value & "</ATRIBUTO>" Else querys1 &= "<ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"
                                                                    ' ORIGEN sets the origin account for this payment;
                                                                    ' without it the caller's account is restored.
                                                                    If nodoTrxFinal.Attributes("ORIGEN") IsNot Nothing Then isCuentaOrigen = nodoTrxFinal.Attributes("ORIGEN").Value Else isCuentaOrigen = sCuentaOrigenInicial
                                                                    querys1 &= getCuotaConceptos(nodoTrxFinal)
                                                                    querys1 &= "</PARAMETROS>"
                                                                    Select Case nodoTrxFinal.Attributes("REFERENCIA").Value.ToUpper
                                                                        ' ANTICIPADO references post nothing, the listed
                                                                        ' references post as ordinary payments, and DESTINO
                                                                        ' CARTERA uses its usual flags.
                                                                        Case "ANTICIPADO", "ANTICIPADO GCG"
                                                                        Case "RETANQUEO", "DEBITO", "SINIESTRO", "SINIESTROS", "TERCEROS", "VENTANILLA", "ABONO A CAPITAL", "ABONO CAPITAL", "OTRAS LIBRANZAS", "CONDONACION DE SALDOS", "CONDONACIÓN DE SALDOS", "", "APLICACIÓN DE EXCEDENTE", "APLICACION DE EXCEDENTE", "APLICACIÓN EXCEDENTE", "APLICACION EXCEDENTE", "APLICACIÓN PARCIAL DE INTERESES INICIALES", "APLICACION PARCIAL DE INTERESES INICIALES", "DACION EN PAGO", "TRASLADO SALDOS", "TRASLADO SALDOS RETANQUEO", "CANJE", "CANJE_F", "EFECTIVO", "TRANSFERENCIA", "PAC"
                                                                            bExisteSaldoAFavor = False
                                                                            sIdPrestamoAplicarAnticipado = ""
                                                                            ' Ordinary payments in the last two passes pass
                                                                            ' False, True, True, False as the four flags after
                                                                            ' bExisteSaldoAFavor.
                                                                            xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", querys1, oSqlCmd15, lFila, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bExisteSaldoAFavor, False, True, True, False, sIdPrestamoAplicarAnticipado, "")
                                                                        Case "DESTINO CARTERA"
                                                                            bExisteSaldoAFavor = False
                                                                            sIdPrestamoAplicarAnticipado = ""
                                                                            xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", querys1, oSqlCmd15, lFila, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bExisteSaldoAFavor, True, False, False, False, sIdPrestamoAplicarAnticipado, "")
                                                                    End Select
                                                                    ' Payments in this pass do not reload oXLocal or
                                                                    ' record their dates. The duplicate rule for later
                                                                    ' TRX here sees the journal and dates as the fifth
                                                                    ' pass left them.
                                                                    If lFila = 0 Then
                                                                        oSqlCmd15.Transaction.Commit()
                                                                    Else
                                                                        oIError.addError("Agregar pago " & nodoTrxFinal.Attributes("FECHA").Value & " " & oPrstms.Ctivo, "Error:" & lFila & " al agregar pago " & nodoTrxFinal.Attributes("FECHA").Value & " prestamo", xRetorno.OuterXml)
                                                                        oSqlCmd15.Transaction.Rollback()
                                                                    End If
                                                                    If bExisteSaldoAFavor Then
                                                                        prestamo_updMaracarPagoAnt(bExisteSaldoAFavor, CLng(sIdPrestamoAplicarAnticipado), lFila, sErrorTrx)
                                                                    End If
                                                                    pGSQL.closeConnection()
                                                                End If
                                                                If oProceso IsNot Nothing Then
                                                                    nTrasaccionActual = nTrasaccionActual + 1
                                                                    FeChactual = nTrasaccionActual * 100 / cantidadTRXS
                                                                    If FeChactual > oProceso.Avance AndAlso FeChactual <= 100 Then
                                                                        oProceso.Avance = Convert.ToInt32(FeChactual)
                                                                        updateProceso(oProceso)
                                                                    End If
                                                                End If
                                                            End If

                                                        ' Regular disbursements in this window follow the
                                                        ' fifth pass's rules, including the journal reload
                                                        ' and date recording.
                                                        Case "GIRO"
                                                            If nodoTrxFinal.Attributes("FECHA") IsNot Nothing AndAlso nodoTrxFinal.Attributes("CANTICIPADA") IsNot Nothing Then
                                                                If nodoTrxFinal.Attributes("CANTICIPADA").Value = "0" Then
                                                                    querys1 = "<PARAMETROS><ATRIBUTO ID='FPG'>" & CDate(nodoTrxFinal.Attributes("FECHA").Value).ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & Round(CDec(nodoTrxFinal.Attributes("Valor").Value), 0) & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>GIRO</ATRIBUTO><ATRIBUTO ID='SUBTIPO'>" & nodoTrxFinal.Attributes("SUBTIPO").Value & "</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"
                                                                    If nodoTrxFinal.Attributes("CONSECUTIVO") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='CONSECUTIVO'>" & nodoTrxFinal.Attributes("CONSECUTIVO").Value & "</ATRIBUTO>"
                                                                    If nodoTrxFinal.Attributes("CUENTA") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='CUENTA'>" & nodoTrxFinal.Attributes("CUENTA").Value & "</ATRIBUTO>"
                                                                    querys1 &= "</PARAMETROS>"
                                                                    If Not fechaIgual(fechasAplicadas, CDate(nodoTrxFinal.Attributes("FECHA").Value)) OrElse
                                                                       (fechaIgual(fechasAplicadas, CDate(nodoTrxFinal.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrxFinal.Attributes("CONSECUTIVO").Value.Trim() & "']") Is Nothing) OrElse
                                                                       (fechaIgual(fechasAplicadas, CDate(nodoTrxFinal.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrxFinal.Attributes("CONSECUTIVO").Value.Trim() & "']") IsNot Nothing AndAlso Round(CDec(oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrxFinal.Attributes("CONSECUTIVO").Value.Trim() & "']").Attributes("Valor").Value)) <> Round(CDec(nodoTrxFinal.Attributes("Valor").Value))) OrElse
                                                                       (nodoTrxFinal.Attributes("CONSECUTIVO").Value.Trim() = "" Or nodoTrxFinal.Attributes("CONSECUTIVO").Value.Trim() = "0") Then
                                                                        pGSQL = New GSQL(gsConexion)
                                                                        Dim oSqlCmd16 As SqlCommand = pGSQL.crearTransaccion(lFila, sErrorTrx)
                                                                        If oSqlCmd16 Is Nothing Then
                                                                            pGSQL.closeConnection()
                                                                            Return Nothing
                                                                        End If
                                                                        xRetorno = CType(procesarReintegroTRX(OCPrestamo, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, querys1, oSqlCmd16, lFila, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, 0, False), XmlDocument)
                                                                        If lFila = 0 Then
                                                                            oSqlCmd16.Transaction.Commit()
                                                                        Else
                                                                            oIError.addError("Agregar giro " & nodoTrxFinal.Attributes("FECHA").Value & " " & oPrstms.Ctivo, "Error:" & lFila & " al agregar giro " & nodoTrxFinal.Attributes("FECHA").Value & " prestamo", xRetorno.OuterXml)
                                                                            oSqlCmd16.Transaction.Rollback()
                                                                        End If
                                                                        oXLocal = prestamo_getTRXCuotaTrx(0, oPrstms.IdPrestamo, oSqlCmd16, True, True)
                                                                        fechasAplicadas.Add(CDate(nodoTrxFinal.Attributes("FECHA").Value))
                                                                        bExisteCartera = True
                                                                        pGSQL.closeConnection()
                                                                    End If
                                                                    If oProceso IsNot Nothing Then
                                                                        nTrasaccionActual = nTrasaccionActual + 1
                                                                        FeChactual = nTrasaccionActual * 100 / cantidadTRXS
                                                                        If FeChactual > oProceso.Avance AndAlso FeChactual <= 100 Then
                                                                            oProceso.Avance = Convert.ToInt32(FeChactual)
                                                                            updateProceso(oProceso)
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If

                                                        ' ADMIN entries in this window get their own
                                                        ' state-change transaction, with no duplicate rule.
                                                        Case "ADMIN"
                                                            If nodoTrxFinal.Attributes("FECHA") IsNot Nothing Then
                                                                querys1 = "<PARAMETROS><ATRIBUTO ID='FPG'>" & CDate(nodoTrxFinal.Attributes("FECHA").Value).ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='REF'>" & nodoTrxFinal.Attributes("REFERENCIA").Value & "</ATRIBUTO><ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"
                                                                If nodoTrxFinal.Attributes("CONSECUTIVO") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='CONSECUTIVO'>" & nodoTrxFinal.Attributes("CONSECUTIVO").Value & "</ATRIBUTO>"
                                                                If nodoTrxFinal.Attributes("ESTADO") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='ESTADO'>" & nodoTrxFinal.Attributes("ESTADO").Value & "</ATRIBUTO>"
                                                                If nodoTrxFinal.Attributes("SUBESTADO") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='SUBESTADO'>" & nodoTrxFinal.Attributes("SUBESTADO").Value & "</ATRIBUTO>"
                                                                querys1 &= "</PARAMETROS>"
                                                                pGSQL = New GSQL(gsConexion)
                                                                Dim oSqlCmd17 As SqlCommand = pGSQL.crearTransaccion(lFila, sErrorTrx)
                                                                If oSqlCmd17 Is Nothing Then
                                                                    pGSQL.closeConnection()
                                                                    Return Nothing
                                                                End If
                                                                xRetorno = CType(procesarCambioEstadoTRX(OCPrestamo, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, querys1, oSqlCmd17, lFila, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, ""), XmlDocument)
                                                                If lFila = 0 Then
                                                                    oSqlCmd17.Transaction.Commit()
                                                                Else
                                                                    oIError.addError("Agregar administrativo " & nodoTrxFinal.Attributes("FECHA").Value & " " & oPrstms.Ctivo, "Error:" & lFila & " al agregar administrativo " & nodoTrxFinal.Attributes("FECHA").Value & " prestamo", xRetorno.OuterXml)
                                                                    oSqlCmd17.Transaction.Rollback()
                                                                End If
                                                                pGSQL.closeConnection()
                                                                If oProceso IsNot Nothing Then
                                                                    nTrasaccionActual = nTrasaccionActual + 1
                                                                    FeChactual = nTrasaccionActual * 100 / cantidadTRXS
                                                                    If FeChactual > oProceso.Avance AndAlso FeChactual <= 100 Then
                                                                        oProceso.Avance = Convert.ToInt32(FeChactual)
                                                                        updateProceso(oProceso)
                                                                    End If
                                                                End If
                                                            End If

                                                        ' Other TIPO values in this window go to
                                                        ' retomarOtrasTRX with the batch-wide dictionary.
                                                        Case Else
                                                            xDocC = New XmlDocument
                                                            xDocC.LoadXml(nodoTrxFinal.OuterXml)
                                                            retomarOtrasTRX(xDocC, oArrayCTRX)
                                                    End Select
                                                End If
                                            End If
                                        End If
                                    Next

                                    ' Seventh pass: TRX dated after both the cut-off and the sixth
                                    ' pass's window end.
                                    XIterConc = XnavConc.Select(nodExpConc)
                                    sTxtCadena = "<TRXS>"
                                    xTrxs = New XmlDocument
                                    For Each oTrx As Object In XIterConc
                                        sTxtCadena += oTrx.OuterXML
                                    Next
                                    sTxtCadena &= "</TRXS>"
                                    xTrxs.LoadXml(sTxtCadena)
                                    For Each nodoTrxPosterior As XmlNode In xTrxs.SelectNodes("TRXS/TRX")
                                        If nodoTrxPosterior.Attributes("FECHA") IsNot Nothing Then
                                            ' Both dates are parsed and compared with a
                                            ' non-short-circuit And. When the loop exited early,
                                            ' dFechaProceso can precede the cut-off, and the
                                            ' cut-off then sets the bound.
                                            If CDate(nodoTrxPosterior.Attributes("FECHA").Value) > dfechahoy And CDate(nodoTrxPosterior.Attributes("FECHA").Value) > dFechaProceso Then
                                                If nodoTrxPosterior.Attributes("TIPO") IsNot Nothing Then
                                                    Select Case nodoTrxPosterior.Attributes("TIPO").Value
                                                        ' Only PAGO is posted in this pass, with the same
                                                        ' rules and flags as the sixth pass. GIRO and ADMIN
                                                        ' reach the Case Else below.
                                                        Case "PAGO"
                                                            If nodoTrxPosterior.Attributes("FECHA") IsNot Nothing Then
                                                                If Not fechaIgual(fechasAplicadas, CDate(nodoTrxPosterior.Attributes("FECHA").Value)) OrElse
                                                                   (fechaIgual(fechasAplicadas, CDate(nodoTrxPosterior.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrxPosterior.Attributes("COMPROBANTE").Value.Trim() & "']") Is Nothing) OrElse
                                                                   (fechaIgual(fechasAplicadas, CDate(nodoTrxPosterior.Attributes("FECHA").Value)) AndAlso oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrxPosterior.Attributes("COMPROBANTE").Value.Trim() & "']") IsNot Nothing AndAlso Round(CDec(oXLocal.DocumentElement.SelectSingleNode("//RESPUESTA/Diario[@Dato1='" & nodoTrxPosterior.Attributes("COMPROBANTE").Value.Trim() & "']").Attributes("Valor").Value)) <> Round(CDec(nodoTrxPosterior.Attributes("Valor").Value))) OrElse
                                                                   (nodoTrxPosterior.Attributes("COMPROBANTE").Value.Trim() = "" Or nodoTrxPosterior.Attributes("COMPROBANTE").Value.Trim() = "0") Then
                                                                    pGSQL = New GSQL(gsConexion)
                                                                    Dim oSqlCmd18 As SqlCommand = pGSQL.crearTransaccion(lFila, sErrorTrx)
                                                                    If oSqlCmd18 Is Nothing Then
                                                                        pGSQL.closeConnection()
                                                                        Return Nothing
                                                                    End If
                                                                    querys1 = "<PARAMETROS><ATRIBUTO ID='FPG'>" & CDate(nodoTrxPosterior.Attributes("FECHA").Value).ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & Round(CDec(nodoTrxPosterior.Attributes("Valor").Value), 0) & "</ATRIBUTO><ATRIBUTO ID='REF'>" & nodoTrxPosterior.Attributes("REFERENCIA").Value & "</ATRIBUTO>"
                                                                    If nodoTrxPosterior.Attributes("COMPROBANTE") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='COMPROBANTE'>" & nodoTrxPosterior.Attributes("COMPROBANTE").Value & "</ATRIBUTO>"
                                                                    If nodoTrxPosterior.Attributes("HONORARIOS") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='HONORARIOS'>" & nodoTrxPosterior.Attributes("HONORARIOS").Value & "</ATRIBUTO>"
                                                                    If nodoTrxPosterior.Attributes("FECHAAPL") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='FECHAAPL'>" & nodoTrxPosterior.Attributes("FECHAAPL").Value & "</ATRIBUTO>"
                                                                    If nodoTrxPosterior.Attributes("FECHAPROC") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='FECHAPROC'>" & nodoTrxPosterior.Attributes("FECHAPROC").Value & "</ATRIBUTO>"
                                                                    If nodoTrxPosterior.Attributes("ARET") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='ARET'>" & nodoTrxPosterior.Attributes("ARET").Value & "</ATRIBUTO>" Else querys1 &= "<ATRIBUTO ID='ARET'>1</ATRIBUTO>"
                                                                    If nodoTrxPosterior.Attributes("AMR") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='AMR'>" & nodoTrxPosterior.Attributes("AMR").Value & "</ATRIBUTO><ATRIBUTO ID='AMRS'>" & nodoTrxPosterior.Attributes("AMR").Value & "</ATRIBUTO>" Else querys1 &= "<ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO>"
                                                                    If nodoTrxPosterior.Attributes("MANUAL") IsNot Nothing Then querys1 &= "<ATRIBUTO ID='MANUAL'>" & nodoTrxPosterior.Attributes("MANUAL").Value & "</ATRIBUTO>" Else querys1 &= "<ATRIBUTO ID='MANUAL'>1</ATRIBUTO>"
                                                                    If nodoTrxPosterior.Attributes("ORIGEN") IsNot Nothing Then isCuentaOrigen = nodoTrxPosterior.Attributes("ORIGEN").Value Else isCuentaOrigen = sCuentaOrigenInicial
                                                                    querys1 &= getCuotaConceptos(nodoTrxPosterior)
                                                                    querys1 &= "</PARAMETROS>"
                                                                    Select Case nodoTrxPosterior.Attributes("REFERENCIA").Value.ToUpper
                                                                        Case "ANTICIPADO", "ANTICIPADO GCG"
                                                                        Case "RETANQUEO", "DEBITO", "SINIESTRO", "SINIESTROS", "TERCEROS", "VENTANILLA", "ABONO A CAPITAL", "ABONO CAPITAL", "OTRAS LIBRANZAS", "CONDONACION DE SALDOS", "CONDONACIÓN DE SALDOS", "", "APLICACIÓN DE EXCEDENTE", "APLICACION DE EXCEDENTE", "APLICACIÓN EXCEDENTE", "APLICACION EXCEDENTE", "APLICACIÓN PARCIAL DE INTERESES INICIALES", "APLICACION PARCIAL DE INTERESES INICIALES", "DACION EN PAGO", "TRASLADO SALDOS", "TRASLADO SALDOS RETANQUEO", "CANJE", "CANJE_F", "EFECTIVO", "TRANSFERENCIA", "PAC"
                                                                            bExisteSaldoAFavor = False
                                                                            sIdPrestamoAplicarAnticipado = ""
                                                                            xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", querys1, oSqlCmd18, lFila, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bExisteSaldoAFavor, False, True, True, False, sIdPrestamoAplicarAnticipado, "")
                                                                        Case "DESTINO CARTERA"
                                                                            bExisteSaldoAFavor = False
                                                                            sIdPrestamoAplicarAnticipado = ""
                                                                            xRetorno = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, "", querys1, oSqlCmd18, lFila, False, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bExisteSaldoAFavor, True, False, False, False, sIdPrestamoAplicarAnticipado, "")
                                                                    End Select
                                                                    If lFila = 0 Then
                                                                        oSqlCmd18.Transaction.Commit()
                                                                    Else
                                                                        oIError.addError("Agregar pago " & nodoTrxPosterior.Attributes("FECHA").Value & " " & oPrstms.Ctivo, "Error:" & lFila & " al agregar pago " & nodoTrxPosterior.Attributes("FECHA").Value & " prestamo", xRetorno.OuterXml)
                                                                        oSqlCmd18.Transaction.Rollback()
                                                                    End If
                                                                    If bExisteSaldoAFavor Then
                                                                        prestamo_updMaracarPagoAnt(bExisteSaldoAFavor, CLng(sIdPrestamoAplicarAnticipado), lFila, sErrorTrx)
                                                                    End If
                                                                    pGSQL.closeConnection()
                                                                End If
                                                                If oProceso IsNot Nothing Then
                                                                    nTrasaccionActual = nTrasaccionActual + 1
                                                                    FeChactual = nTrasaccionActual * 100 / cantidadTRXS
                                                                    If FeChactual > oProceso.Avance AndAlso FeChactual <= 100 Then
                                                                        oProceso.Avance = Convert.ToInt32(FeChactual)
                                                                        updateProceso(oProceso)
                                                                    End If
                                                                End If
                                                            End If

                                                        ' GIRO, ADMIN and any other non-payment TRX dated
                                                        ' this late are only handed to retomarOtrasTRX.
                                                        Case Else
                                                            xDocC = New XmlDocument
                                                            xDocC.LoadXml(nodoTrxPosterior.OuterXml)
                                                            retomarOtrasTRX(xDocC, oArrayCTRX)
                                                    End Select
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If

' Every loaded loan ends here, whether its passes completed or the advance-GIRO check jumped out
' of them.
FinPrestamo:
                        ' lFila holds the status of the latest call, so an earlier failed posting
                        ' followed by a successful one is reported only by its own addError and
                        ' not here.
                        SincronizarFC = CInt(SincronizarFC + lFila)
                        ' A non-zero final status adds a Pagos error and a short text to sHerror.
                        ' A zero status traces the loan as loaded.
                        If lFila <> 0 Then
                            oIError.addError("Pagos " & oPrstms.Ctivo, "Error:" & lFila & " pagos ", "")
                            sHerror &= "Pagos prestamo " & oPrstms.Ctivo & " no registrados , "
                            Trace.we7Trace.GetInstance.escribir(1, "Error en Libranza " & oPrstms.Ctivo, "Entro")
                        ElseIf lFila = 0 Then
                            ' The loaded trace needs the reloaded loan object; the other branch
                            ' records that the loan is not in the database.
                            If oPrstms IsNot Nothing Then
                                Trace.we7Trace.GetInstance.escribir(1, "Cargada Libranza " & oPrstms.Ctivo, "Entro")
                            Else
                                oIError.addError("Agregar pagos prestamo " & oPrstms.Ctivo, "Prestamo " & oPrstms.Ctivo & " no existe en BD", "")
                                Trace.we7Trace.GetInstance.escribir(1, "Credito " & sIdtrx_scoe & "No existe en BD", "Entro")
                                sHerror &= "Credito " & sIdtrx_scoe & "No existe en BD, "
                            End If
                        End If
                        ' Clearing these values and lFila keeps one loan's identifiers and status
                        ' from being reported against the next.
                        sIdtrx_scoe = ""
                        sCtivo = ""
                        sDescripcion = ""
                        lFila = 0
                    End If
                Catch ex As Exception
                    ' A loan is reported by its id when sCtivo was set, and by the raw CTIVO
                    ' otherwise. The batch continues with the next loan.
                    If sCtivo <> "" Then
                        sHerror &= "Error prestamo" & sIdtrx_scoe & ", "
                        Dim sMensajePrestamo As String = "Cargado Prestamo " & sIdtrx_scoe & " " & ex.Message
                        oIError.addError("Cargue prestamo " & sIdtrx_scoe, sMensajePrestamo, "")
                        Trace.we7Trace.GetInstance.escribir(1, sMensajePrestamo, "Entro")
                        sCtivo = ""
                        ' Only this branch resets SincronizarFC; a loan that failed before sCtivo
                        ' was set leaves the running sum untouched.
                        SincronizarFC = 0
                    Else
                        sHerror &= "Error prestamo" & ctivo & ", "
                        oIError.addError("Cargue prestamo " & ctivo, "Cargado Prestamo " & ctivo & " " & ex.Message, "")
                        Trace.we7Trace.GetInstance.escribir(1, "Cargado Prestamo " & ctivo & " " & ex.Message, "Entro")
                    End If
                    ' lFila is cleared so the next loan's creation check starts from success.
                    lFila = 0
                End Try
            Next

            ' Progress is set to 100 after the last loan. Counted TRX may fall short of
            ' cantidadTRXS, because TRX of filtered or failed loans are never counted.
            If oProceso IsNot Nothing Then
                FeChactual = 100
                If FeChactual > oProceso.Avance Then
                    oProceso.Avance = Convert.ToInt32(FeChactual)
                    updateProceso(oProceso)
                End If
            End If
        Catch ex As Exception
            ' Errors outside the per-loan handler, such as a missing file or malformed XML, end
            ' the batch. sIdtrx_scoe names the last loan touched, if any, and the error file is
            ' not written on this path.
            Dim sMensajeError As String = "Cargada Prestamo " & sIdtrx_scoe & " " & ex.Message
            oIError.addError("Cargue prestamo " & sIdtrx_scoe, sMensajeError, "")
            Trace.we7Trace.GetInstance.escribir(1, sMensajeError, "Entro")
            ' The response keeps ERROR and DESCRIPCION separate so callers can tell this 10004
            ' failure from the per-loan error list.
            oXML.LoadXml("<RESPUESTA><ERROR>La migración presentó errores vuelva a reprocesar" & ex.Message & "</ERROR><DESCRIPCION>10004</DESCRIPCION></RESPUESTA>")
            Return oXML
        End Try

        ' The error file is written only when errors were recorded and a process record exists;
        ' the output directory is created even when oProceso is Nothing.
        If Not oIError.isEmpty() Then
            If Not Directory.Exists(aoStorage.PathBase & "/MIGRACION/Output") Then Directory.CreateDirectory(aoStorage.PathBase & "/MIGRACION/Output")
            If oProceso IsNot Nothing Then
                ' The file is named after IdProceso and also receives the counted and total TRX
                ' and the start and end times. The returned text is stored in ErrDesc.
                oProceso.ErrDesc = oIError.Save(aoStorage.PathBase & "/MIGRACION/Output/" & oProceso.IdProceso & ".xml", CStr(nTrasaccionActual), CStr(cantidadTRXS), oProceso.FechaInicio.ToString("yyyy-MM-dd HH:mm:ss"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            End If
        End If

        ' ERROR is 0 only when no loan added to sHerror. Entries recorded only in oIError, such as
        ' an individual failed payment, do not change the response.
        If sHerror = "" Then
            oXML.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oXML.LoadXml("<RESPUESTA><ERROR>" & sHerror & "</ERROR></RESPUESTA>")
        End If
        Return oXML
    End Function

End Class
