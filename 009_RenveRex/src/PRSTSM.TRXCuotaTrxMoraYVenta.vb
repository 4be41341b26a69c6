' Builds the XML text for one loan installment. The result is a Cuota element whose attributes
' total the payments recorded for that installment, with one TRX child per payment. Both builders
' get the payment list from FRNLorrinix, add each payment's rounded amounts into running totals
' while appending its TRX string, then write the Cuota header from those totals and append the
' collected children. prestamo_getTRXCuotaTrx also works out late-payment windows, the amount
' still owed against the initial amortization schedule, and the sale holder from xCuotasVenta.
' prestamo_getTRXCuota writes zero late values. CDec, CDate and number-to-text joins here follow
' the current thread culture, which culture sets.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

Imports PrisaDex
Imports ElraZo
Imports WE7EncCLV
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports System.Web.Services
Imports System.Data.SqlClient
Imports Trace
Imports System.Globalization
Imports System.Threading

Partial Public Class PRSTSM

    ''' <summary>
    ''' Returns a Cuota element for installment iNoCuota with late-payment and sale details.
    ''' xAmortizacionInicial must hold a Cuota node whose NoCuota equals iNoCuota. The node is read
    ''' outside any Try, so if it is missing, SelectSingleNode returns Nothing and the call fails
    ''' before any payment is fetched. bAplicaMora and bAplicaMoraSeguro only decide whether late
    ''' attributes are written for payments made after the due date.
    ''' </summary>
    Public Function prestamo_getTRXCuotaTrx(iNoCuota As Integer, sPrestamo As String,
                                            oCmdEjecutar As SqlCommand, xCuotasVenta As XmlDocument,
                                            bAplicaMora As Boolean, bAplicaMoraSeguro As Boolean,
                                            xAmortizacionInicial As XmlDocument) As String
        Dim oFRN As New FRNLorrinix(Me.gsIdLorrinix)

        Dim sData As String
        Dim sTRX As String
        Dim dtFechaDesde As Date
        Dim dtFechaHasta As Date
        Dim dtFechaKS As Date
        Dim bPrimeraVuelta = True


        Dim xTRX As New XmlDocument
        Dim nCuotasVenta As XmlNode

        sTRX = String.Empty

        Dim dKPAgado As Double = 0
        Dim dInAgado As Double = 0
        Dim dAPAgado As Double = 0
        Dim dAVPAgado As Double = 0
        Dim dIMTotal As Double = 0
        Dim dISTotal As Double = 0
        Dim dISMora As Double = 0
        Dim dValorSaldoF As Double = 0

        Dim dTotalPagado As Double = 0

        ' Scheduled total for this installment, rounded to loParametros.Decimales. Each payment's
        ' total is taken from it in turn. For example, a CuotaTotal of 100 with payments of 30
        ' then 50 gives ValorSaldoP of 70 on the first TRX and 20 on the second.
        Dim dTotalCuDebeRealPagar As Double = Math.Round(CDec(xAmortizacionInicial.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & iNoCuota & "']").Attributes.GetNamedItem("CuotaTotal").Value), Me.loParametros.Decimales)


        bPrimeraVuelta = True

        ' The returned document replaces the empty one declared above. Each child of its root
        ' element is read as one payment and must carry the attributes read below.
        xTRX = oFRN.prestamo_getTRXCuotaTrx(iNoCuota, sPrestamo, oCmdEjecutar, False, False)

        ' A node with a missing or non-numeric attribute stops at the failing line and the
        ' exception is dropped. Sums already added for that node stay, its unfinished TRX is
        ' taken out again, and the loop moves on to the next node.
        For Each oNodo As XmlNode In xTRX.DocumentElement.ChildNodes
            ' Length of the TRX text before this payment. The Catch cuts the text back to it, so a
            ' failed payment leaves no half-written TRX element.
            Dim iLargoTRX As Integer = sTRX.Length
            Try
                dKPAgado = dKPAgado + Math.Round(CDec(oNodo.Attributes.GetNamedItem("KPAGADO").Value), Me.loParametros.Decimales)
                dInAgado = dInAgado + Math.Round(CDec(oNodo.Attributes.GetNamedItem("IPAGADO").Value), Me.loParametros.Decimales)
                dAPAgado = dAPAgado + Math.Round(CDec(oNodo.Attributes.GetNamedItem("APAGADO").Value), Me.loParametros.Decimales)
                dISTotal = dISTotal + Math.Round(CDec(oNodo.Attributes.GetNamedItem("SPAGADO").Value), Me.loParametros.Decimales)
                dAVPAgado = dAVPAgado + Math.Round(CDec(oNodo.Attributes.GetNamedItem("AVPAGADO").Value), Me.loParametros.Decimales)

                ' Total of this payment alone, the sum of its five rounded amounts including Aval.
                ' It is overwritten for each payment, not accumulated.
                dTotalPagado = CDec((Math.Round(CDec(oNodo.Attributes.GetNamedItem("KPAGADO").Value), Me.loParametros.Decimales) + _
                                     Math.Round(CDec(oNodo.Attributes.GetNamedItem("IPAGADO").Value), Me.loParametros.Decimales) + _
                                    Math.Round(CDec(oNodo.Attributes.GetNamedItem("APAGADO").Value), Me.loParametros.Decimales) + _
                                    Math.Round(CDec(oNodo.Attributes.GetNamedItem("SPAGADO").Value), Me.loParametros.Decimales) + Math.Round(CDec(oNodo.Attributes.GetNamedItem("AVPAGADO").Value), Me.loParametros.Decimales)))

                ' Parsed with CDate, so how FECHAPAGO is read depends on the current thread
                ' culture. The value is written back in yyyy/MM/dd form.
                dtFechaKS = CDate(oNodo.Attributes.GetNamedItem("FECHAPAGO").Value)

                sTRX += "<TRX "
                sTRX += " IDDiario=""" & oNodo.Attributes.GetNamedItem("IDDiario").Value & """"
                ' The reference is escaped with SecurityElement.Escape so quotes or angle brackets
                ' in it cannot break the attribute.
                sTRX += " Referencia=""" & System.Security.SecurityElement.Escape(oNodo.Attributes.GetNamedItem("REFERENCIA").Value) & """"
                sTRX += " Estado=""" & "2" & """"
                sTRX += " NoCuota=""" & iNoCuota & """"
                ' The due date is FechaInicial plus iNoCuota months. Installment 3 is due three
                ' months after FechaInicial here, but two months after it in prestamo_getTRXCuota.
                sTRX += " FechaVencimiento=""" & Me.FechaInicial.AddMonths(iNoCuota).ToString("yyyy/MM/dd") & """"
                sTRX += " Capital=""" & Math.Round(CDec(oNodo.Attributes.GetNamedItem("KPAGADO").Value), Me.loParametros.Decimales) & """"
                sTRX += " Interes=""" & Math.Round(CDec(oNodo.Attributes.GetNamedItem("IPAGADO").Value), Me.loParametros.Decimales) & """"
                sTRX += " CuotaCorriente=""" & Math.Round(CDec(oNodo.Attributes.GetNamedItem("KPAGADO").Value) + CDec(oNodo.Attributes.GetNamedItem("IPAGADO").Value), Me.loParametros.Decimales) & """"
                sTRX += " Aporte=""" & Math.Round(CDec(oNodo.Attributes.GetNamedItem("APAGADO").Value), Me.loParametros.Decimales) & """"
                sTRX += " Seguro=""" & Math.Round(CDec(oNodo.Attributes.GetNamedItem("SPAGADO").Value), Me.loParametros.Decimales) & """"
                sTRX += " Aval=""" & Math.Round(CDec(oNodo.Attributes.GetNamedItem("AVPAGADO").Value), Me.loParametros.Decimales) & """"
                sTRX += " Saldo=""" & 0 & """"
                sTRX += " FechaPago=""" & dtFechaKS.ToString("yyyy/MM/dd") & """"

                ' A payment counts as late only when its date is strictly after the due date. A
                ' payment on the due date itself falls to the Else branch and gets zero late
                ' values.
                If Date.Compare(Me.FechaInicial.AddMonths(iNoCuota), dtFechaKS) < 0 Then

                    ' The first late payment measures its window from the due date. Each later
                    ' late payment measures from the previous late payment's date. With late
                    ' payments 10 and 25 days after the due date, the day counts are 10 and then
                    ' 15. Only late payments clear bPrimeraVuelta.
                    If bPrimeraVuelta = True Then
                        dtFechaDesde = Me.FechaInicial.AddMonths(iNoCuota)
                        dtFechaHasta = dtFechaKS
                        bPrimeraVuelta = False
                    Else
                        dtFechaDesde = dtFechaHasta
                    End If
                    dtFechaHasta = dtFechaKS

                    ' When a payment is late but bAplicaMora is False, no DiasMoraC or ValorMoraC
                    ' attribute is written for it. The zero values appear only for payments made
                    ' on time.
                    If bAplicaMora = True Then
                        If Math.Round(CDec(oNodo.Attributes.GetNamedItem("IMTOTAL").Value), Me.loParametros.Decimales) > 0 Then
                            ' Holds the late amount of the current payment only. It is replaced,
                            ' not summed, on each late payment.
                            dIMTotal = Math.Round(CDec(oNodo.Attributes.GetNamedItem("IMTOTAL").Value), Me.loParametros.Decimales)
                            sTRX += " DiasMoraC= """ & DateDiff(DateInterval.Day, dtFechaDesde, dtFechaKS) & """"
                            sTRX += " ValorMoraC= """ & dIMTotal & """"
                        Else
                            sTRX += " DiasMoraC= """ & 0 & """"
                            sTRX += " ValorMoraC= """ & 0 & """"
                        End If
                    End If

                    ' Same rule as above for the insurance late amount in ISTOTAL. When
                    ' bAplicaMoraSeguro is False, the DiasMoraS and ValorMoraS attributes are left
                    ' off late payments.
                    If bAplicaMoraSeguro = True Then
                        If Math.Round(CDec(oNodo.Attributes.GetNamedItem("ISTOTAL").Value), Me.loParametros.Decimales) > 0 Then
                            dISMora = Math.Round(CDec(oNodo.Attributes.GetNamedItem("ISTOTAL").Value), Me.loParametros.Decimales)
                            sTRX += " DiasMoraS= """ & DateDiff(DateInterval.Day, dtFechaDesde, dtFechaKS) & """"
                            sTRX += " ValorMoraS= """ & dISMora & """"
                        Else
                            sTRX += " DiasMoraS= """ & 0 & """"
                            sTRX += " ValorMoraS= """ & 0 & """"

                        End If
                    End If

                Else
                    sTRX += " DiasMoraC= """ & 0 & """"
                    sTRX += " ValorMoraC= """ & 0 & """"
                    sTRX += " DiasMoraS= """ & 0 & """"
                    sTRX += " ValorMoraS= """ & 0 & """"
                End If

                sTRX += " ValorSaldoF= """ & Math.Round(CDec(oNodo.Attributes.GetNamedItem("SFAVOR").Value), Me.loParametros.Decimales) & """"
                ' SFAVOR amounts are summed into the header's SaldoAFavor.
                dValorSaldoF = dValorSaldoF + Math.Round(CDec(oNodo.Attributes.GetNamedItem("SFAVOR").Value), Me.loParametros.Decimales)

                sTRX += " ValorSaldoK= """ & Math.Round(CDec(oNodo.Attributes.GetNamedItem("SCAK").Value), Me.loParametros.Decimales) & """"
                sTRX += " ValorSaldoS= """ & Math.Round(CDec(oNodo.Attributes.GetNamedItem("SCAS").Value), Me.loParametros.Decimales) & """"
                ' Rounded to whole units rather than to loParametros.Decimales. It equals the
                ' scheduled total minus every payment so far, including this one.
                sTRX += " ValorSaldoP= """ & Math.Round(dTotalCuDebeRealPagar - dTotalPagado, 0) & """"
                sTRX += " ValorSaldoAV= """ & Math.Round(CDec(oNodo.Attributes.GetNamedItem("SCAAV").Value), Me.loParametros.Decimales) & """"

                sTRX += " ValorInteresC= """ & Math.Round(CDec(oNodo.Attributes.GetNamedItem("IMTOTAL").Value), Me.loParametros.Decimales) & """"
                sTRX += " ValorInteresS= """ & Math.Round(CDec(oNodo.Attributes.GetNamedItem("ISTOTAL").Value), Me.loParametros.Decimales) & """"

                ' The subtraction has to follow the ValorSaldoP line. Doing it first would take
                ' this payment off twice.
                dTotalCuDebeRealPagar -= dTotalPagado

                sTRX += " CuotaTotal=""" & dTotalPagado & """"
                'En caso de necesitar los datos de los inversionistas:
                nCuotasVenta = xCuotasVenta.DocumentElement.SelectSingleNode("VXF/VND[@Cuota='" & iNoCuota & "']")

                ' The lookup depends only on iNoCuota, so each TRX gets the same sale details.
                ' When a VND node matches, TVenta is its parent's Nombre and TTitulo is its
                ' TipoDocumento. Otherwise the fixed values Propio and CHEQUE are used.
                If nCuotasVenta IsNot Nothing Then
                    sTRX += " TVenta= """ & System.Security.SecurityElement.Escape(nCuotasVenta.ParentNode.Attributes.GetNamedItem("Nombre").Value) & """"
                    sTRX += " TTitulo= """ & System.Security.SecurityElement.Escape(nCuotasVenta.Attributes.GetNamedItem("TipoDocumento").Value) & """"
                Else
                    sTRX += " TVenta= ""Propio"""
                    sTRX += " TTitulo= ""CHEQUE"""
                End If

                ' In Visual Basic, + binds tighter than &. The two rounded amounts are therefore
                ' added as numbers before being turned into text, so 5 and 3 give 8, not 53. Aval
                ' is not part of this sum.
                sTRX += " TotalOtrosCargos= """ & Math.Round(CDec(oNodo.Attributes.GetNamedItem("APAGADO").Value), Me.loParametros.Decimales) + _
                                                  Math.Round(CDec(oNodo.Attributes.GetNamedItem("SPAGADO").Value), Me.loParametros.Decimales) & """"

                sTRX += "/> "

            Catch ex As Exception
                ' Drops the partial TRX text of the failed payment. Amounts already added to the
                ' running totals for that payment stay in the header.
                sTRX = sTRX.Substring(0, iLargoTRX)
            End Try
        Next

        ' The header is built only after the loop, because its attributes are the totals over all
        ' payments that completed or partly completed.
        sData = "<Cuota "
        sData += " Estado=""" & "2" & """"
        sData += " NoCuota=""" & iNoCuota & """"
        sData += " Referencia=""" & "" & """"
        sData += " FechaVencimiento=""" & Me.FechaInicial.AddMonths(iNoCuota).ToString("yyyy/MM/dd") & """"
        sData += " Capital=""" & dKPAgado & """"
        sData += " Interes=""" & dInAgado & """"
        sData += " CuotaCorriente=""" & (dKPAgado + dInAgado) & """"
        sData += " Aporte=""" & dAPAgado & """"
        sData += " Seguro=""" & dISTotal & """"
        sData += " Aval=""" & dAVPAgado & """"
        sData += " SaldoAFavor=""" & dValorSaldoF & """"
        ' SaldoCapital comes from the Saldo of the same amortization node that gave the scheduled
        ' total.
        sData += " SaldoCapital=""" & Math.Round(CDec(xAmortizacionInicial.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & iNoCuota & "']").Attributes.GetNamedItem("Saldo").Value), Me.loParametros.Decimales) & """"
        sData += " Saldo=""" & 0 & """"
        ' In the header, FechaPago is the due date, not any payment date, and all late values are
        ' zero. The late details live only on the TRX children.
        sData += " FechaPago=""" & Me.FechaInicial.AddMonths(iNoCuota).ToString("yyyy/MM/dd") & """"
        sData += " DiasMoraC= """ & 0 & """"
        sData += " ValorMoraC= """ & 0 & """"
        sData += " DiasMoraS= """ & 0 & """"
        sData += " ValorMoraS= """ & 0 & """"

        ' The header CuotaTotal leaves out Aval, while each TRX CuotaTotal includes it. With
        ' capital 50, interest 10, aporte 5, seguro 3 and aval 2, the TRX shows 70 and the header
        ' 68.
        sData += " CuotaTotal=""" & (dKPAgado + dInAgado + dAPAgado + dISTotal) & """"

        'En caso de necesitar los datos de los inversionistas:
        nCuotasVenta = xCuotasVenta.DocumentElement.SelectSingleNode("VXF/VND[@Cuota='" & iNoCuota & "']")

        If nCuotasVenta IsNot Nothing Then
            sData += " TVenta= """ & System.Security.SecurityElement.Escape(nCuotasVenta.ParentNode.Attributes.GetNamedItem("Nombre").Value) & """"
            sData += " TTitulo= """ & System.Security.SecurityElement.Escape(nCuotasVenta.Attributes.GetNamedItem("TipoDocumento").Value) & """"
        Else
            sData += " TVenta= ""Propio"""
            sData += " TTitulo= ""CHEQUE"""
        End If

        sData += " TotalOtrosCargos= """ & dAPAgado + dISTotal & """"

        ' The header is closed with ">" rather than "/>", so the TRX elements become its children.
        ' With no payments, the result is an empty Cuota element whose totals are all 0.
        sData += "> "

        sData += sTRX
        sData += "</" & "Cuota" & ">"

        Return sData

    End Function

    ''' <summary>
    ''' Simpler builder for installment iNoCuota. It has no late tracking, no sale lookup and no
    ''' remaining balance. The due date here is FechaInicial plus iNoCuota - 1 months.
    ''' </summary>
    Public Function prestamo_getTRXCuota(iNoCuota As Integer, sPrestamo As String) As String

        Dim oFRN As New FRNLorrinix(Me.gsIdLorrinix)

        Dim sData As String
        Dim sTRX As String

        Dim xTRX As New XmlDocument

        sTRX = String.Empty

        Dim dKPAgado As Double = 0
        Dim dInAgado As Double = 0
        Dim dAPAgado As Double = 0
        Dim dISTotal As Double = 0
        Dim dAVPAgado As Double = 0

        ' Fetches the payments with only the installment number and loan, unlike the other
        ' builder, which also passes a SqlCommand and two flags.
        xTRX = oFRN.prestamo_getTRXCuota(iNoCuota, sPrestamo)

        For Each oNodo As XmlNode In xTRX.DocumentElement.ChildNodes
            ' Rollback point for this payment's TRX text, used in the Catch when an attribute is
            ' missing or not numeric.
            Dim iLargoTRX As Integer = sTRX.Length
            Try
                dKPAgado = dKPAgado + Math.Round(CDec(oNodo.Attributes.GetNamedItem("KPAGADO").Value), Me.loParametros.Decimales)
                dInAgado = dInAgado + Math.Round(CDec(oNodo.Attributes.GetNamedItem("IPAGADO").Value), Me.loParametros.Decimales)
                dAPAgado = dAPAgado + Math.Round(CDec(oNodo.Attributes.GetNamedItem("APAGADO").Value), Me.loParametros.Decimales)
                dISTotal = dISTotal + Math.Round(CDec(oNodo.Attributes.GetNamedItem("SPAGADO").Value), Me.loParametros.Decimales)
                dAVPAgado = dAVPAgado + Math.Round(CDec(oNodo.Attributes.GetNamedItem("AVPAGADO").Value), Me.loParametros.Decimales)

                sTRX += "<TRX "
                sTRX += " Estado=""" & "2" & """"
                sTRX += " NoCuota=""" & iNoCuota & """"
                sTRX += " FechaVencimiento=""" & Me.FechaInicial.AddMonths(iNoCuota - 1).ToString("yyyy/MM/dd") & """"
                sTRX += " Capital=""" & Math.Round(CDec(oNodo.Attributes.GetNamedItem("KPAGADO").Value), Me.loParametros.Decimales) & """"
                sTRX += " Interes=""" & Math.Round(CDec(oNodo.Attributes.GetNamedItem("IPAGADO").Value), Me.loParametros.Decimales) & """"
                sTRX += " CuotaCorriente=""" & Math.Round(CDec(oNodo.Attributes.GetNamedItem("KPAGADO").Value) + CDec(oNodo.Attributes.GetNamedItem("IPAGADO").Value), Me.loParametros.Decimales) & """"
                sTRX += " Aporte=""" & Math.Round(CDec(oNodo.Attributes.GetNamedItem("APAGADO").Value), Me.loParametros.Decimales) & """"
                sTRX += " Seguro=""" & Math.Round(CDec(oNodo.Attributes.GetNamedItem("SPAGADO").Value), Me.loParametros.Decimales) & """"
                sTRX += " Aval=""" & Math.Round(CDec(oNodo.Attributes.GetNamedItem("AVPAGADO").Value), Me.loParametros.Decimales) & """"
                sTRX += " Saldo=""" & 0 & """"
                ' FECHAPAGO is copied as the raw attribute text, not parsed and reformatted. Its
                ' format is therefore whatever the source document holds.
                sTRX += " FechaPago=""" & oNodo.Attributes.GetNamedItem("FECHAPAGO").Value & """"
                sTRX += " DiasMoraC= """ & 0 & """"
                sTRX += " ValorMoraC= """ & 0 & """"
                sTRX += " DiasMoraS= """ & 0 & """"
                sTRX += " ValorMoraS= """ & 0 & """"
                ' Per-payment total over the five rounded amounts, Aval included. The header total
                ' below leaves Aval out.
                sTRX += " CuotaTotal=""" & (Math.Round(CDec(oNodo.Attributes.GetNamedItem("KPAGADO").Value), Me.loParametros.Decimales) + _
                                            Math.Round(CDec(oNodo.Attributes.GetNamedItem("IPAGADO").Value), Me.loParametros.Decimales) + _
                                            Math.Round(CDec(oNodo.Attributes.GetNamedItem("APAGADO").Value), Me.loParametros.Decimales) + _
                                            Math.Round(CDec(oNodo.Attributes.GetNamedItem("SPAGADO").Value), Me.loParametros.Decimales) + Math.Round(CDec(oNodo.Attributes.GetNamedItem("AVPAGADO").Value), Me.loParametros.Decimales)) & """"
                sTRX += "/> "

            Catch ex As Exception
                ' Removes only the unfinished TRX text. Amounts already summed for the failed
                ' payment remain in the totals.
                sTRX = sTRX.Substring(0, iLargoTRX)
            End Try
        Next

        ' The header is built from the totals after the loop, with zero late values and FechaPago
        ' set to the due date.
        sData = "<Cuota "
        sData += " Estado=""" & "2" & """"
        sData += " NoCuota=""" & iNoCuota & """"
        sData += " FechaVencimiento=""" & Me.FechaInicial.AddMonths(iNoCuota - 1).ToString("yyyy/MM/dd") & """"
        sData += " Capital=""" & dKPAgado & """"
        sData += " Interes=""" & dInAgado & """"
        sData += " CuotaCorriente=""" & (dKPAgado + dInAgado) & """"
        sData += " Aporte=""" & dAPAgado & """"
        sData += " Seguro=""" & dISTotal & """"
        sData += " Aval=""" & dAVPAgado & """"
        sData += " Saldo=""" & 0 & """"
        sData += " FechaPago=""" & Me.FechaInicial.AddMonths(iNoCuota - 1).ToString("yyyy/MM/dd") & """"
        sData += " DiasMoraC= """ & 0 & """"
        sData += " ValorMoraC= """ & 0 & """"
        sData += " DiasMoraS= """ & 0 & """"
        sData += " ValorMoraS= """ & 0 & """"
        sData += " CuotaTotal=""" & (dKPAgado + dInAgado + dAPAgado + dISTotal) & """"
        sData += "> "

        sData += sTRX
        sData += "</" & "Cuota" & ">"

        Return sData

    End Function

    ''' <summary>
    ''' Sets the current thread to en-US with the short date pattern yyyy/MM/dd, '.' as the decimal
    ''' separator and ',' as the group separator. CDec and CDate parse by the thread culture, and
    ''' numbers joined to strings are formatted by it, so decimals in the XML come out with '.' only
    ''' once this has run on the thread.
    ''' </summary>
    Public Sub culture()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"
        Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
        Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","
    End Sub
End Class
