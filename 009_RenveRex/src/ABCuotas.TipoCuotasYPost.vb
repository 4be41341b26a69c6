' Builds and classifies the payment data for the installment-sweep payment method of the loan held
' in oPrstm. One routine turns the product's PagoCuota definition into a PAGO accounting template
' with every amount at zero. Another tags each installment to pay as own ("P") or funder ("V") in
' the shared HMTipoCuota map and records methods in HMMetodoCuota. The post path, called through
' the MetodPago interface, reads the amount from the parameter document, may first spend part of
' it on a negative SaldoAFavor, and hands the rest to aumentarSaldoAFavor. postS instead feeds a
' payment document to limpiarCS for future installments, and a last helper totals unfinanced
' administrative charges.
Imports PrisaDex
Imports System.Xml
Imports System.IO

Partial Public Class ABCuotas
    Implements MetodPago

    ''' <summary>
    ''' Produces a PAGO document whose amount attributes all start at '0'. It has one attribute per
    ''' installment component defined for the loan's product, plus a ValorMora attribute for
    ''' components flagged MORA, and child elements carrying the loan's document and identifier
    ''' fields.
    ''' </summary>
    Private Function crearXmlPagoContabilidadVtoV1() As Xml.XmlDocument
        Dim xDoc As New Xml.XmlDocument
        Dim xDAmortizacion As New Xml.XmlDocument
        Dim xDProductosO As New Xml.XmlDocument
        Dim xRetorno As Xml.XmlNode
        Dim sTituloColumna As String
        Dim LorrinixPro As FRNLorrinix
        Dim dListaOrdenC As New Dictionary(Of String, Decimal)
        Dim dListaOrden As New Dictionary(Of String, Decimal)

        ' A product document already cached on the loan is reused; otherwise it is fetched for the
        ' loan's product. Either way the first /RESPUESTA/row must exist and carry PagoCuota,
        ' whose text is itself XML loaded as a second document.
        If oPrstm.XProductoO Is Nothing Then
            LorrinixPro = New FRNLorrinix(oPrstm.IdLorrinix)
            xDProductosO = LorrinixPro.empresa_DProductosxFondo(oPrstm.Producto)
        Else
            xDProductosO = oPrstm.XProductoO
        End If
        xRetorno = xDProductosO.SelectSingleNode("/RESPUESTA/row")
        xDAmortizacion.LoadXml(xRetorno.Attributes("PagoCuota").InnerText)
        Dim xTAmortizacion As Xml.XmlNode
        Dim sFP As String = ""

        For Each xTAmortizacion In xDAmortizacion.SelectNodes("PGCUOTA/PCUOTA")
            ' The column name is the text before the first hyphen of NOMBRE, minus its first
            ' character, lowercased, trimmed and then capitalized; e.g. " CAPITAL - X" gives
            ' "capital" and then "Capital". Something must remain after trimming, or First throws.
            sTituloColumna = xTAmortizacion.Attributes("NOMBRE").Value.Split("-")(0).Substring(1).ToLower.Trim
            Dim FP As Char = sTituloColumna.First
            sTituloColumna = FP.ToString.ToUpper + sTituloColumna.Substring(1)


            If sTituloColumna.ToUpper.Trim = "SANCIONES" Then
                sTituloColumna = "TotalSanciones"
            End If
            ' Names are appended without checking, so two components yielding the same name
            ' produce a duplicate attribute and LoadXml below throws.
            sFP = sFP & " " & sTituloColumna & "='0'"
            If xTAmortizacion.Attributes("MORA") IsNot Nothing Then
                Dim blnMora As Boolean = CBool(xTAmortizacion.Attributes("MORA").Value)
                If blnMora = True Then
                    ' SIGLA is read only when MORA is true, so it must be present on those
                    ' components.
                    sFP = sFP & " ValorMora" & xTAmortizacion.Attributes("SIGLA").Value & "='0'"
                End If
            End If
        Next
        Dim sXml As String = "<PAGO TotalC='0' TotalCCorriente='0' ValorMoraC='0' Diario='' " & sFP & " >"
        sXml = sXml & "<NDoc>" & oPrstm.NDoc & "</NDoc>"
        sXml = sXml & "<NDocFondeador>" & oPrstm.NDocFondeador & "</NDocFondeador>"
        sXml = sXml & "<NDocPagaduria>" & oPrstm.NDocPagaduria & "</NDocPagaduria>"
        sXml = sXml & "<TDoc>" & oPrstm.TDoc & "</TDoc>"
        sXml = sXml & "<TDocFondeador>" & oPrstm.TDocFondeador & "</TDocFondeador>"
        sXml = sXml & "<TDocPagaduria>" & oPrstm.TDocPagaduria & "</TDocPagaduria>"
        sXml = sXml & "<IdPrestamo>" & oPrstm.IdPrestamo & "</IdPrestamo>"
        sXml = sXml & "<TRXIngreso/></PAGO>"
        xDoc.LoadXml(sXml)

        Return xDoc
    End Function

    ''' <summary>
    ''' Fills HMTipoCuota with "P" (own) or "V" (funder) per installment number found in CUOTAAPAGAR
    ''' and returns olsTipo and olsMetodo through ByRef. In file mode, entries already in
    ''' HMTipoCuota are kept, so an earlier classification of an installment wins.
    ''' </summary>
    Private Function validarTipoCuotas(ByVal xDocPagos As Xml.XmlDocument, ByRef olsTipo As String, ByRef olsMetodo As String, sMetodoCargueVenta As String) As Boolean
        Dim iNroCuotaPendiente As Integer
        Dim LorrinixFondo As New FRNLorrinix(oPrstm.IdLorrinix)
        Dim xDocVentasFutura As New Xml.XmlDocument
        Dim xNoCuotasPagadas As Xml.XmlNode

        Dim xNoCuotasFuturas As Xml.XmlNode
        Dim xNoCuotas As Xml.XmlNode
        ' In file mode, classification comes from the pending-sales file for this IdLorrinix, and
        ' any exception in this branch becomes a False result.
        If sMetodoCargueVenta.Trim.ToUpper = "ARCHIVO" Then
            Try
                If File.Exists("C:\Desarrollo\BD\AVentas\" & oPrstm.IdLorrinix & "\VTAPEND.xml") Then
                    xDocVentasFutura.Load("C:\Desarrollo\BD\AVentas\" & oPrstm.IdLorrinix & "\VTAPEND.xml")
                Else
                    ' A missing file is treated as no sale, so every installment of a funded loan
                    ' ends up "V" through the second loop.
                    xDocVentasFutura = Nothing
                End If

                ' Both funder document fields must be non-empty for the loan to be handled as
                ' funded.
                If oPrstm.NDocFondeador <> "" And oPrstm.TDocFondeador <> "" Then

                    If xDocVentasFutura IsNot Nothing AndAlso xDocVentasFutura.SelectSingleNode("/RESPUESTA/PRESTAMO[@CTIVO='" & oPrstm.Ctivo & "']") IsNot Nothing Then
                        For Each xNoCuotasPagadas In xDocPagos.SelectNodes("/PRESTAMO/CUOTAAPAGAR/Cuota")
                            iNroCuotaPendiente = CInt(xNoCuotasPagadas.Attributes("NoCuota").Value)
                            ' The sale starts at the file's CUOTA: installments at or after it go
                            ' to the funder, earlier ones stay own. E.g. CUOTA 5 with installments
                            ' 3, 4, 5 and 6 gives 3 and 4 "P", and 5 and 6 "V".
                            If CDbl(xDocVentasFutura.SelectSingleNode("/RESPUESTA/PRESTAMO[@CTIVO='" & oPrstm.Ctivo & "']/@CUOTA").InnerText) <= iNroCuotaPendiente Then
                                If HMTipoCuota.ContainsKey(iNroCuotaPendiente) = False Then
                                    HMTipoCuota.Add(iNroCuotaPendiente, "V")
                                End If
                            Else
                                ' These values are overwritten after the loops, so a funded loan
                                ' always returns FONDO and the funder's FDMetodologiaPago.
                                olsTipo = "PROPIO"
                                olsMetodo = "0"
                                If HMTipoCuota.ContainsKey(iNroCuotaPendiente) = False Then
                                    HMTipoCuota.Add(iNroCuotaPendiente, "P")
                                End If
                            End If
                        Next
                    End If

                    ' Installments not classified above, as when the file or the loan's entry is
                    ' absent, default to funder.
                    For Each xNoCuotasFuturas In xDocPagos.SelectNodes("/PRESTAMO/CUOTAAPAGAR/Cuota")
                        iNroCuotaPendiente = CInt(xNoCuotasFuturas.Attributes("NoCuota").Value)
                        If HMTipoCuota.ContainsKey(iNroCuotaPendiente) = False Then
                            HMTipoCuota.Add(iNroCuotaPendiente, "V")
                        End If
                    Next
                    olsMetodo = LorrinixFondo.getFondeadorPorValor(oPrstm.NDocFondeador, oPrstm.TDocFondeador, "FDMetodologiaPago")
                    olsTipo = "FONDO"
                Else

                    ' Without a funder every installment is own and the method is "0"; with no
                    ' installments, olsTipo and olsMetodo keep what the caller passed.
                    For Each xNoCuotas In xDocPagos.SelectNodes("/PRESTAMO/CUOTAAPAGAR/Cuota")
                        iNroCuotaPendiente = CInt(xNoCuotas.Attributes("NoCuota").Value)
                        olsTipo = "PROPIO"
                        olsMetodo = "0"
                        If HMTipoCuota.ContainsKey(iNroCuotaPendiente) = False Then
                            HMTipoCuota.Add(iNroCuotaPendiente, "P")
                        End If
                    Next
                End If

            Catch ex As Exception
                Return False
            End Try
        Else
            ' Otherwise each installment carries its own TIPO and METODO. olsTipo ends with the
            ' type of the last installment that has TIPO, and any value other than PROPIO counts
            ' as funder. This branch has no Try, so exceptions reach the caller.
            olsTipo = String.Empty
            olsMetodo = String.Empty

            For Each xNoCuotas In xDocPagos.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes
                iNroCuotaPendiente = CInt(xNoCuotas.Attributes("NoCuota").Value)
                If xNoCuotas.Attributes("TIPO") IsNot Nothing Then
                    If xNoCuotas.Attributes("TIPO").Value = "PROPIO" Then
                        olsTipo = "PROPIO"
                    Else
                        olsTipo = "FONDO"
                    End If

                    If HMTipoCuota.ContainsKey(iNroCuotaPendiente) = False Then
                        If xNoCuotas.Attributes("TIPO").Value = "PROPIO" Then
                            HMTipoCuota.Add(iNroCuotaPendiente, "P")
                        Else
                            HMTipoCuota.Add(iNroCuotaPendiente, "V")
                        End If
                    Else
                        ' Here a repeated installment number is rejected instead of skipped;
                        ' installments processed before the failure stay in both maps.
                        Return False
                    End If
                End If
                If xNoCuotas.Attributes("METODO") IsNot Nothing Then
                    HMMetodoCuota.Add(iNroCuotaPendiente, xNoCuotas.Attributes("METODO").Value)
                Else
                    ' METODO is required on every installment, even one without TIPO.
                    Return False
                End If
            Next
            Return True
        End If
        Return True
    End Function

    ''' <summary>
    ''' Takes the amount from ATRIBUTO VLR and may replace it with the current SaldoAFavor. Under
    ''' the SCONTRA policy it can spend part of the amount on a negative SaldoAFavor, then applies
    ''' what remains through aumentarSaldoAFavor under the ASFAVOR policy and flag. Returns the
    ''' document from the last step that ran.
    ''' </summary>
    Private Function post(ByRef xParametros As XmlDocument, oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, ByVal lIdiario As Long) As XmlDocument Implements MetodPago.post
        Dim bHacerPost As Boolean = True
        Dim OSaldoFavorAplicado As Decimal = 0
        Dim blnSaldosCubiertos As Boolean = False
        Dim dCreditos As Decimal = -1
        Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Estado Post Entro")
        Dim dCapital As Decimal = CDec(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText)
        ' When the ASFCUOTA flag applies, the existing SaldoAFavor becomes the amount.
        ' blnSaldosCubiertos then skips the SCONTRA step, and dCreditos carries the balance
        ' instead of staying -1.
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']") IsNot Nothing AndAlso CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']").Attributes("APLICA").Value) Then
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas utiliza valor de saldo a favor")
            dCapital = CDec(oPrstm.PRSTMSSALDOS.SaldoAFavor)
            blnSaldosCubiertos = True 'Aplico a favor
            dCreditos = CDec(oPrstm.PRSTMSSALDOS.SaldoAFavor)
        End If
        Dim xDoc As Xml.XmlDocument
        If validarPolitica("POST", "SCONTRA", xParametros, oCmdEjecutar) Then
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica disminución de saldo en contra Entro")
            If oPrstm.PRSTMSSALDOS.SaldoAFavor < 0 AndAlso Not blnSaldosCubiertos Then
                ' Worked example: with SaldoAFavor -300 and 200 paid, all 200 goes to the balance
                ' and nothing remains. With 1000 paid, 300 clears the balance and dCapital becomes
                ' 1000 + (-300) = 700.
                If dCapital <= (-oPrstm.PRSTMSSALDOS.SaldoAFavor) Then 'Si el dinero alcanza para arrasar solo saldo en contra
                    xDoc = CType(aumentarSaldoAFavor(xParametros, dCapital, oCmdEjecutar, lError, lIdiario), XmlDocument)
                    dCapital = 0
                Else 'Si el dinero no alcanza para arrasar saldo en contra debe tomar el valor de SaldoEncontra y pasarlo por todo lo alojado validando si alcanza o no
                    OSaldoFavorAplicado = oPrstm.PRSTMSSALDOS.SaldoAFavor
                    xDoc = CType(aumentarSaldoAFavor(xParametros, -oPrstm.PRSTMSSALDOS.SaldoAFavor, oCmdEjecutar, lError, lIdiario), XmlDocument)
                    dCapital = dCapital + OSaldoFavorAplicado
                End If
            End If
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica saldo a favor Salio")
        End If

        If validarPolitica("POST", "ASFAVOR", xParametros, oCmdEjecutar) AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFAVOR']") IsNot Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFAVOR']").Attributes("APLICA").Value) = True Then
                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica saldo a favor Entro")
                ' This overload also receives the coverage flag, dCreditos and the document
                ' produced by the SCONTRA step, if that step ran; its result replaces xDoc.
                xDoc = aumentarSaldoAFavor(xParametros, dCapital, blnSaldosCubiertos, dCreditos, xDoc, oCmdEjecutar, lError, lIdiario)
                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica saldo a favor Salio")
            End If
        End If
        Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Estado Post Salio")
        Return xDoc
    End Function

    ''' <summary>
    ''' Reads VLR, or SaldoAFavor when ASFCUOTA applies, and under the ASFAVOR policy and flag
    ''' passes xDoc to limpiarCS with the "FUTURAS" scope. Returns Nothing when that step does not
    ''' run.
    ''' </summary>
    Private Function postS(ByVal xDoc As Xml.XmlDocument, ByVal xParametros As XmlDocument, oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long) As Xml.XmlDocument
        Dim bHacerPost As Boolean = True
        Dim blnSaldosCubiertos As Boolean = False
        Dim dCreditos As Decimal = -1
        Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Estado Post Entro")
        Dim dCapital As Decimal = CDec(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText)
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']") IsNot Nothing AndAlso CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']").Attributes("APLICA").Value) Then
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas utiliza valor de saldo a favor")
            dCapital = CDec(oPrstm.PRSTMSSALDOS.SaldoAFavor)
            blnSaldosCubiertos = True 'Aplico a favor
            dCreditos = CDec(oPrstm.PRSTMSSALDOS.SaldoAFavor)
        End If
        Dim xDocPagos As Xml.XmlDocument = Nothing
        If validarPolitica("POST", "ASFAVOR", xParametros, oCmdEjecutar) AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFAVOR']") IsNot Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFAVOR']").Attributes("APLICA").Value) = True Then
                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica saldo a favor Entro")
                If xDocPagos Is Nothing Then
                    xDocPagos = xDoc
                End If
                ' xDocPagos has just been set to xDoc, so the else branch runs whenever xDoc
                ' serializes to non-empty text.
                If xDocPagos.OuterXml = "" Then
                    xDocPagos = xDoc
                Else
                    If xDoc.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Count > 0 Then
                        ' The amount is recorded as an SAFavor attribute on the last Cuota under
                        ' CUOTAAPAGAR, formatted by CStr under the current culture. Nothing is
                        ' added when there are no installments.
                        Dim xAtributoSA As XmlAttribute = xDocPagos.CreateAttribute("SAFavor")
                        xAtributoSA.Value = CStr(dCapital)
                        Dim xCDoc As XmlNode = xDoc.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Item(xDoc.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Count - 1)
                        xCDoc.Attributes.Append(xAtributoSA)
                    End If
                End If
                ' xDocPagos refers to the same object as xDoc, so any in-place changes limpiarCS
                ' makes also appear in the caller's document.
                Call limpiarCS(xDocPagos, xParametros, "FUTURAS", dCapital, bHacerPost, oCmdEjecutar, lError, Nothing)
                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica saldo a favor Salio")
            End If
        End If
        Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Estado Post Salio")
        Return xDocPagos
    End Function

    ''' <summary>
    ''' Sums Valor over the loan's charges with TipoCargo ADMIN and FinIncluido 0. E.g. an
    ''' unfinanced ADMIN 100, an ADMIN 50 with FinIncluido 1 and an unfinanced charge of another
    ''' type worth 30 give 100; no charges give 0.
    ''' </summary>
    Private Function getDescuentosDisponible() As Decimal
        Dim oPrstc As PRSTSM = oPrstm
        Dim CantidadDiasIncorp As Integer = oPrstc.DiasIncorporacion
        Dim dDescuentoIncorp As Decimal = 0
        For Each oPRSTCC As PrisaDex.PrestamosCargos In oPrstc.PrestamosCargos
            If oPRSTCC.FinIncluido = 0 Then

                If oPRSTCC.TipoCargo = "ADMIN" And oPRSTCC.FinIncluido = 0 Then
                    dDescuentoIncorp += oPRSTCC.Valor
                End If
            End If
        Next
        Return dDescuentoIncorp
    End Function
End Class
