' Builds, for one installment number, an XML fragment with one TRX element per Diario node that
' posted payments to it, reporting paid amounts, days and charges for late payment, credit
' balance, remaining balances per concept and a sale label. The Diario entries and the product's
' payment-concept definition come from the cached documents gxTrxCuotaT and XProductoO when set,
' otherwise from FRNKatios calls on the caller's SqlCommand. A flags document chooses which
' MORA-rule concepts report their own late figures. Diario nodes are handled in document order,
' and the previous late date, the last capital late charge and the set of already-reported
' balances carry from one Diario to the next.
Imports PrisaDex
Imports ElraZo
Imports System
Imports System.Data.SqlClient
Imports System.Xml
Imports CultureInfo = System.Globalization.CultureInfo
Imports System.Xml.Linq
Imports IDAutomation.Windows.Forms.LinearBarCode
Imports wnvhtmltopdf
Imports wnvpdfmerge
Imports System.Globalization
Imports System.Web
Imports System.Web.Services

Partial Public Class PRSTSM

    ''' <summary>
    ''' iNoCuota is used as text inside XPath filters and also as a month offset for the due date,
    ''' so it must hold a whole number. The result is a sequence of TRX elements with no enclosing
    ''' root, and it is an empty string when no Diario produces one.
    ''' </summary>
    Public Function getPagoTrxParcialV2(ByVal iNoCuota As String, ByVal xCuotasVenta As XmlDocument, ByVal sFlags As String,
                                       ByVal oCmdEjecutar As SqlCommand) As String

        Dim isFirstPrstm As Boolean = True
        Dim dFinDeMora, dFinDeMoraAnt As Date
        Dim iValorMora As Double = 0
        Dim oFrnK As New FRNKatios(gsIdKatios)
        Dim xprod As XmlNode
        Dim xExec As XmlDocument
        Dim xPrstmsCuotaArq As XmlNode
        Dim xrslt As String = ""
        Dim cCts As XmlDocument
        Dim xdocProds As XmlDocument
        Dim htCCa As Dictionary(Of String, Decimal)

        Dim totalPagar As Decimal
        Dim dFechaI As Date
        Dim xdetalleSa As XmlNode
        Dim xFlags As XmlDocument
        Dim lComportamientoCapital As Boolean
        Dim lComportamientoMadurados As Boolean
        Dim oHtOp As Dictionary(Of String, Boolean)
        Dim oHtCtaOp As Dictionary(Of String, Decimal)
        Dim lstProdCta As List(Of String)

        ' Reuses the cached installment transactions when present, so no database call is made in
        ' that case.
        If gxTrxCuotaT Is Nothing Then
            xExec = oFrnK.prestamo_getTRXCuotaTrx(iNoCuota, IdPrestamo, oCmdEjecutar, False, False)
        Else
            xExec = gxTrxCuotaT
        End If

        cCts = New XmlDocument
        xdocProds = New XmlDocument
        htCCa = New Dictionary(Of String, Decimal)
        ' Reuses the cached product document when present, otherwise it is fetched for Producto.
        If XProductoO Is Nothing Then
            xdocProds = oFrnK.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)
        Else
            xdocProds = XProductoO
        End If
        xprod = xdocProds.SelectSingleNode("/RESPUESTA/row")
        ' The PagoCuota attribute holds XML text that describes the payment concepts. If there is
        ' no row, this line throws outside any Try and the whole call fails.
        cCts.LoadXml(xprod.Attributes.GetNamedItem("PagoCuota").InnerText)
        For Each xcta As XmlNode In cCts.SelectNodes("PGCUOTA/PCUOTA")
            ' Keys follow the pattern "d" + NOMBRE + "-" + SIGLA. For example, NOMBRE
            ' "TotalIntereses" with SIGLA "I" gives "dTotalIntereses-I". Each key is seeded with
            ' loParametros.Decimales, and a repeated NOMBRE/SIGLA pair throws on Add.
            htCCa.Add("d" & xcta.Attributes.GetNamedItem("NOMBRE").Value & "-" & xcta.Attributes.GetNamedItem("SIGLA").Value, loParametros.Decimales)
        Next

        xFlags = New XmlDocument
        lComportamientoCapital = False
        lComportamientoMadurados = False
        oHtOp = New Dictionary(Of String, Boolean)
        oHtCtaOp = New Dictionary(Of String, Decimal)
        lstProdCta = New List(Of String)
        ' Any failure here, such as malformed sFlags or a duplicate oHtOp key, is swallowed. Flags
        ' read before the failure stay in effect, and the rest default to False or are absent.
        Try
            xFlags.LoadXml(sFlags)
            If Not (xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='MADURADAS' and @TIPO='CUOTA']") Is Nothing) Then


                ' APLICA and MORA are text that is converted to Boolean, so they must read "True"
                ' or "False".
                lComportamientoMadurados = xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='MADURADAS' and @TIPO='CUOTA']").Attributes("APLICA").Value

            End If
            If Not (xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='CAPITAL' and @TIPO='CUOTA']") Is Nothing) Then


                lComportamientoCapital = xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='CAPITAL' and @TIPO='CUOTA']").Attributes("MORA").Value

            End If
            ' Each non-CAPITAL flag whose NOMBRE matches a concept with REGLA='MORA' enables key
            ' "I" + SIGLA + "TOTAL". For example, SIGLA "X" gives "IXTOTAL". The value is the
            ' flag's MORA attribute, or False when that attribute is missing.
            For Each xFlag As XmlNode In xFlags.SelectNodes("FLAGS/FLAG")
                If Not (xFlag.Attributes.GetNamedItem("NOMBRE").Value = "CAPITAL") Then

                    If (Not cCts.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & xFlag.Attributes("NOMBRE").Value & "' and @REGLA='MORA']") Is Nothing) Then

                        xPrstmsCuotaArq = cCts.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & xFlag.Attributes("NOMBRE").Value & "' and @REGLA='MORA']")
                        If Not (xFlag.Attributes("MORA") Is Nothing) Then
                            oHtOp.Add("I" & xPrstmsCuotaArq.Attributes.GetNamedItem("SIGLA").Value & "TOTAL", CType(xFlag.Attributes("MORA").Value, Boolean))
                        Else

                            oHtOp.Add("I" & xPrstmsCuotaArq.Attributes.GetNamedItem("SIGLA").Value & "TOTAL", False)
                        End If

                    End If
                End If

            Next

        Catch ex As Exception

        End Try

        ' Each Diario becomes one TRX. A Diario with no Detalle for this installment still yields
        ' a TRX with zero totals.
        For Each xDiario As XmlNode In xExec.SelectNodes("RESPUESTA/Diario")
            ' oHtCtaOp starts each Diario empty. The copy steps below move an empty key set back
            ' and forth, so it stays empty until late charges are added.
            oHtCtaOp.Clear()

            Dim htCCa1 As New Dictionary(Of String, Decimal)
            For Each kC In htCCa.Keys
                htCCa1.Add(kC, 0.0)
            Next
            'Para evitar el error de saldos negativos por sobrepago
            htCCa.Clear()
            For Each xcta As XmlNode In cCts.SelectNodes("PGCUOTA/PCUOTA")
                htCCa.Add("d" & xcta.Attributes.GetNamedItem("NOMBRE").Value & "-" & xcta.Attributes.GetNamedItem("SIGLA").Value, loParametros.Decimales)
            Next

            htCCa1.Clear()
            For Each kC In oHtCtaOp.Keys
                htCCa1.Add(kC, 0.0)
            Next
            oHtCtaOp.Clear()
            For Each kc In htCCa1.Keys
                oHtCtaOp.Add(kc, 0.0)
            Next
            htCCa1.Clear()
            ' Remembers where this Diario's output starts so that a failure can cut off the
            ' partial TRX.
            Dim iLenInicioTrx As Integer = xrslt.Length
            Try
                Dim dvalor As Decimal = 0.0
                'Total Capital a Recuperar
                For Each xDetalle As XmlNode In xDiario.SelectNodes("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle")
                    'Total Pagado
                    If xDetalle.Attributes.GetNamedItem("NombreCuenta").Value.ToUpper.Contains("PAGADO") Then
                        ' Removes "PAGADO" to get the concept SIGLA. For example, "IPAGADO"
                        ' becomes "I", which matches key "dTotalIntereses-I" on the text after the
                        ' hyphen, ignoring case.
                        Dim dPagoNombre As String = xDetalle.Attributes.GetNamedItem("NombreCuenta").Value.ToUpper.Replace("PAGADO", "")
                        Dim sLlaveConcepto As String = ""
                        For Each kCCi As String In htCCa.Keys
                            If kCCi.Split("-")(1).Trim.ToUpper = dPagoNombre.Trim.ToUpper Then
                                sLlaveConcepto = kCCi
                                Exit For
                            End If
                        Next
                        If sLlaveConcepto <> "" Then
                            ' A second PAGADO detail for the same concept in one Diario makes Add
                            ' throw, so the whole TRX is dropped by the Catch.
                            htCCa1.Add(sLlaveConcepto, htCCa(sLlaveConcepto) + Math.Round(CType(xDetalle.Attributes.GetNamedItem("Debito").Value, Decimal), oloParametros.Decimales))
                            dvalor += Math.Round(CType(xDetalle.Attributes.GetNamedItem("Debito").Value, Decimal), oloParametros.Decimales)
                        End If
                    End If

                Next


                ' When any concept was paid, htCCa keeps only those concepts. The later SCA
                ' lookups in this Diario can therefore match only paid concepts.
                If htCCa1.Count > 0 Then
                    htCCa.Clear()
                    For Each kC In htCCa1.Keys
                        htCCa.Add(kC, htCCa1(kC))
                    Next
                End If

                htCCa1.Clear()

                ' totalPagar is the sum of the rounded PAGADO debits, and it is written later as
                ' CuotaTotal.
                totalPagar = Math.Round(dvalor, oloParametros.Decimales)
                dFechaI = CType(xDiario.Attributes.GetNamedItem("FechaEfectiva").Value, Date)
                xrslt &= "<TRX "
                xrslt &= " IDDiario=""" & xDiario.Attributes.GetNamedItem("IdDiario").Value & """"

                ' Only REFERENCIA is XML-escaped. The other attribute values are inserted as they
                ' are.
                If Not xDiario.Attributes.GetNamedItem("Dato2") Is Nothing Then
                    xrslt &= " REFERENCIA=""" & System.Security.SecurityElement.Escape(xDiario.Attributes.GetNamedItem("Dato2").Value) & """"
                End If
                xrslt &= " Estado=""" & "2" & """"
                xrslt &= " NoCuota=""" & iNoCuota & """"
                ' The due date is FechaInicial plus iNoCuota months. In a custom .NET format, "/"
                ' is replaced by the current culture's date separator.
                xrslt += " FechaVencimiento=""" & FechaInicial.AddMonths(iNoCuota).ToString("yyyy/MM/dd") & """"


                Dim totalPagoActual As Decimal = 0.0
                Dim totalCorrienteP As Decimal = 0.0
                Dim totalPagadoActual As Decimal = 0.0
                Dim dCampos As String = ""

                ' This second pass matches PAGADO details the same way and splits each debit
                ' between current and other totals.
                For Each xDetalle As XmlNode In xDiario.SelectNodes("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle")


                    If xDetalle.Attributes.GetNamedItem("NombreCuenta").Value.ToUpper.Contains("PAGADO") Then
                        Dim dPagoNombre As String = xDetalle.Attributes.GetNamedItem("NombreCuenta").Value.ToUpper.Replace("PAGADO", "")
                        Dim sLlaveConcepto As String = ""
                        For Each kCCi As String In htCCa.Keys
                            If kCCi.Split("-")(1).Trim.ToUpper = dPagoNombre.Trim.ToUpper Then
                                sLlaveConcepto = kCCi
                                Exit For
                            End If
                        Next
                        If sLlaveConcepto <> "" Then
                            ' Derives a display name from the key's first part. For example,
                            ' "dTotalIntereses" loses its leading "d", becomes lowercase and loses
                            ' "total", which leaves "intereses". That becomes "Intereses" and then
                            ' "Interes". A name that becomes empty makes First throw and drops the
                            ' TRX.
                            Dim sNombreAtributo As String = sLlaveConcepto.Split("-")(0).Substring(1, sLlaveConcepto.Split("-")(0).Length - 1).ToLower.Trim
                            sNombreAtributo = sNombreAtributo.Replace("total", "")
                            sNombreAtributo = sNombreAtributo.First.ToString.ToUpper & sNombreAtributo.Substring(1)
                            If sNombreAtributo.ToUpper.Trim = "INTERESES" Then sNombreAtributo = "Interes"
                            dCampos &= " " & sNombreAtributo & "=""" & CType(Math.Round(CType(xDetalle.Attributes.GetNamedItem("Debito").Value, Decimal), oloParametros.Decimales), String) & """"


                            ' A debit counts toward totalCorrienteP only when its concept's
                            ' CORRIENTE attribute is true. A false or missing attribute, or no
                            ' concept with that SIGLA, sends it to totalPagadoActual.
                            If cCts.SelectSingleNode("PGCUOTA/PCUOTA[@SIGLA='" & sLlaveConcepto.Split("-")(1) & "']") IsNot Nothing Then
                                If Not cCts.SelectSingleNode("PGCUOTA/PCUOTA[@SIGLA='" & sLlaveConcepto.Split("-")(1) & "']").Attributes("CORRIENTE") Is Nothing Then
                                    If (CType(cCts.SelectSingleNode("PGCUOTA/PCUOTA[@SIGLA='" & sLlaveConcepto.Split("-")(1) & "']").Attributes("CORRIENTE").Value, Boolean)) Then
                                        totalCorrienteP += Math.Round(CType(xDetalle.Attributes.GetNamedItem("Debito").Value, Decimal), oloParametros.Decimales)
                                    Else
                                        totalPagadoActual += Math.Round(CType(xDetalle.Attributes.GetNamedItem("Debito").Value, Decimal), oloParametros.Decimales)
                                    End If
                                Else
                                    totalPagadoActual += Math.Round(CType(xDetalle.Attributes.GetNamedItem("Debito").Value, Decimal), oloParametros.Decimales)
                                End If
                            Else
                                totalPagadoActual += Math.Round(CType(xDetalle.Attributes.GetNamedItem("Debito").Value, Decimal), oloParametros.Decimales)
                            End If
                            totalPagoActual += Math.Round(CType(xDetalle.Attributes.GetNamedItem("Debito").Value, Decimal), oloParametros.Decimales)
                        End If

                    End If
                Next
                ' CuotaCorriente is the sum of the debits for concepts marked CORRIENTE.
                xrslt &= " CuotaCorriente=""" & totalCorrienteP & """"

                xrslt &= " Saldo=""" & 0 & """"


                xrslt &= " FechaPago=""" & dFechaI.ToString("yyyy/MM/dd") & """"

                ' Late-payment figures apply only when the effective date falls after the due
                ' date.
                If dFechaI > FechaInicial.AddMonths(iNoCuota) Then

                    ' The first late Diario counts days from the due date, and each later one
                    ' counts from the previous late Diario's date. For example, payments 10 and 25
                    ' days after the due date give 10 and 15 days. On-time Diarios do not move
                    ' this reference.
                    If isFirstPrstm Then
                        dFinDeMora = FechaInicial.AddMonths(iNoCuota)
                        dFinDeMoraAnt = dFechaI
                        isFirstPrstm = False
                    Else
                        dFinDeMora = dFinDeMoraAnt
                    End If
                    dFinDeMoraAnt = dFechaI


                    'Recalcular la Mora si Hubiese sido Parcialmente Pagada
                    If lComportamientoCapital Then
                        'Aca obtengo el valor de la mora
                        If xDiario.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']") IsNot Nothing Then
                            ' iValorMora changes only when IMTOTAL is positive. Otherwise it keeps
                            ' the value from an earlier Diario in this call, or 0.
                            If (Math.Round(CType(xDiario.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']").Attributes("Valor").Value, Decimal), oloParametros.Decimales) > 0) Then
                                iValorMora = CType(Math.Round(CType(xDiario.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']").Attributes("Valor").Value, Decimal), oloParametros.Decimales), Double)
                            End If
                        End If
                        xrslt &= " DiasMoraC= """ & DateDiff(DateInterval.Day, dFinDeMora, dFechaI) & """"

                        xrslt &= " ValorMoraC= """ & iValorMora & """"

                    Else
                        xrslt &= " DiasMoraC= ""0"""

                        xrslt &= " ValorMoraC= ""0"""


                    End If

                    For Each kMCd In oHtOp.Keys
                        If oHtOp(kMCd) Then
                            ' Recovers the SIGLA from the key. For example, "IXTOTAL" becomes "IX"
                            ' and then "X", which is used in the DiasMoraX and ValorMoraX names.
                            Dim sCta As String = kMCd.ToUpper.Replace("TOTAL", "")
                            sCta = sCta.Substring(1, sCta.Length - 1)
                            If (xDiario.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='" & kMCd & "']") IsNot Nothing) Then

                                ' A matching detail whose Valor is zero or negative emits no
                                ' DiasMora or ValorMora attributes. Only a missing detail writes
                                ' explicit zeros.
                                If (Math.Round(CType(xDiario.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='" & kMCd & "']").Attributes("Valor").Value, Decimal), oloParametros.Decimales) > 0) Then
                                    Dim decValorMora = Math.Round(CType(xDiario.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='" & kMCd & "']").Attributes("Valor").Value, Decimal), oloParametros.Decimales)

                                    oHtCtaOp.Add(kMCd, decValorMora)
                                    xrslt &= " DiasMora" & sCta & "= """ & DateDiff(DateInterval.Day, dFinDeMora, dFechaI) & """"

                                    xrslt &= " ValorMora" & sCta & "= """ & decValorMora & """"
                                End If
                            Else


                                xrslt &= " DiasMora" & sCta & "= """ & 0 & """"

                                xrslt &= " ValorMora" & sCta & "= """ & 0 & """"

                            End If
                        End If
                    Next
                Else
                    xrslt &= " DiasMoraC= ""0"""

                    xrslt &= " ValorMoraC= ""0"""

                    For Each kMCd In oHtOp.Keys
                        If oHtOp(kMCd) Then
                            ' When the payment is on time, zeros are written only if the Diario
                            ' node itself carries an attribute named after the key. The late
                            ' branch checks for a Detail instead.
                            If Not xDiario.Attributes.GetNamedItem(kMCd) Is Nothing Then
                                Dim sCta As String = kMCd.ToUpper.Replace("TOTAL", "")
                                sCta = sCta.Substring(1, sCta.Length - 1)

                                xrslt &= " DiasMora" & sCta & "= """ & CStr(0) & """"

                                xrslt &= " ValorMora" & sCta & "= """ & CStr(0) & """"

                            End If
                        End If
                    Next

                End If


                ' ValorSaldoF is written when the SaldoAFavor debit is positive, and as 0 when the
                ' detail is missing. A zero or negative debit writes nothing.
                If Not (xDiario.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']") Is Nothing) Then
                    If (Math.Round(CType(xDiario.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Debito").Value, Decimal), oloParametros.Decimales) > 0) Then
                        xrslt &= " ValorSaldoF= """ & Math.Round(CType(xDiario.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Debito").Value, Decimal), oloParametros.Decimales) & """"


                    End If
                Else

                    xrslt &= " ValorSaldoF= """ & 0 & """"

                End If
                'Proceso los detalles de Pago antes de cerrar el nodo TRX

                Dim totalPagoProdS As Decimal = 0.0
                Dim cValorSaldo1 As String = ""
                ' Details whose name contains "SCA" carry the remaining balance per concept. The
                ' SIGLA is what remains after "SCA" is removed.
                For Each xdetalleSa In xDiario.SelectNodes("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle")
                    If xdetalleSa.Attributes.GetNamedItem("NombreCuenta").Value.ToUpper.Contains("SCA") Then
                        Dim dPagoNombre = xdetalleSa.Attributes.GetNamedItem("NombreCuenta").Value.ToUpper.Replace("SCA", "")
                        Dim sLlaveConcepto As String = ""
                        For Each kCCi As String In htCCa.Keys
                            If kCCi.Split("-")(1).Trim.ToUpper = dPagoNombre.Trim.ToUpper Then
                                sLlaveConcepto = kCCi
                                Exit For
                            End If
                        Next

                        ' lstProdCta is shared across all Diarios in this call, so each concept's
                        ' ValorSaldo appears only in the first TRX that reports it. Later
                        ' occurrences are skipped.
                        If sLlaveConcepto <> "" AndAlso lstProdCta.Contains(sLlaveConcepto.Split("-")(1).Trim.ToUpper) Then
                            sLlaveConcepto = ""
                        Else
                            If sLlaveConcepto <> "" Then
                                lstProdCta.Add(sLlaveConcepto.Split("-")(1).Trim.ToUpper)
                            End If
                        End If
                        If sLlaveConcepto <> "" Then

                            Dim sNombreAtributo As String = sLlaveConcepto.Split("-")(0).Substring(1, sLlaveConcepto.Split("-")(0).Length - 1).ToLower.Trim
                            sNombreAtributo = sNombreAtributo.Replace("total", "")
                            sNombreAtributo = sNombreAtributo.First.ToString.ToUpper & sNombreAtributo.Substring(1)
                            If sNombreAtributo.ToUpper.Trim = "INTERESES" Then sNombreAtributo = "Interes"
                            cValorSaldo1 &= " ValorSaldo" & sLlaveConcepto.Split("-")(1).Trim.ToUpper & "=""" & CType(Math.Round(CType(xdetalleSa.Attributes.GetNamedItem("Debito").Value, Decimal), oloParametros.Decimales), String) & """"
                            totalPagoProdS += Math.Round(CType(xdetalleSa.Attributes.GetNamedItem("Debito").Value, Decimal), oloParametros.Decimales)

                        End If
                    End If
                Next
                xrslt &= cValorSaldo1

                ' ValorInteresC appears only when an IMTOTAL detail exists, and it is forced to 0
                ' when its Valor is not positive.
                If Not (xDiario.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']") Is Nothing) Then
                    If (Math.Round(CType(xDiario.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']").Attributes("Valor").Value, Decimal), oloParametros.Decimales) > 0) Then
                        xrslt &= " ValorInteresC= """ & Math.Round(CType(xDiario.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']").Attributes("Valor").Value, Decimal), oloParametros.Decimales) & """"


                    Else
                        xrslt &= " ValorInteresC= """ & 0 & """"


                    End If
                End If

                For Each kMCd In oHtOp.Keys
                    If oHtOp(kMCd) Then
                        ' Per-concept interest is read from the Diario attribute named by the key,
                        ' for example "IXTOTAL", and written as ValorInteresX.
                        If Not xDiario.Attributes.GetNamedItem(kMCd) Is Nothing Then
                            Dim xNCta As String = kMCd.Replace("TOTAL", "")
                            xNCta = xNCta.Substring(1, xNCta.Length - 1).ToUpper

                            xrslt &= " ValorInteres" & xNCta & "= """ & Math.Round(CType(xDiario.Attributes.GetNamedItem(kMCd).Value, Decimal), oloParametros.Decimales) & """"

                        End If
                    End If
                Next

                xrslt &= " CuotaTotal=""" & totalPagar & """"

                ' The sale label is the Nombre attribute of the FD parent of the VD node whose
                ' Cuota matches. When there is no match, "Propio" is used.
                Dim xVentaDoc As XmlNode = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & iNoCuota & "']")
                If Not xVentaDoc Is Nothing Then
                    xrslt &= " TVenta= """ & System.Security.SecurityElement.Escape(xVentaDoc.ParentNode.Attributes("Nombre").Value) & """"
                Else
                    xrslt &= " TVenta= ""Propio"""
                End If

                xrslt &= "> "
                ' Each PrstmsEnc block for this installment is copied whole as a child of the TRX.
                For Each xEnc As XmlNode In xDiario.SelectNodes("PrstmsEnc[@CUOTA='" & iNoCuota & "']")
                    xrslt &= xEnc.OuterXml()
                Next


                xrslt &= "</TRX> "
            Catch ex As Exception
                ' Truncating to the saved length drops only the failing Diario's TRX. Earlier TRX
                ' elements are kept, and processing continues with the next Diario.
                xrslt = xrslt.Substring(0, iLenInicioTrx)

            End Try

        Next


        ' Callers must wrap the result in a root element before loading it as an XmlDocument when
        ' it contains more than one TRX.
        Return xrslt
    End Function

End Class
