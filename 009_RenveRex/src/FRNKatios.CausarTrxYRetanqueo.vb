' Loan-processing routines on FRNKatios cover five jobs: posting an accrual journal entry for a
' loan, building and posting accounting parameters, running a payment comparison over many loans
' into a CSV file, querying loan ids and sequence numbers, and calling the stored procedures that
' recalculate or consult a loan's payment state. Methods that receive an SqlCommand work inside
' the caller's transaction and leave commit or rollback to it. Methods that open their own command
' through GSQL.crearTransaccion commit or roll back and close the connection themselves. Error
' replies are XmlDocuments with a RESPUESTA root, an ERROR code and a DESCRIPCION, while
' procesarCausarTrx reports failure by throwing.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security
Imports System.Xml
Imports Trace

Partial Public Class FRNKatios

    ''' <summary>
    ''' Posts an accrual for one loan. It takes the cached OCPrestamo or builds a PRSTSM from xDoc,
    ''' reads the fund's product configuration, and finds the CAUSACION entry in TrxsPPal to get its
    ''' IDTRX. It then creates a journal header with crearTransaccionDiario and hands that header's
    ''' IdDiario to oPrestamo.causar. Failures surface as exceptions, and lError is shared ByRef
    ''' with the PRSTSM constructor and with causar.
    ''' </summary>
    Public Function procesarCausarTrx(dFechaPago As Date, sTDocUsuarioActivo As String, sNDocUsuarioActivo As String,
                                      sUrlStorage As String, xDoc As String, oCmdEjecutar As SqlClient.SqlCommand,
                                      ByRef lError As Long, sModeloVenta As String, IUEmpresa As String, TDocIUEmpresa As String, isCuentaOrigen As String)
        we7Trace.GetInstance.escribir(0, "procesarCausarTrx()", "Inicio")

        Dim oPrestamo As PRSTSM
        Dim IdTrxs As String = ""
        Dim sIdPrestamo As String
        Dim isIdDiario As String = ""
        Dim sIDTRX As String
        ' This value selects the TrxsPPal entry below, so the configured TRX attribute must be
        ' exactly CAUSACION; the Trim and ToUpper only normalise this side of the comparison.
        Dim sTipoC As String = "CAUSACION"
        Dim sTipoE As String = "CAUSAR"

        Dim xParametros As XmlDocument
        Dim XProductoO As New XmlDocument
        Dim xDiarioO As XmlDocument
        Dim xIDTRX As XmlDocument
        Dim xTrxsPPal As New XmlDocument
        xIDTRX = New XmlDocument

        'Variables para generar la causacion
        Dim xDiario As New XmlDocument
        xDiarioO = New XmlDocument
        Dim XProducto As XmlNode
        Dim xDef As New XmlDocument
        xParametros = New XmlDocument

        ' Reusing OCPrestamo skips rebuilding the loan from xDoc, so the loan state already held
        ' there is what gets accrued.
        If OCPrestamo Is Nothing Then
            oPrestamo = New PRSTSM(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, False,
                                                 oCmdEjecutar, lError, True, "", "", "", Nothing)
        Else
            oPrestamo = OCPrestamo
        End If


        ' The product document is looked up by the loan's Producto. It is stored on the loan only
        ' when the loan has none yet, so a product document already cached on a reused OCPrestamo
        ' is kept.
        XProductoO = empresa_DProductosxFondo(oPrestamo.Producto)
        If oPrestamo.XProductoO Is Nothing Then
            oPrestamo.XProductoO = XProductoO
        End If
        ' These lookups sit before the Try, so a product without a /RESPUESTA/row, a TrxsPPal
        ' child or a PagoCuota attribute raises an exception that skips the error trace in the
        ' Catch.
        XProducto = XProductoO.SelectSingleNode("/RESPUESTA/row")
        ' The InnerXml of TrxsPPal is parsed as a document of its own, so it must have exactly one
        ' root element, for example a wrapper holding TRX elements with TRX and IDTRX attributes.
        xTrxsPPal.LoadXml(XProducto.SelectSingleNode("//TrxsPPal").InnerXml)
        ' PagoCuota holds XML as an attribute value and must be well-formed, or LoadXml throws
        ' here.
        xIDTRX.LoadXml(XProducto.Attributes("PagoCuota").Value)

        Try
            ' The three checks give distinct messages: no CAUSACION entry, an entry without an
            ' IDTRX attribute, and an IDTRX that is blank after trimming. With several matching
            ' TRX elements, the first in document order wins.
            If xTrxsPPal.SelectSingleNode("//TRX[@TRX='" & sTipoC.Trim.ToUpper & "']") Is Nothing Then
                Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
            End If
            If xTrxsPPal.SelectSingleNode("//TRX[@TRX='" & sTipoC.Trim.ToUpper & "' and @IDTRX]") Is Nothing Then
                Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
            End If
            sIDTRX = xTrxsPPal.SelectSingleNode("//TRX[@TRX='" & sTipoC.Trim.ToUpper & "']").Attributes.GetNamedItem("IDTRX").Value.Trim()
            If sIDTRX.Trim.Equals(String.Empty) Then
                Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
            End If

            we7Trace.GetInstance.escribir(0, "generarCausacion()", "Crear trx diario")
            ' The header is created with a value of 0 and a reference of the form TDoc-NDoc with
            ' both parts trimmed, for example " CC" and "123 " give "CC-123". The date is the
            ' payment date.
            xDiario = crearTransaccionDiario(sIDTRX, 0D, oPrestamo.TDoc.Trim + "-" + oPrestamo.NDoc.Trim(), oPrestamo.Descripcion, oPrestamo.IdPrestamo, "CAUSACION", dFechaPago, oCmdEjecutar, "P", 0, "0", "", "1", "12345678", "", "", "")
            ' A header counts as created only if ERROR is "0" and the IdDiario, CodCtivo and Ctivo
            ' attributes all exist. A reply with no ERROR element raises a NullReferenceException,
            ' which the Catch traces and rethrows like the explicit errors.
            If xDiario.SelectSingleNode("//ERROR").InnerText <> "0" Then
                Throw New Exception("Error creando transaccion en el diario")
            End If
            If xDiario.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If
            If xDiario.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If
            If xDiario.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If
            ' IdDiario links the postings made by causar to this header and is the only value read
            ' from the header that leaves this method.
            isIdDiario = xDiario.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
            IdTrxs = xDiario.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
            sIdPrestamo = xDiario.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText
            we7Trace.GetInstance.escribir(0, "generarCausacion()", "IdDiario = " & isIdDiario)

            ' causar runs only after a journal header with ERROR 0 exists. Any exception in this
            ' block is written to the trace and rethrown.
            oPrestamo.causar(isIdDiario, dFechaPago, oCmdEjecutar, lError)

        Catch ex As Exception
            ' A bare Throw rethrows with the original stack trace, so callers see the exception
            ' raised inside the Try rather than a new one.
            we7Trace.GetInstance.escribir(0, "generarCausacion()", "Error = " & ex.Message)
            Throw

        End Try
        ' The closing trace is written only when every step above succeeded.
        we7Trace.GetInstance.escribir(0, "procesarCausarTrx()", "Fin")

    End Function

    ''' <summary>
    ''' Builds an XMLVALORES/PARAMETROS document holding Valor, IdTRX, Memo, FECHAP and an optional
    ''' REF. It passes that document to AplicarContabilidad together with the loan's IdPrestamo, a
    ''' TDoc-NDoc reference and sIdDiario. On success it returns a copy of the accounting reply;
    ''' otherwise it returns a 10004 error document.
    ''' </summary>
    Public Function aplicarContabilidadE(idTRX As String, sMemoE As String, dValorE As Decimal, sNDocUsuarioActivo As String, sTDocUsuarioActivo As String, sIdPrestamo As PRSTSM, oCmdEjecutar As SqlCommand, lError As Long, sTipoC As String, xTRX As XmlDocument,
                               IUEmpresa As String, TDocIUEmpresa As String, isCuentaOrigen As String, dFechaPago As Date, Optional xParametros As XmlDocument = Nothing, Optional xDef As XmlDocument = Nothing, Optional sValorS As String = Nothing, Optional sIdDiario As String = "0") As XmlDocument


        Dim xPar As XmlDocument
        Dim XDiario As XmlDocument
        Dim sParametros As String = String.Empty
        Dim NodoXML As XmlNode
        Dim RTAXML As XmlDocument
        Dim SQL As String
        Dim MemoT As String
        Dim dValorT As Decimal
        Dim bDebito As String
        Dim isIdDiario As String
        Dim sIds As String
        Dim Diario As XmlDocument
        xPar = New XmlDocument
        Diario = New XmlDocument
        RTAXML = New XmlDocument
        ' xParametros is dereferenced here, so callers must supply it with an ATRIBUTO whose ID is
        ' VLR even though the parameter is Optional. CDec parses the text with the current
        ' culture.
        dValorT = CDec(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText)

        ' A non-Nothing sValorS replaces the VLR amount. For example, VLR 1000 with sValorS "250"
        ' posts 250, while sValorS left as Nothing posts 1000.
        If Not sValorS Is Nothing Then
            dValorT = CDec(sValorS)
        End If

        Select Case sTipoC.ToUpper
            Case "APLSALDOS"
                sIds = "</RESPUESTA>"
            Case "GIRO"
                sIds = "</RESPUESTA>"
        End Select

        sParametros = "<XMLVALORES>"
        ' CStr uses the current culture, so a value of 1500.5 may come out as "1500,5". idTRX and
        ' sMemoE are escaped as XML text before they are concatenated.
        sParametros += "<PARAMETROS>" + "<ATR ID=""Valor"" >" + CStr(dValorT) + "</ATR>" +
                 "<ATR ID=""IdTRX"">" + SecurityElement.Escape(idTRX) + "</ATR>" +
                 "<ATR ID=""Memo"">" + SecurityElement.Escape(sMemoE) + "</ATR>" + "<ATR ID=""FECHAP"">" + dFechaPago.ToString("yyyy/MM/dd") + "</ATR>"
        If Not xParametros Is Nothing Then
            ' REF is emitted only when the parameters carry an ATRIBUTO with ID REF, and its inner
            ' text is copied as it stands.
            If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then
                sParametros += "<ATR ID=""REF"" >" + xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText + "</ATR>"
            End If
        End If
        sParametros += "</PARAMETROS>"
        sParametros += "</XMLVALORES>"
        ' The finished text looks like <XMLVALORES><PARAMETROS><ATR ID="Valor">250</ATR>…<ATR
        ' ID="FECHAP">yyyy/MM/dd</ATR></PARAMETROS></XMLVALORES>. LoadXml throws if any
        ' concatenated piece breaks well-formedness.
        xPar.LoadXml(sParametros)
        XDiario = New XmlDocument

        ' The reference trims TDoc but not NDoc. sIdDiario defaults to "0" when the caller gives
        ' no journal id.
        XDiario = AplicarContabilidad(RTAXML, xPar, sNDocUsuarioActivo, sTDocUsuarioActivo, sIdPrestamo.IdPrestamo, sIdPrestamo.TDoc.Trim + "-" + sIdPrestamo.NDoc, oCmdEjecutar, "P", "0", sIdDiario, "0", "0")

        ' Success needs both ERROR "0" in the reply and a zero lError. lError is the value the
        ' caller passed in, so a caller already in error gets 10004 even when posting succeeded.
        ' If ERROR is nonzero and lError is 0, DESCRIPCION reads "0".
        If XDiario.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" AndAlso lError = 0 Then
            ' Reloading from OuterXml gives the caller a separate document rather than the one
            ' AplicarContabilidad returned.
            Diario.LoadXml(XDiario.OuterXml)
        Else
            Diario.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & "</DESCRIPCION></RESPUESTA>")
        End If
        Return Diario
    End Function

    ''' <summary>
    ''' Runs the payment comparison for every loan of gsIdKatios inside one SQL transaction. Each
    ''' loan is loaded with get_OPrestamoXML and passed to get_OPrestamoPagoTrx, and each loan's
    ''' sComparacion is appended inside a COMAPARACIONES root. Every SALDOSCORTE element found there
    ''' becomes a row of a dated CSV under aoStorage.PathBase. The transaction is committed only
    ''' when no loan reported an error.
    ''' </summary>
    Public Function get_OPrestamoPagoCompRetanqueo(sTDocUsuarioActivo As String, sNDocUsuarioActivo As String, sUrlStorage As String, sParametros As String) As XmlDocument
        Dim lErrorTotal As Long
        Dim lError As Long
        Dim sError As String
        Dim sResultado As String
        Dim dFechaPago As Date
        Dim oGlobales As Globales
        Dim xRespuesta As New XmlDocument
        Dim oArchivo As StreamWriter
        Dim oCmdEjecutar As SqlCommand
        Dim oSQL As GSQL
        Dim sRuta As String
        Dim lErrorPrimero As Long
        Dim sComparaciones As String
        Dim sComparacion As String
        Dim sLinea As String
        Dim xParametros As New XmlDocument
        oSQL = New GSQL(gsConexion)
        Dim xPrestamos As New XmlDocument
        xParametros.LoadXml(sParametros)
        oGlobales = Globales.GetInstance()
        oCmdEjecutar = oSQL.crearTransaccion(lError, sError)
        Dim oPrestamoNodo As XmlNode
        Dim oSaldoNodo As XmlNode
        ' Without a command there is no transaction to commit or roll back, so the method closes
        ' the connection and returns Nothing rather than an error document.
        If oCmdEjecutar Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        Else
            xPrestamos = getPrestamosConsulta()
            ' FPG is parsed with CDate under the current culture and is written as the FechaCorte
            ' column of every row.
            dFechaPago = CDate(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)
            sComparaciones = "<COMAPARACIONES>"
            ' Loans are read from getPrestamosConsulta, and each Prestamos node must carry an
            ' idprestamo attribute. All loans share oCmdEjecutar, so every loan's work belongs to
            ' the single transaction decided at the end.
            For Each oPrestamoNodo In xPrestamos.SelectNodes("RESPUESTA/Prestamos")
                sComparacion = "Comparacion "
                sResultado += get_OPrestamoPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, get_OPrestamoXML(oPrestamoNodo.Attributes("idprestamo").InnerText, sUrlStorage, "1", False, "", True).OuterXml, sParametros, oCmdEjecutar, lError, sComparacion, Nothing, False).OuterXml
                sComparaciones += sComparacion
                lErrorTotal += lError
                If lErrorPrimero = 0 AndAlso lError <> 0 Then lErrorPrimero = lError
            Next
            sComparaciones += "</COMAPARACIONES>"
            ' The concatenated fragments must form well-formed XML under the COMAPARACIONES root,
            ' or LoadXml throws before any CSV output.
            xRespuesta.LoadXml(sComparaciones)
            ' The file name carries the current local date as yyyyMMdd, so all runs on the same
            ' day append to the same file.
            sRuta = aoStorage.PathBase & "/ComparacionRetanqueo" & Format(Now, "yyyyMMdd") & ".csv"
            ' The file is created empty when it is missing, and every run then appends its own
            ' header line. Two runs on one day therefore leave two header lines in the file.
            If Not File.Exists(sRuta) Then
                oArchivo = New StreamWriter(sRuta)
                oArchivo.Close()
            End If
            oArchivo = File.AppendText(sRuta)
            sLinea = ""
            ' The header has 21 columns. The double comma after Subtotal leaves an empty column
            ' that separates the two groups, and data rows keep the same blank so the columns stay
            ' aligned.
            sLinea = "Libranza"
            sLinea += ","
            sLinea += "Liquidador"
            sLinea += ","
            sLinea += "SaldoCapital"
            sLinea += ","
            sLinea += "CXC"
            sLinea += ","
            sLinea += "CuotaMes"
            sLinea += ","
            sLinea += "SaldoMora"
            sLinea += ","
            sLinea += "IntFinales"
            sLinea += ","
            sLinea += "SegFinales"
            sLinea += ","
            sLinea += "SaldoFavor"
            sLinea += ","
            sLinea += "Subtotal"
            sLinea += ","
            sLinea += ","
            sLinea += "SaldoCorriente"
            sLinea += ","
            sLinea += "SaldoMora"
            sLinea += ","
            sLinea += "ValorTotal"
            sLinea += ","
            sLinea += "FechaVencimiento"
            sLinea += ","
            sLinea += "FechaCorte"
            sLinea += ","
            sLinea += "ValorMoraCapital"
            sLinea += ","
            sLinea += "ValorMoraIntereses"
            sLinea += ","
            sLinea += "ValorMoraSeguro"
            sLinea += ","
            sLinea += "ValorMoraAporte"
            sLinea += ","
            sLinea += "Documento"
            oArchivo.WriteLine(sLinea)
            oArchivo.Close()
            ' The file is reopened and closed for each row. Libranza keeps only the text before
            ' its first space, so "L-77 XYZ" gives "L-77". A SALDOSCORTE element missing any of
            ' the listed attributes throws a NullReferenceException.
            For Each oSaldoNodo In xRespuesta.SelectNodes("/COMAPARACIONES/SALDOSCORTE")
                oArchivo = File.AppendText(sRuta)
                sLinea = ""
                sLinea = oSaldoNodo.Attributes("Libranza").Value.Split(" "c)(0)
                sLinea += ","
                sLinea += "NORTELIQ"
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("SaldoCapital").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("CXC").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("CuotaMes").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("SaldoMora").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("IntFinales").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("SegFinales").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("SaldoFavor").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("Subtotal").Value
                sLinea += ","
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("SaldoCorriente").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("SaldoMora").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("ValorTotal").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("FechaVencimiento").Value
                sLinea += ","
                sLinea += Format(dFechaPago, "yyyy/MM/dd")
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("ValorMoraCapital").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("ValorMoraIntereses").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("ValorMoraSeguro").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("ValorMoraAporte").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("Documento").Value
                oArchivo.WriteLine(sLinea)
                oArchivo.Close()
            Next
            ' The CSV is already written when this decision is made, so its rows remain on disk
            ' even when the database work is rolled back.
            If lErrorTotal <> 0 Then
                oCmdEjecutar.Transaction.Rollback()
                oSQL.closeConnection()
                ' The decision uses the sum over all loans, and the message carries the
                ' lError of the first loan that failed.
                Return oGlobales.ArmarRtaError("10003", CStr(lErrorPrimero))
            Else
                oCmdEjecutar.Transaction.Commit()
                oSQL.closeConnection()
                Return xRespuesta
            End If
        End If
    End Function

    ''' <summary>
    ''' Does the same comparison as the overload above, restricted to loans whose ctivo appears in
    ''' the comma-separated sPrestamos, and writes to the caller's sArchivo path instead of a dated
    ''' file.
    ''' </summary>
    Public Function get_OPrestamoPagoCompRetanqueo(sTDocUsuarioActivo As String, sNDocUsuarioActivo As String, sUrlStorage As String, sParametros As String, sPrestamos As String, sArchivo As String) As XmlDocument
        Dim lErrorTotal As Long
        Dim lError As Long
        Dim sError As String
        Dim sResultado As String
        Dim dFechaPago As Date
        Dim oGlobales As Globales
        Dim xRespuesta As New XmlDocument
        Dim oArchivo As StreamWriter
        Dim oCmdEjecutar As SqlCommand
        Dim oSQL As GSQL
        Dim sComparaciones As String
        Dim lErrorPrimero As Long
        Dim sComparacion As String
        Dim sLinea As String
        Dim xParametros As New XmlDocument
        oSQL = New GSQL(gsConexion)
        Dim xPrestamos As New XmlDocument
        xParametros.LoadXml(sParametros)
        oGlobales = Globales.GetInstance()
        oCmdEjecutar = oSQL.crearTransaccion(lError, sError)
        Dim oPrestamoNodo As XmlNode
        Dim oSaldoNodo As XmlNode
        If oCmdEjecutar Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        Else
            xPrestamos = getPrestamosConsulta()
            dFechaPago = CDate(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)
            sComparaciones = "<COMAPARACIONES>"
            For Each oPrestamoNodo In xPrestamos.SelectNodes("RESPUESTA/Prestamos")
                ' Matching is exact after trimming only the loan's ctivo. List items are not
                ' trimmed, so "12, 15" matches 12 but not 15, because the second item is " 15".
                If sPrestamos.Split(","c).Contains(oPrestamoNodo.Attributes("ctivo").InnerText.Trim()) Then
                    sComparacion = "Comparacion "
                    sResultado += get_OPrestamoPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, get_OPrestamoXML(oPrestamoNodo.Attributes("idprestamo").InnerText, sUrlStorage, "1", False, "", True).OuterXml, sParametros, oCmdEjecutar, lError, sComparacion, Nothing, False).OuterXml
                    sComparaciones += sComparacion
                    lErrorTotal += lError
                    If lErrorPrimero = 0 AndAlso lError <> 0 Then lErrorPrimero = lError
                End If
            Next
            sComparaciones += "</COMAPARACIONES>"
            xRespuesta.LoadXml(sComparaciones)
            ' sArchivo is used as given. A relative path resolves against the process's current
            ' directory, and the header is appended again on every call.
            If Not File.Exists(sArchivo) Then
                oArchivo = New StreamWriter(sArchivo)
                oArchivo.Close()
            End If
            oArchivo = File.AppendText(sArchivo)
            sLinea = ""
            sLinea = "Libranza"
            sLinea += ","
            sLinea += "Liquidador"
            sLinea += ","
            sLinea += "SaldoCapital"
            sLinea += ","
            sLinea += "CXC"
            sLinea += ","
            sLinea += "CuotaMes"
            sLinea += ","
            sLinea += "SaldoMora"
            sLinea += ","
            sLinea += "IntFinales"
            sLinea += ","
            sLinea += "SegFinales"
            sLinea += ","
            sLinea += "SaldoFavor"
            sLinea += ","
            sLinea += "Subtotal"
            sLinea += ","
            sLinea += ","
            sLinea += "SaldoCorriente"
            sLinea += ","
            sLinea += "SaldoMora"
            sLinea += ","
            sLinea += "ValorTotal"
            sLinea += ","
            sLinea += "FechaVencimiento"
            sLinea += ","
            sLinea += "FechaCorte"
            sLinea += ","
            sLinea += "ValorMoraCapital"
            sLinea += ","
            sLinea += "ValorMoraIntereses"
            sLinea += ","
            sLinea += "ValorMoraSeguro"
            sLinea += ","
            sLinea += "ValorMoraAporte"
            sLinea += ","
            sLinea += "Documento"
            oArchivo.WriteLine(sLinea)
            oArchivo.Close()
            For Each oSaldoNodo In xRespuesta.SelectNodes("/COMAPARACIONES/SALDOSCORTE")
                oArchivo = File.AppendText(sArchivo)
                sLinea = ""
                sLinea = oSaldoNodo.Attributes("Libranza").Value.Split(" "c)(0)
                sLinea += ","
                sLinea += "NORTELIQ"
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("SaldoCapital").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("CXC").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("CuotaMes").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("SaldoMora").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("IntFinales").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("SegFinales").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("SaldoFavor").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("Subtotal").Value
                sLinea += ","
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("SaldoCorriente").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("SaldoMora").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("ValorTotal").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("FechaVencimiento").Value
                sLinea += ","
                sLinea += Format(dFechaPago, "yyyy/MM/dd")
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("ValorMoraCapital").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("ValorMoraIntereses").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("ValorMoraSeguro").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("ValorMoraAporte").Value
                sLinea += ","
                sLinea += oSaldoNodo.Attributes("Documento").Value
                oArchivo.WriteLine(sLinea)
                oArchivo.Close()
            Next
            ' As in the other overload, the sum of lError values decides rollback, and the first
            ' nonzero lError is reported.
            If lErrorTotal <> 0 Then
                oCmdEjecutar.Transaction.Rollback()
                oSQL.closeConnection()
                Return oGlobales.ArmarRtaError("10003", CStr(lErrorPrimero))
            Else
                oCmdEjecutar.Transaction.Commit()
                oSQL.closeConnection()
                Return xRespuesta
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the idprestamo and ctivo of the loan with the given Ctivo in the current gsIdKatios.
    ''' FOR XML AUTO names each row after the alias Prestamos and puts the columns in attributes.
    ''' with(nolock) lets the read see uncommitted rows.
    ''' </summary>
    Public Function getPrestamoConsulta(sCtivo As String) As XmlDocument
        Dim lError As Long
        Dim sSQL As String
        Dim xRespuesta As New XmlDocument
        Dim xResultado As New XmlDocument
        Dim xTemp As XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        sSQL = " select idprestamo , ctivo from Prstms Prestamos with(nolock)"
        Dim sError As String
        ' A Nothing sCtivo becomes an empty string, and single quotes are doubled, so O'Neil is
        ' sent as O''Neil.
        sSQL = sSQL & vbTab & "WHERE Prestamos.idkatios='" & gsIdKatios & "' and Prestamos.Ctivo='" & If(sCtivo, "").Replace("'", "''") & "' "
        sSQL += " for xml auto"
        xResultado = oSQL.sql_SeleccionRegistrosXMLExplicit(sSQL, lError, sError)
        If lError = 0 Then
            Return xResultado
        Else
            ' DESCRIPCION joins the number and the message with no separator, for example lError 5
            ' with sError "Timeout" gives "5Timeout".
            xResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            Return xResultado
        End If
    End Function

    ''' <summary>
    ''' Lists every loan of gsIdKatios with no further filter. Both comparison batches iterate this
    ''' result, so a large portfolio means one get_OPrestamoPagoTrx call per row.
    ''' </summary>
    Public Function getPrestamosConsulta() As XmlDocument
        Dim lError As Long
        Dim sSQL As String
        Dim xRespuesta As New XmlDocument
        Dim xResultado As New XmlDocument
        Dim xTemp As XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        sSQL = " select idprestamo , ctivo from Prstms Prestamos with(nolock)"
        sSQL = sSQL & vbTab & "WHERE Prestamos.idkatios='" & gsIdKatios & "' "
        sSQL += " for xml auto"
        Dim sError As String
        xResultado = oSQL.sql_SeleccionRegistrosXMLExplicit(sSQL, lError, sError)
        If lError = 0 Then
            Return xResultado
        Else
            xResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            Return xResultado
        End If
    End Function

    ''' <summary>
    ''' Lists loans of gsIdKatios, optionally narrowed to one IdEstado. A blank or whitespace-only
    ''' sIdEstado means no state filter, and the state value has its single quotes doubled before
    ''' concatenation.
    ''' </summary>
    Public Function getPrestamosEstado(Optional sIdEstado As String = "") As XmlDocument
        Dim lError As Long
        Dim sSQL As String
        Dim xRespuesta As New XmlDocument
        Dim xResultado As New XmlDocument
        Dim xTemp As XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        sSQL = " select idprestamo , ctivo from Prstms Prestamos with(nolock)"
        sSQL = sSQL & vbTab & "WHERE Prestamos.idkatios='" & gsIdKatios & "' "
        Dim sError As String
        If sIdEstado.Trim() <> "" Then
            sSQL = sSQL & vbTab & "and Prestamos.IdEstado='" & sIdEstado.Replace("'", "''") & "' "
        End If
        sSQL += " for xml auto"
        xResultado = oSQL.sql_SeleccionRegistrosXMLExplicit(sSQL, lError, sError)
        If lError = 0 Then
            Return xResultado
        Else
            xResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            Return xResultado
        End If
    End Function

    ''' <summary>
    ''' This getPrestamosConsulta overload filters on ctivo in the same way as getPrestamoConsulta
    ''' and returns the same shape of result.
    ''' </summary>
    Public Function getPrestamosConsulta(sCtivo As String) As XmlDocument
        Dim lError As Long
        Dim sSQL As String
        Dim xRespuesta As New XmlDocument
        Dim xResultado As New XmlDocument
        Dim xTemp As XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        sSQL = " select idprestamo , ctivo from Prstms Prestamos with(nolock)"
        Dim sError As String
        sSQL = sSQL & vbTab & "WHERE Prestamos.idkatios='" & gsIdKatios & "' and Prestamos.ctivo='" & If(sCtivo, "").Replace("'", "''") & "'"
        sSQL += " for xml auto"
        xResultado = oSQL.sql_SeleccionRegistrosXMLExplicit(sSQL, lError, sError)
        If lError = 0 Then
            Return xResultado
        Else
            xResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            Return xResultado
        End If
    End Function

    ''' <summary>
    ''' Runs SP_CALCULAEPAGO for one loan on the caller's command and never commits. The outcome
    ''' takes effect only when the caller commits the transaction behind oCmdEjecutar. lError and
    ''' sError come back ByRef, and the reply is ERROR 0 or 10004.
    ''' </summary>
    Public Function updEstadoTRX(oCmdEjecutar As SqlCommand, IdKatios As String, isIdPrestamo As String, Optional ByRef lError As Long = 0, Optional ByRef sError As String = "") As XmlDocument
        Dim sResultado As String
        Dim oGlobales As Globales
        Dim sTemp As String
        Dim xRespuesta As New XmlDocument
        Dim xTemp As New XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        oGlobales = Globales.GetInstance()
        Dim oParametro As New SqlParameter
        ' The command is shared with the caller. Clearing the parameters and resetting the type
        ' and text are needed so earlier parameters do not travel with this call, and callers
        ' reusing the command afterwards must set it up again.
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_CALCULAEPAGO"
        oParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        oParametro.Value = IdKatios
        oParametro = oCmdEjecutar.Parameters.Add("@PRESTAMO", SqlDbType.VarChar)
        oParametro.Value = isIdPrestamo
        sResultado = oSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sError)
        If lError = 0 Then
            xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            xRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
        End If
        Return xRespuesta
    End Function

    ''' <summary>
    ''' Runs SP_CALCULAEPAGOECONSULTA with the paid-instalment count, arrears value and generation
    ''' date, and returns the query result as it stands. Unlike the update methods it builds no
    ''' error document, so callers must check lError and sError.
    ''' </summary>
    Public Function getEstadoTRX(oCmdEjecutar As SqlCommand, IdKatios As String, isIdPrestamo As String, iCPagadas As Integer, dVMora As Decimal, dFechaGen As Date, Optional ByRef lError As Long = 0, Optional ByRef sError As String = "") As XmlDocument
        Dim xResultado As XmlDocument
        Dim oGlobales As Globales
        Dim sTemp As String
        Dim xRespuesta As New XmlDocument
        Dim xTemp As New XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        oGlobales = Globales.GetInstance()
        Dim oParametro As New SqlParameter
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_CALCULAEPAGOECONSULTA"
        oParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        oParametro.Value = IdKatios
        oParametro = oCmdEjecutar.Parameters.Add("@PRESTAMO", SqlDbType.VarChar)
        oParametro.Value = isIdPrestamo
        oParametro = oCmdEjecutar.Parameters.Add("@CPAGADAS", SqlDbType.Int)
        oParametro.Value = iCPagadas
        oParametro = oCmdEjecutar.Parameters.Add("@VMORA", SqlDbType.Decimal)
        oParametro.Value = dVMora
        ' SqlDbType.Date carries only the date part, so any time of day in dFechaGen is dropped.
        oParametro = oCmdEjecutar.Parameters.Add("@FECHAGEN", SqlDbType.Date)
        oParametro.Value = dFechaGen
        xResultado = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError, False)
        Return xResultado
    End Function

    ''' <summary>
    ''' Runs the same SP_CALCULAEPAGO as updEstadoTRX but in a transaction of its own. It commits on
    ''' lError 0, rolls back otherwise, and closes the connection on both paths. It returns Nothing
    ''' when no transaction could be opened.
    ''' </summary>
    Public Function updEstadoTRXSinC(IdKatios As String, isIdPrestamo As String, Optional ByRef lError As Long = 0, Optional ByRef sError As String = "") As XmlDocument
        Dim sResultado As String
        Dim oGlobales As Globales
        Dim sTemp As String
        Dim xRespuesta As New XmlDocument
        Dim xTemp As New XmlDocument
        Dim oCmdEjecutar As SqlCommand
        Dim oSQL As New GSQL(gsConexion)
        oGlobales = Globales.GetInstance()
        Dim oParametro As New SqlParameter
        oCmdEjecutar = oSQL.crearTransaccion(lError, sError)
        If oCmdEjecutar Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        Else
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandType = CommandType.StoredProcedure
            oCmdEjecutar.CommandText = "SP_CALCULAEPAGO"
            oParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            oParametro.Value = IdKatios
            oParametro = oCmdEjecutar.Parameters.Add("@PRESTAMO", SqlDbType.VarChar)
            oParametro.Value = isIdPrestamo
            sResultado = oSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sError)
            If lError = 0 Then
                oCmdEjecutar.Transaction.Commit()
                xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                oCmdEjecutar.Transaction.Rollback()
                xRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            End If
            oSQL.closeConnection()
            Return xRespuesta
        End If
    End Function
End Class
