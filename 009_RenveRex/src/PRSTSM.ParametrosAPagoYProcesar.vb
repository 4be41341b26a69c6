' Totals payment amounts from an accounting journal, builds the payment-rule FLAG markup, and
' saves detail records for the PRSTSM identified by IdPrestamo. addParametrosAPago sums three
' DETALLE accounts over every ENCABEZADO and stamps the totals on the journal root.
' getFlagsDefecto reads the product's payment settings (from its argument or the XProductoO field,
' row chosen by Producto) into a FLAG string, and for each installment concept asks
' getFlagxParametroPorRef whether a parameter document replaces the default APLICA. Both procesar
' overloads write oDetalle's XML through FRNLorrinix and then run optional updates, all on the
' caller's SqlCommand and sharing lError.
Imports System.Xml
Imports System.Xml.XPath
Imports ElraZo
Imports PrisaDex
Imports wnvhtmltopdf
Imports mxparser

Imports System.Data.SqlClient
Imports System.Web

Imports System.Web.HttpContext

Partial Public Class PRSTSM

    ''' <summary>
    ''' Sums the Valor of the IMTOTAL, IPAGADO and KPAGADO DETALLE rows across all
    ''' /DIARIO/TIPOTRX/ENCABEZADO nodes and appends the totals as same-named root attributes. For
    ''' example, two headers with IMTOTAL 100 and 50 give IMTOTAL="150". A header without one of
    ''' those rows adds nothing to that total.
    ''' </summary>
    Public Function addParametrosAPago(ByVal xContabilidad As XmlDocument) As XmlDocument

        Try
            Dim dImTotal As Double = 0
            Dim dPagado As Double = 0
            Dim dCapitalP As Double = 0

            For Each xtipo As XmlNode In xContabilidad.SelectNodes("/DIARIO/TIPOTRX")
                For Each node As XmlNode In xtipo.SelectNodes("ENCABEZADO")
                    ' CType uses the current culture to parse Valor, so the decimal separator in
                    ' the XML must match it.
                    If node.SelectSingleNode("DETALLE[@NombreCuenta='IMTOTAL']") IsNot Nothing Then dImTotal += CType(node.SelectSingleNode("DETALLE[@NombreCuenta='IMTOTAL']/@Valor").Value, Double)
                    If node.SelectSingleNode("DETALLE[@NombreCuenta='IPAGADO']") IsNot Nothing Then dPagado += CType(node.SelectSingleNode("DETALLE[@NombreCuenta='IPAGADO']/@Valor").Value, Double)
                    If node.SelectSingleNode("DETALLE[@NombreCuenta='KPAGADO']") IsNot Nothing Then dCapitalP += CType(node.SelectSingleNode("DETALLE[@NombreCuenta='KPAGADO']/@Valor").Value, Double)

                Next

            Next
            ' The attributes are created only after both loops finish, so a bad Valor sends
            ' control to the Catch before the root is changed.
            Dim oAtrIMTotal As XmlAttribute = xContabilidad.CreateAttribute("IMTOTAL")
            ' Assigning a Double to the String Value relies on implicit conversion, which also
            ' uses the current culture.
            oAtrIMTotal.Value = dImTotal
            Dim oAtrIPagado As XmlAttribute = xContabilidad.CreateAttribute("IPAGADO")
            oAtrIPagado.Value = dPagado
            Dim oAtrKPagado As XmlAttribute = xContabilidad.CreateAttribute("KPAGADO")
            oAtrKPagado.Value = dCapitalP
            xContabilidad.DocumentElement.Attributes.Append(oAtrIMTotal)
            xContabilidad.DocumentElement.Attributes.Append(oAtrIPagado)
            xContabilidad.DocumentElement.Attributes.Append(oAtrKPagado)

            Return xContabilidad

        Catch ex As Exception

            ' On any failure the caller still gets the same document back, without the totals
            ' attributes.
            Return xContabilidad

        End Try
    End Function

    Private Function getFlagxParametroPorRef(ByVal xParametros As XmlDocument, ByVal XNode As XmlNode, ByVal sTipo As String) As String

        Try
            Dim sFlags As String = ""
            If xParametros IsNot Nothing Then
                If xParametros.SelectSingleNode("/PARAMETROS/ATRIBUTO[@ID='FLAGS']/FLAGS/FLAG[@NOMBRE = '" & XNode.Attributes("NOMBRE").Value & "' and @TIPO='" & sTipo & "']") IsNot Nothing Then
                    ' The emitted TIPO is always "CUOTA", whatever sTipo was matched. Only APLICA
                    ' comes from the parameter document.
                    sFlags = "<FLAG NOMBRE=" + """" & XNode.Attributes("NOMBRE").Value & """ " & "TIPO=" & """" & "CUOTA" & """ " & "APLICA=" & """" & xParametros.SelectSingleNode("/PARAMETROS/ATRIBUTO[@ID='FLAGS']/FLAGS/FLAG[@NOMBRE = '" & XNode.Attributes("NOMBRE").Value & "' and @TIPO='" & sTipo & "']/@APLICA").Value + """ " + "SIGLA=" & """" & XNode.Attributes("SIGLA").Value
                    Return sFlags
                ElseIf xParametros.SelectSingleNode("/PARAMETROS/ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE = '" & XNode.Attributes("NOMBRE").Value & "'  and @TIPO='" & sTipo & "' ]") IsNot Nothing Then
                    sFlags = "<FLAG NOMBRE=" + """" & XNode.Attributes("NOMBRE").Value & """ " & "TIPO=" & """" & "CUOTA" & """ " & "APLICA=" & """" & xParametros.SelectSingleNode("/PARAMETROS/ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE = '" & XNode.Attributes("NOMBRE").Value & "'  and @TIPO='" & sTipo & "' ]/@APLICA").Value + """ " + "SIGLA=" & """" & XNode.Attributes("SIGLA").Value
                    Return sFlags
                Else
                    Return ""
                End If

            End If
            ' Reached only when xParametros is Nothing.
            Return ""
        Catch ex As Exception
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Builds a flat sequence of FLAG elements with no single root element, so any consumer must
    ''' wrap it before parsing. Fixed flags come first. If isAPFCapital is True, then ABCAPITAL,
    ''' APFCAPITAL and APVCAPITAL are all APLICA="1", otherwise all "0". Installment, total and
    ''' MADURADAS flags follow, read from the product row.
    ''' </summary>
    Private Function getFlagsDefecto(ByVal iASFavor As Integer, ByVal isAPFCapital As Boolean, Optional ByVal ixProducto As XmlDocument = Nothing, Optional ByVal iAplicaEx As Integer = 0, Optional ByVal xParametros As XmlDocument = Nothing) As String
        Dim sFlags As String

        Dim xProducto As XmlDocument = New XmlDocument
        Dim xpagosT As XmlDocument = New XmlDocument
        Dim xPagosc, xPagosTotal As XmlDocument
        xPagosc = New XmlDocument
        xPagosTotal = New XmlDocument

        ' The product XML is copied with LoadXml, so the caller's document and XProductoO are not
        ' modified.
        If ixProducto IsNot Nothing Then
            xProducto.LoadXml(ixProducto.OuterXml)
        Else
            If XProductoO IsNot Nothing Then
                xProducto.LoadXml(XProductoO.OuterXml)
            Else
                ' This error text is returned in place of flags, so callers must tell it apart
                ' from valid markup.
                Return "ERROR FALTA CONFIGURACION DE PRODUCTOS"
            End If

        End If

        ' The xAPLPago, PagoCuota and PagoTotal attributes each hold a whole XML document as text.
        ' A missing row or attribute here throws, because this method has no Try.
        xpagosT.LoadXml(xProducto.DocumentElement.SelectSingleNode("row[@Nombre='" & Producto & "']/@xAPLPago").Value)
        xPagosc.LoadXml(xProducto.DocumentElement.SelectSingleNode("row[@Nombre='" & Producto & "']/@PagoCuota").Value)
        xPagosTotal.LoadXml(xProducto.DocumentElement.SelectSingleNode("row[@Nombre='" & Producto & "']/@PagoTotal").Value)

        'Flags para PAGOS DE CUOTA
        sFlags = sFlags + "<FLAG  NOMBRE=""ASFCUOTA"" APLICA=""" & iASFavor & """ />"
        sFlags = sFlags + "<FLAG  NOMBRE=""AEX"" APLICA=""" & iAplicaEx & """ />" 'Aplicar Ex pagos
        'ABCAPITAL
        If isAPFCapital Then
            sFlags = sFlags + "<FLAG  NOMBRE=""ABCAPITAL"" APLICA=""" & 1 & """ />" 'Aplicar Capital pagos
            'APFCAPITAL
            sFlags = sFlags + "<FLAG  NOMBRE=""APFCAPITAL"" APLICA=""" & 1 & """ />" 'Aplicar Capital pagos
            'APVCAPITAL
            sFlags = sFlags + "<FLAG  NOMBRE=""APVCAPITAL"" APLICA=""" & 1 & """ />" 'Aplicar Capital pagos
        Else
            'ABCAPITAL
            sFlags = sFlags + "<FLAG  NOMBRE=""ABCAPITAL"" APLICA=""" & 0 & """ />" 'Aplicar Capital pagos
            'APFCAPITAL
            sFlags = sFlags + "<FLAG  NOMBRE=""APFCAPITAL"" APLICA=""" & 0 & """ />" 'Aplicar Capital pagos
            'APVCAPITAL
            sFlags = sFlags + "<FLAG  NOMBRE=""APVCAPITAL"" APLICA=""" & 0 & """ />" 'Aplicar Capital pagos

        End If

        '=====DETALLES DE PAGOS
        sFlags = sFlags + "<FLAG  NOMBRE=""APAGOVEN"" APLICA=""" & 1 & """ />" 'Aplicar pagos de Vencidos
        'Aplicar Capital pagos
        sFlags = sFlags + "<FLAG  NOMBRE=""APACAPITAL"" APLICA=""" & 1 & """ />" 'Aplicar Capital pagos
        'APAGOACT
        sFlags = sFlags + "<FLAG  NOMBRE=""APAGOACT"" APLICA=""" & 1 & """ />" ' Aplicar Actuales
        sFlags = sFlags + "<FLAG  NOMBRE=""APAGOFUT"" APLICA=""" & 1 & """ />" ' Aplicar Futuras
        'aplicar a favor
        sFlags = sFlags + "<FLAG  NOMBRE=""ASFAVOR"" APLICA=""" & 1 & """ />" ' Aplicar AFavor

        Dim sFlagxParametro As String

        ' Each PCUOTA gives one FLAG with APLICA="1" unless the parameter document overrides it.
        ' Both branches leave the SIGLA value open so the MORA suffix below can close the element.
        For Each xCuota As XmlNode In xPagosc.SelectNodes("/PGCUOTA/PCUOTA")
            sFlagxParametro = getFlagxParametroPorRef(xParametros, xCuota, "CUOTA")
            If sFlagxParametro = "" Then
                sFlags = sFlags + "<FLAG NOMBRE=" + """" & xCuota.Attributes("NOMBRE").Value & """ " + "TIPO=" + """" & "CUOTA" & """ " & "APLICA=""" + CStr(1) + """ " + "SIGLA=" + """" & xCuota.Attributes("SIGLA").Value
            Else
                sFlags = sFlags + sFlagxParametro
            End If

            ' MORA="1" only when REGLA, trimmed and upper-cased, equals MORA. Any other rule gives
            ' MORA="0".
            If xCuota.Attributes("REGLA").Value.Trim.ToUpper = "MORA" Then
                sFlags = sFlags + """ MORA=""" + CStr(1) + """/>"
            Else
                sFlags = sFlags + """ MORA=""" + CStr(0) + """/>"
            End If
        Next
        ' Totals flags are never overridden by parameters and always carry APLICA="1" and
        ' MORA="0".
        For Each xTotal As XmlNode In xPagosTotal.SelectNodes("/PGTOTAL/PTOTAL")
            sFlags = sFlags + "<FLAG NOMBRE=" + """" & xTotal.Attributes("NOMBRE").Value & """ " & "TIPO=" & """" & "TOTAL" & """ " & "APLICA=" & """" & CStr(1) & """ " & "MORA=""" & CStr(0) & """/>"
        Next
        ' When a MADURADAS policy exists, the FLAG becomes a container whose FLG children copy
        ' each CONCEPTO's APLICA. Otherwise a self-closing FLAG with APLICA="0" is written.
        If xpagosT.SelectSingleNode("PAGOS/POLITICAS/TIPO[@NOMBRE='MADURADAS']") IsNot Nothing Then
            sFlags = sFlags + "<FLAG NOMBRE=""MADURADAS""" + " TIPO=""CUOTA"" " + "APLICA=""" & 1 & """" & ">"
            For Each xTipo As XmlNode In xpagosT.SelectNodes("PAGOS/POLITICAS/TIPO[@NOMBRE='MADURADAS']/CONCEPTO")
                sFlags = sFlags + "<FLG NOMBRE=" + """" & xTipo.Attributes("NOMBRE").Value & """ " & "TIPO=" + """" & "CUOTA" & """ " + "APLICA=""" + xTipo.Attributes("APLICA").Value + """/>"
            Next
            sFlags = sFlags + "</FLAG>"
        Else
            sFlags = sFlags + "<FLAG NOMBRE=""MADURADAS""" + " TIPO=""CUOTA"" " + "APLICA=""" & 0 & """" & "/>"
        End If




        Return sFlags

    End Function

    ''' <summary>
    ''' Writes oDetalle's update XML as detail rows linked to the given header id. If idTRX is
    ''' nonzero, it then optionally refreshes the PRSTSM fields, its balances and its concepts, in
    ''' that order. It always returns Nothing, and outcomes are reported only through lError.
    ''' </summary>
    Public Function procesar(ByVal idTRX As String, ByVal iIdDiario As String, ByVal dEncabezado As Decimal, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, Optional ByVal actualizaPrst As Boolean = True, Optional ByVal actualizaSaldosPrst As Boolean = True, Optional ByVal sConceptos As String = "") As String

        Dim oXMLD As New XmlDocument
        Dim [oF] As New FRNLorrinix(Me.gsIdLorrinix)


        oXMLD = oDetalle.getXMLActualizacion
        Dim uaXChildNodes As XmlNodeList = oXMLD.SelectNodes("/DETALLES/DETALLE")
        ' When idTRX is 0 nothing is written at all, including the optional updates.
        If idTRX <> 0 Then
            [oF].prestamosDetalle_add(idTRX, iIdDiario, IdPrestamo, (oXMLD.OuterXml), oCmdEjecutar, lError, dEncabezado)
            'actualizar montos capital,ganado,capital pagado,ganado pagado
            'actualizacion de prestamos campos-- capital otorgado y ganancia otorgada
            If actualizaPrst Then
                [oF].prestamos_upd(Me, oCmdEjecutar, lError)
            End If

            '----------------------------------------------------------------
            If actualizaSaldosPrst Then
                [oF].prestamos_updSaldosP(Me, oCmdEjecutar, lError)    'Actualizacion del estado de cuenta del prestamo nuevo saldo
            End If

            If Not sConceptos = "" Then
                [oF].prestamosConcepto_InsertUpdate(Me.IdPrestamo, sConceptos, oCmdEjecutar, lError)
            End If

        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Same flow as the overload above, but it first saves oDetalle's header (when present) and
    ''' takes the header id from that XML. It can also record paid installments from xCPEnc before
    ''' the other updates.
    ''' </summary>
    Public Function procesar(ByVal idTRX As String, ByVal iIdDiario As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, Optional ByVal actualizaPrst As Boolean = True, Optional ByVal actualizaSaldosPrst As Boolean = True, Optional ByVal sConceptos As String = "", Optional ByVal sCuota As String = "", Optional ByVal xCPEnc As XmlDocument = Nothing, Optional ByVal bActCPEnc As Boolean = False) As String

        Dim oXMLD As New XmlDocument
        Dim [oF] As New FRNLorrinix(Me.gsIdLorrinix)


        ' Assigning Nothing to a Decimal gives 0, which is what prestamosDetalle_add receives if
        ' the header is empty or has no IdEncabezado.
        Dim idEncabezado As Decimal = Nothing
        If Not oDetalle.isEmpty("ENCABEZADO") Then
            Dim xEnc As XmlDocument = oDetalle.getXMLEncabezado
            If Not xEnc.SelectSingleNode("ENCABEZADOS/ENCABEZADO").Attributes("IdEncabezado") Is Nothing Then idEncabezado = CType(xEnc.SelectSingleNode("ENCABEZADOS/ENCABEZADO").Attributes("IdEncabezado").Value, Decimal)
            'ENCABEZADOS/ENCABEZADO/@CUOTA
            'si la cuota viene en la transaccion y actualizo el estado de cuenta reemplazo la cuota del encabezado
            If Not sCuota = "" Then
                ' A CUOTA supplied with the transaction replaces the header's value before it is
                ' saved.
                xEnc.SelectSingleNode("/ENCABEZADOS/ENCABEZADO/@CUOTA").InnerText = sCuota
            End If
            [oF].EncabezadoPrstms_add(xEnc.OuterXml, Me.IdPrestamo, oCmdEjecutar, lError)
        End If

        oXMLD = oDetalle.getXMLActualizacion
        Dim uaXChildNodes As XmlNodeList = oXMLD.SelectNodes("/DETALLES/DETALLE")
        If idTRX <> 0 Then
            [oF].prestamosDetalle_add(idTRX, iIdDiario, IdPrestamo, (oXMLD.OuterXml), oCmdEjecutar, lError, idEncabezado)
            'actualizar montos capital,ganado,capital pagado,ganado pagado
            If bActCPEnc Then
                ' Runs only when bActCPEnc is True. xCPEnc defaults to Nothing, so callers setting
                ' the flag must also pass the document.
                [oF].prestamoCPagadasDetalle(xCPEnc, oCmdEjecutar, lError)
            End If

            'actualizacion de prestamos campos-- capital otorgado y ganancia otorgada
            If actualizaPrst Then
                [oF].prestamos_upd(Me, oCmdEjecutar, lError)
            End If

            '----------------------------------------------------------------
            If actualizaSaldosPrst Then
                ' Runs after prestamos_upd, so the balance refresh sees the fields just updated.
                [oF].prestamos_updSaldosP(Me, oCmdEjecutar, lError)    'Actualizacion del estado de cuenta del prestamo nuevo saldo
            End If

            If Not sConceptos = "" Then
                [oF].prestamosConcepto_InsertUpdate(Me.IdPrestamo, sConceptos, oCmdEjecutar, lError)
            End If

        End If

        Return Nothing
    End Function
End Class
