' Builds a one-node XML summary of what was actually paid on one loan installment. It takes a
' target installment total from the initial amortization table, or from calcularCuotaE for the
' last installment. It then fetches that installment's payment transactions through
' prestamo_getTRXCuotaTrx and walks them in document order, adding up the paid amounts and
' tracking a running credit balance and late-payment dates. The totals become attributes of a
' Cuota element under Resumen, the sale channel is looked up in xCuotasVenta, and the string is
' parsed into a new XmlDocument. The four late-fee attributes are always written as zero.
Option Strict Off
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Xml.Serialization

Imports PrisaDex
Imports System.Math

Partial Public Class PRSTSM

    'agregada la funcion para generar la tabla de amortizacion resumen de la transaccion de la ultima cuota pagada
    Public Function prestamo_getTRXCuotaResumenTrx(ByVal iNoCuota As Integer, ByVal sPrestamo As String, ByVal oCmdEjecutar As SqlCommand, ByVal xCuotasVenta As XmlDocument, ByVal bAplicaMora As Boolean, ByVal bAplicaMoraSeguro As Boolean, ByVal xAmortizacionInicial As XmlDocument, ByVal dSaldoAfavor As Decimal, ByVal sUltimoPago As String, ByVal dUSaldoAFavor As Decimal, ByVal sUReferencia As String) As XmlDocument
        Dim oFRNKatios As New FRNKatios(Me.gsIdKatios)
        Dim sPCTRXCuota As String
        Dim xCuotaPago, xCtaVta As XmlNode
        Dim xCuotasTRXCuota As New XmlDocument
        Dim xRCuotaTRXCuota As XmlDocument

        Dim dKapital, dInteres, dInteresMora, dSeguro, dSeguroMora, dProyeccion As Double
        Dim bPrimeroPago As Boolean

        Dim dFecha As DateTime
        Dim dFechaIncial As DateTime
        Dim dFechaFinal As DateTime
        Dim dSCapita As Decimal
        Dim dAporte As Double
        Dim dAporteVida As Double

        dKapital = 0
        dInteres = 0
        dAporte = 0
        dSeguro = 0
        dAporteVida = 0
        ' Running credit balance, seeded from the incoming dSaldoAfavor and changed by each
        ' processed transaction's REFERENCIA and SFAVOR values.
        Dim dUSaldoAFavor2 As Double = dSaldoAfavor
        dInteresMora = 0
        dSeguroMora = 0
        dProyeccion = 0
        Dim dTotalCuota As Double = 0
        Dim sNombreTitulo As String = String.Empty

        ' Installments before Plazo read CuotaTotal from the amortization node whose NoCuota
        ' matches, rounded to loParametros.Decimales. This read sits outside the Try, so if the
        ' node is missing the exception reaches the caller. Any iNoCuota of Plazo or more uses
        ' calcularCuotaE instead.
        If iNoCuota < Me.Plazo Then
            dTotalCuota = Math.Round(CType(xAmortizacionInicial.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & iNoCuota & "']").Attributes.GetNamedItem("CuotaTotal").Value, Decimal), loParametros.Decimales)
        Else
            dTotalCuota = calcularCuotaE("Seguro", False, -1, -1)
        End If

        '1. extraer pagos hasta  la fecha de mora 
        bPrimeroPago = True

        ' Each child of the returned document's root is treated as one payment transaction of
        ' installment iNoCuota. Its amounts are read from attributes such as KPAGADO, IPAGADO,
        ' APAGADO, SPAGADO, AVPAGADO, SCAPITAL, IMTOTAL, ISTOTAL and SFAVOR.
        xCuotasTRXCuota = oFRNKatios.prestamo_getTRXCuotaTrx(iNoCuota, sPrestamo, oCmdEjecutar, False, False)

        For Each xCuotaPago In xCuotasTRXCuota.DocumentElement.ChildNodes
            ' A missing attribute or an unparsable value ends work on that transaction without any
            ' notice. Sums already added for it stay, so if AVPAGADO fails, KPAGADO, IPAGADO,
            ' APAGADO and SPAGADO are still counted.
            Try

                Dim bSaldoAfavorAdd As Boolean = False
                'Si existe saldo a favor ajustar para el calculo del monto mora.
                If sUltimoPago <> "" AndAlso CDate(sUltimoPago) = CDate(xCuotaPago.Attributes.GetNamedItem("FECHAPAGO").Value) AndAlso xCuotaPago.Attributes.GetNamedItem("REFERENCIA").Value.Contains("SALDOAFAVORA") Then
                    bSaldoAfavorAdd = True
                End If
                ' When a transaction matches the last payment's date and reference, and its
                ' K+I+A+S (AVPAGADO not included) equals dUSaldoAFavor, that amount is taken off
                ' the running balance. For example, 40+10+0+0 = 50 lowers a balance of 120 to 70.
                If sUltimoPago <> "" AndAlso CDate(sUltimoPago) = CDate(xCuotaPago.Attributes.GetNamedItem("FECHAPAGO").Value) AndAlso xCuotaPago.Attributes.GetNamedItem("REFERENCIA").Value = sUReferencia AndAlso dUSaldoAFavor = Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("KPAGADO").Value, Decimal), loParametros.Decimales) + Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("IPAGADO").Value, Decimal), loParametros.Decimales) + Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("APAGADO").Value, Decimal), loParametros.Decimales) + Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("SPAGADO").Value, Decimal), loParametros.Decimales) Then
                    dUSaldoAFavor2 = dUSaldoAFavor2 - dUSaldoAFavor
                End If


                If bSaldoAfavorAdd = False Then
                    dKapital += Convert.ToDouble(Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("KPAGADO").Value, Decimal), loParametros.Decimales))

                    dInteres += Convert.ToDouble(Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("IPAGADO").Value, Decimal), loParametros.Decimales))
                    dAporte += Convert.ToDouble(Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("APAGADO").Value, Decimal), loParametros.Decimales))
                    dSeguro += Convert.ToDouble(Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("SPAGADO").Value, Decimal), loParametros.Decimales))
                    dAporteVida += Convert.ToDouble(Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("AVPAGADO").Value, Decimal), loParametros.Decimales))

                    ' The amount of this single transaction, not a running total. It is subtracted
                    ' from dTotalCuota below.
                    dProyeccion = Convert.ToDouble(Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("KPAGADO").Value, Decimal), loParametros.Decimales) _
                     + Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("IPAGADO").Value, Decimal), loParametros.Decimales) _
                     + Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("APAGADO").Value, Decimal), loParametros.Decimales) _
                      + Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("SPAGADO").Value, Decimal), loParametros.Decimales) _
                     + Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("AVPAGADO").Value, Decimal), loParametros.Decimales))

                    dFecha = CDate(xCuotaPago.Attributes.GetNamedItem("FECHAPAGO").Value)
                    sUltimoPago = xCuotaPago.Attributes.GetNamedItem("FECHAPAGO").Value
                    sUReferencia = xCuotaPago.Attributes.GetNamedItem("REFERENCIA").Value

                    If bSaldoAfavorAdd = False Then
                        'saldo de capital
                        If Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("SCAPITAL").Value, Decimal), loParametros.Decimales) > 0 Then
                            dSCapita = Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("SCAPITAL").Value, Decimal), loParametros.Decimales)
                        End If
                    End If
                    ' FechaInicial plus iNoCuota months is the due date, so this branch covers
                    ' payments made after it.
                    If Me.FechaInicial.AddMonths(iNoCuota) < dFecha Then
                        'esta es la cuota que se busca

                        'Definir fecha inicial para calcular mora, cuando hay bAplicarMora es el ultimo pago de una cuota atrazada
                        'Si no hay bAplicarMora se deja la fecha que esta guardada dFechaInicial puede ser de algun pago anticipado
                        'primera cuota sin pagos.
                        If bPrimeroPago Then
                            dFechaIncial = Me.FechaInicial.AddMonths(iNoCuota)
                            dFechaFinal = dFecha
                            bPrimeroPago = False
                        Else
                            dFechaIncial = dFechaFinal
                        End If

                        dFechaFinal = dFecha

                        If bAplicaMora Then
                            ' Only a positive IMTOTAL replaces dInteresMora, so the latest
                            ' positive value stays. The same rule applies to ISTOTAL and
                            ' dSeguroMora below.
                            If Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("IMTOTAL").Value, Decimal), loParametros.Decimales) > 0 Then
                                dInteresMora = Convert.ToDouble(Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("IMTOTAL").Value, Decimal), loParametros.Decimales))
                                If bSaldoAfavorAdd = False Then

                                End If
                            Else
                                If bSaldoAfavorAdd = False Then

                                End If
                            End If
                        End If

                        If bAplicaMoraSeguro Then
                            If Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("ISTOTAL").Value, Decimal), loParametros.Decimales) > 0 Then
                                dSeguroMora = Convert.ToDouble(Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("ISTOTAL").Value, Decimal), loParametros.Decimales))
                                If bSaldoAfavorAdd = False Then

                                End If
                            Else
                                If bSaldoAfavorAdd = False Then

                                End If
                            End If
                        End If
                    Else
                        If bSaldoAfavorAdd = False Then

                        End If
                    End If 'If Me.FechaInicial.AddMonths(iNoCuota) < dFecha
                    'restar lo pagado a la cuota total
                    If bSaldoAfavorAdd = False Then
                        If Round(dTotalCuota - dProyeccion, loParametros.Decimales) > 0 Then

                        Else

                        End If
                    End If
                    dTotalCuota = dTotalCuota - dProyeccion
                    ' A transaction whose reference is exactly SALDOAFAVOR clears the running
                    ' balance before its own SFAVOR is applied.
                    If xCuotaPago.Attributes.GetNamedItem("REFERENCIA").Value = "SALDOAFAVOR" Then
                        dUSaldoAFavor2 = 0
                    End If
                    ' A negative SFAVOR reduces the balance, but the balance never drops below
                    ' zero. A balance of 50 with SFAVOR -80 becomes 0, and with SFAVOR -30 it
                    ' becomes 20. A zero or positive SFAVOR is simply added.
                    If Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("SFAVOR").Value, Decimal), loParametros.Decimales) < 0 Then
                        If bSaldoAfavorAdd = False Then

                        End If
                        dProyeccion = -Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("SFAVOR").Value, Decimal), loParametros.Decimales)
                        If dUSaldoAFavor2 + Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("SFAVOR").Value, Decimal), loParametros.Decimales) < 0 Then
                            dUSaldoAFavor2 = 0
                        Else
                            dUSaldoAFavor2 = dUSaldoAFavor2 + Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("SFAVOR").Value, Decimal), loParametros.Decimales)
                        End If

                    Else
                        If bSaldoAfavorAdd = False Then

                        End If
                        dUSaldoAFavor2 = dUSaldoAFavor2 + Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("SFAVOR").Value, Decimal), loParametros.Decimales)
                    End If
                    ' Keeps this transaction's SFAVOR as the amount compared in the next
                    ' transaction's reference check.
                    dUSaldoAFavor = Math.Round(CType(xCuotaPago.Attributes.GetNamedItem("SFAVOR").Value, Decimal), loParametros.Decimales)
                    If bSaldoAfavorAdd = False Then
                        xCtaVta = xCuotasVenta.DocumentElement.SelectSingleNode("VXF/VND[@Cuota='" & iNoCuota & "']")
                        If Not xCtaVta Is Nothing Then

                        Else

                        End If
                    End If
                End If
            Catch ex As Exception
                'nada
            End Try
        Next
        'ENCONTRA LOS DATOS MOSTRARLOS
        sPCTRXCuota = "<Resumen>"
        sPCTRXCuota += "<Cuota "
        sPCTRXCuota += " Estado=""2"""
        sPCTRXCuota += " NoCuota=""" & iNoCuota & """"
        sPCTRXCuota += " Referencia=""" & "" & """"
        ' The due date is written as yyyy/MM/dd. The amounts below are Double values joined into
        ' the string, so their decimal separator follows the current culture.
        sPCTRXCuota += " FechaVencimiento=""" & FechaInicial.AddMonths(iNoCuota).ToString("yyyy/MM/dd") & """"
        sPCTRXCuota += " Capital=""" & dKapital & """"
        sPCTRXCuota += " Interes=""" & dInteres & """"
        sPCTRXCuota += " Aval=""" & dAporteVida & """"
        ' CuotaCorriente is capital plus interest only. CuotaTotal below adds contributions and
        ' insurance but leaves out the AVPAGADO total, which is written separately as Aval.
        sPCTRXCuota += " CuotaCorriente=""" & (dKapital + dInteres) & """"
        sPCTRXCuota += " Aporte=""" & dAporte & """"
        sPCTRXCuota += " Seguro=""" & dSeguro & """"
        sPCTRXCuota += " SaldoAFavor=""" & "" & """"
        If iNoCuota < Me.Plazo Then
            ' The last installment always reports a zero capital balance, whatever SCAPITAL values
            ' the transactions carried.
            sPCTRXCuota += " SaldoCapital=""" & dSCapita & """"
        Else
            sPCTRXCuota += " SaldoCapital=""" & 0 & """"
        End If

        sPCTRXCuota += " Saldo=""" & 0 & """"
        sPCTRXCuota += " DiasMoraC= ""0"""            'TUVE QUE AGREGAR PARA NO TENER PROBLEMAS EN EL REPORTE
        sPCTRXCuota += " ValorMoraC= ""0"""
        sPCTRXCuota += " DiasMoraS= ""0"""
        sPCTRXCuota += " ValorMoraS= ""0"""
        sPCTRXCuota += " CuotaTotal=""" & (dKapital + dInteres + dAporte + dSeguro) & """"

        ' A VND node for this installment names the sale through its parent's Nombre and gives
        ' TTitulo from its own TipoDocumento. Without one, the installment is reported as Propio
        ' with CHEQUE.
        xCtaVta = xCuotasVenta.DocumentElement.SelectSingleNode("VXF/VND[@Cuota='" & iNoCuota & "']")
        If Not xCtaVta Is Nothing Then
            sPCTRXCuota += " TVenta= """ & System.Security.SecurityElement.Escape(xCtaVta.ParentNode.Attributes.GetNamedItem("Nombre").Value) & """"
            sNombreTitulo += " TTitulo= """ & System.Security.SecurityElement.Escape(xCtaVta.Attributes.GetNamedItem("TipoDocumento").Value) & """"

        Else
            sPCTRXCuota += " TVenta= ""Propio"""
            sNombreTitulo += " TTitulo= ""CHEQUE"""
        End If
        ' TotalOtrosCargos is contributions plus insurance, the part of CuotaTotal that is not
        ' CuotaCorriente.
        sPCTRXCuota += " TotalOtrosCargos= """ & (dAporte + dSeguro) & """"
        ' sNombreTitulo is appended before the start tag is closed with "> ", so TTitulo ends
        ' up as an attribute of Cuota.
        sPCTRXCuota += sNombreTitulo
        sPCTRXCuota += "> "
        dSaldoAfavor = dUSaldoAFavor2

        sPCTRXCuota += "</Cuota>"
        sPCTRXCuota += "</Resumen>"

        xRCuotaTRXCuota = New XmlDocument
        ' Nombre and TipoDocumento are escaped before insertion, so a quote, < or & in them
        ' stays valid XML.
        xRCuotaTRXCuota.LoadXml(sPCTRXCuota)
        ' Returns a new document with one Resumen root holding exactly one Cuota element. The
        ' input documents are not modified.
        Return xRCuotaTRXCuota

    End Function

End Class
