' Handles two loan tasks in this partial class: posting a reimbursement (transaction code 5017)
' and building the initial amortization table as XML. It also reads a normalization count from a
' loan document. procesarReintegro first gets an agrupador-id pair from FRNKatios. It then records
' the amount in the shared oDetalle, adjusts PRSTMSSALDOS for type 3, and snapshots the accounting
' header. After that it runs the CXC/CXP step and procesar. getAmortizacionInicialV3 reads product
' parameters, mora columns and per-installment charges (sPagoCuota, sPagoDCuota) before looping.
' It also refills the shared hmCargosString and hmCargosValor dictionaries and resets the charge
' fields when done.
#Region "Imports"

Imports System.Xml
Imports ElraZo
Imports PrisaDex
Imports Fachada
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports IDAutomation.DotNet.LinearBarCode
#End Region
Partial Public Class PRSTSM

#Region "Member Variables"

    ' gsIdKatios and gsIdLorrinix are one company id under two names: both use gsIdLorrinix.
    Private Property gsIdKatios As String
        Get
            Return gsIdLorrinix
        End Get
        Set(value As String)
            ' Setting gsIdKatios overwrites gsIdLorrinix, so every FRNKatios built afterwards in
            ' this class receives the new id.
            gsIdLorrinix = value
        End Set
    End Property

#End Region

    'Este metodo sirve para procesar REINTEGROS de saldos o castigos recuperados en cartera 
    Public Function procesarReintegro(oReintegro As ProyReintegro, oCmdEjecutar As SqlCommand, _
                                      lIddiario As String, ByVal lError As Decimal, _
                                      Optional ByVal sTipoPrincipal As String = "CXC") As XmlDocument
        ' Every exit loads a RESPUESTA document into oRet with ERROR 0 on success or 10006 on
        ' failure.
        Dim oRet As New XmlDocument
        Dim sIdDoc, sIdDiario As String
        Dim oFRNKatios As New FRNKatios(gsIdKatios)
        Dim oItem As New ProyReintegrosDetalle
        Dim lIdComprobante As Int64
        ' Starts as Nothing; in VB, &= on Nothing behaves like an empty string, so the first
        ' append simply yields the DIARIO opening tag.
        Dim sErrorTransaccionFin As String
        ' The same code is used for the fund lookup, the value line in oDetalle and the final
        ' procesar call.
        Dim sCodigoTransaccion As String = "5017"
        Dim sRespuestaTransaccion As String
        Dim lID, lAgrupador As Int64
        Dim oCommand As SqlClient.SqlCommand

        'buscando valores 
        sRespuestaTransaccion = oFRNKatios.get_CtivoFondo(sCodigoTransaccion, oCmdEjecutar, lError)

        ' get_CtivoFondo is expected to answer "agrupador-id"; a reply without exactly two
        ' dash-separated parts returns error 10006 before anything is posted.
        If sRespuestaTransaccion.Split("-").Length <> 2 Then
            ' Returning here leaves oDetalle and PRSTMSSALDOS untouched, because nothing has been
            ' recorded yet.
            oRet.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>Error obteniendo transacción 5017</DESCRIPCION></RESPUESTA>")
            Return oRet
        Else
            ' The parts are converted implicitly from String to Int64; for example "12-345" gives
            ' lAgrupador 12 and lID 345, while non-numeric text throws instead of returning 10006.
            lAgrupador = sRespuestaTransaccion.Split("-")(0)
            lID = sRespuestaTransaccion.Split("-")(1)
        End If

        ' Records the reintegro amount in oDetalle under code 5017 with the journal, loan and the
        ' lID/lAgrupador pair. It must come before getXMLEncabezadoContabilidad so that the header
        ' returned to the caller includes it.
        oDetalle.addEValor(1, sCodigoTransaccion, oReintegro.VALOR, Decimal.Zero, Nothing, oReintegro.DESCRIPCION, lIddiario, IdPrestamo, lID, lAgrupador)

        ' Only TIPO "3" touches the customer balance: SaldoAFavor drops by the amount (500 with
        ' VALOR 120 becomes 380) and a SALDOAFAVOR credit line is added. Other types skip both
        ' steps.
        If oReintegro.TIPO = "3" Then
            'Agrego Saldo a Favor
            PRSTMSSALDOS.SaldoAFavor -= oReintegro.VALOR
            oDetalle.addValor("SALDOAFAVOR", "CR", oReintegro.VALOR, "0", oReintegro.VALOR, IdPrestamo, NDoc, TDoc, "0")
        End If

        ' The DIARIO fragment is built here, before the CXC/CXP step and procesar, so anything
        ' those calls add to oDetalle is not part of the reply.
        sErrorTransaccionFin &= "<DIARIO IdDiario=""" & lIddiario & """>"
        sErrorTransaccionFin &= "<TIPOTRX MOTOR='PRESTAMOS'>"
        sErrorTransaccionFin &= oDetalle.getXMLEncabezadoContabilidad.DocumentElement.InnerXml
        sErrorTransaccionFin &= "</TIPOTRX>"
        sErrorTransaccionFin &= "</DIARIO>"

        ' Only the first detail item is used; when Detalle is Nothing or empty, the CXC/CXP step
        ' is skipped and procesar still runs.
        If Not oReintegro.Detalle Is Nothing AndAlso oReintegro.Detalle.Count > 0 Then
            oItem = oReintegro.Detalle.Item(0)
            ' The default "CXC" routes to ReintegrarCXPCXC; any other sTipoPrincipal goes to
            ' GenCXPCXC. Both receive the same flags built from the first item's Tipo and Valor.
            If sTipoPrincipal = "CXC" Then
                ReintegrarCXPCXC(getFlagsCXPCXC(oItem.Tipo, oItem.Valor, lIddiario, "1", Nothing, PRSTMSSALDOS.Cpagadas, True, False, True, True), oCmdEjecutar, lError, oDetalle, False, False)
            Else
                GenCXPCXC(getFlagsCXPCXC(oItem.Tipo, oItem.Valor, lIddiario, "1", Nothing, PRSTMSSALDOS.Cpagadas, True, False, True, True), oCmdEjecutar, lError, oDetalle, False, False)
            End If
        End If
        'procesando 
        Me.procesar(sCodigoTransaccion, lIddiario, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
        ' Any nonzero lError after procesar yields error 10006, including a nonzero value passed
        ' in by the caller.
        If Not lError = 0 Then
            oRet.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>Error Actualizando Prestamo reintegro</DESCRIPCION></RESPUESTA>")
        Else
            'respondeindo finalemten 
            oRet.LoadXml(String.Format("<RESPUESTA><ERROR>0</ERROR>{0}</RESPUESTA>", sErrorTransaccionFin))
        End If
        Return oRet
    End Function

    '*
    '* Calculo de tabla de amortizacion inicial
    '* 
    Public Function getAmortizacionInicialV3() As XmlDocument

        ' Builds one Cuota element per installment until saldo is no longer positive, using a
        ' fixed annuity payment. For PVAR loans, capital can instead come from the variable
        ' schedule returned by amortizacionVar_get.
        Dim oFRNKatios As New FRNKatios(gsIdKatios)
        Dim lDAmorti As Boolean = False
        Dim lDAmorti2 As Boolean = False

        ' Every amount in the table is rounded to oloParametros.Decimales, and each running
        ' balance is reduced by rounded capital.
        Dim saldo As Double = Math.Round(CapitalInicial, oloParametros.Decimales)
        ' Pmt returns a negative payment, hence the -1. For example, CapitalInicial 1000, Interes
        ' 1 and Plazo 12 give about 88.85 per period at the end of each period.
        Dim pagoCuota As Double = Math.Round(Financial.Pmt((Interes / 100), Plazo, CapitalInicial, 0, DueDate.EndOfPeriod) * -1, oloParametros.Decimales)
        ' c is the installment number starting at 1; it also sets each due date as FechaInicial
        ' plus c months.
        Dim c As Int32 = 1
        ' First-period interest is simple balance times rate: 1000 × 0.01 = 10.00, so installment
        ' 1 carries capital 78.85 and leaves 921.15.
        Dim dInteres As Double = Math.Round(CapitalInicial * (Interes / 100), oloParametros.Decimales)
        Dim oProducto As New XmlDocument
        Dim xml As New XmlDocument
        Dim xReglas As XmlDocument
        Dim xParametrosGeneral As New XmlDocument
        Dim xParametros As XmlDocument

        Dim xTablaExtra As New XmlDocument

        Dim oNodoCuotaExtraCantidades As XmlNode
        Dim capitalQueda As Double = 0

        Dim ldPagosCuota As Double = 0
        Dim oRet As String
        Dim xColumnas As New List(Of String)


        Dim nodoCuotasExtras As XmlNode
        Dim lEsIntervaloCargos As Boolean = False
        'Se almacenan los cargos al variar los cargos por cuota y el valor acumulado. Se almacena entonces cuando varía
        hmCargosString = New Dictionary(Of Integer, String)
        ' Both dictionaries are recreated on each call and keyed by installment number; since c
        ' grows by one per iteration, Add never meets a duplicate key.
        hmCargosValor = New Dictionary(Of Integer, Double)


        ' A preloaded XProductoO takes precedence; otherwise the product definition is fetched for
        ' Producto.
        If XProductoO Is Nothing Then
            oProducto = oFRNKatios.empresa_DProductosxFondo(Producto)
        Else
            oProducto = XProductoO
        End If

        ' The product must have /RESPUESTA/row with a PagoCuota attribute holding XML; if either
        ' is missing, the next line throws.
        Dim oProductoH As XmlElement = oProducto.SelectSingleNode("/RESPUESTA/row")
        'CARGO EL PROCESO PARA EL ENVÍO DE SALDOS CON AMORTIZACION INICIAL PARA PRESTAMOS VARIABLES
        'YA QUE NECESITAMOS EL DETALLE DE LOS VALORES VARIABLES DE CADA CUOTA.

        xParametrosGeneral.LoadXml(oProductoH.Attributes.Item("PagoCuota").InnerText)
        Dim an As New XmlDocument
        ' Only PVAR loans load the variable schedule; for the other types an stays Nothing and the
        ' Case Else loop never reads it.
        If IdTipoPrestamo = "PVAR" Then
            an = oFRNKatios.amortizacionVar_get(TDUsuarioActivo, NDoc, sUrlStorage, IdPrestamo, "PRESTAMO")
        Else
            an = Nothing
        End If

        Dim xParametro As XmlNode
        ' Each MORA rule not named CAPITAL adds a column like "I" & SIGLA & "TOTAL". The first
        ' missing attribute stops collection at that point and the exception is swallowed, so
        ' earlier columns are kept.
        Try
            'Por ahora aplica solo el CAPITAL en las columnas de saldos que estan capitalizados.
            For Each xParametro In xParametrosGeneral.SelectNodes("PGCUOTA/PCUOTA[@REGLA='MORA']")
                If Not xParametro.Attributes("NOMBRE").Value.Trim.ToUpper = "CAPITAL" Then
                    xColumnas.Add("I" & xParametro.Attributes("SIGLA").Value & "TOTAL")
                End If
            Next
        Catch ex As Exception
            'puede que no tenga reglas de mora
        End Try
        ' Charge text and charge total are computed once when not already set; sPagoCuota is raw
        ' attribute text appended into each Cuota.
        If sPagoCuota Is Nothing Then
            sPagoCuota = getPagosCuota(-1, -1)
            sPagoDCuota = getDPagosCuota(False, -1, -1)
        End If

        ' Baseline charge total: any installment whose charges differ from it is recorded in
        ' hmCargosValor and hmCargosString.
        ldPagosCuota = sPagoDCuota
        ' When true, both loops recompute charges per installment before comparing them to the
        ' baseline.
        lEsIntervaloCargos = tieneIntervaloCargos()

        'Detalle de amortziacion 
        oRet = "<AmortizacionInicial>"
        Dim salida As Boolean = True
        Dim dtTMP As Date
        Select Case IdTipoPrestamo
            Case "PVAR"
                'calculando tabla de amortizacion  
                While saldo > 0
                    If lEsIntervaloCargos Then
                        sPagoCuota = getPagosCuota(c, -1)
                        sPagoDCuota = getDPagosCuota(False, c, -1)
                    End If
                    If CType(sPagoDCuota, Double) <> ldPagosCuota Then
                        hmCargosValor.Add(c, CType(sPagoDCuota, Double))
                        hmCargosString.Add(c, sPagoCuota)
                    End If
                    Dim lInteresAnterior As Double = 0
                    ' A nonzero result from getInteresVariable replaces this installment's
                    ' interest; zero keeps the value carried from the previous balance.
                    lInteresAnterior = getInteresVariable(an, c, saldo)
                    If lInteresAnterior <> 0 Then
                        dInteres = lInteresAnterior
                    End If
                    'interna, aqui podemos reemplazar tasa, dcuota, etc 
                    If c = Plazo And saldo > 0 Then
                        capitalQueda = saldo
                        salida = False
                    End If
                    ' Because the step above set capitalQueda to saldo, the difference is zero
                    ' here, so at c = Plazo this branch runs whenever dTopeAmortiza is positive.
                    If c = Plazo And saldo - capitalQueda < dTopeAmortiza And saldo - capitalQueda > -dTopeAmortiza Then
                        oRet &= "<Cuota "
                        oRet &= " Estado=""1"""
                        oRet &= " NoCuota=""" & c & """"
                        oRet &= " FechaVencimiento=""" & FechaInicial.AddMonths(c).ToString("yyyy/MM/dd") & """"
                        If salida And Not an Is Nothing Then
                            Select Case getCuotaVariable(c, an, pagoCuota)
                                Case "CUOTAEXACTA"
                                    If Not an.SelectSingleNode("/RESPUESTA/PVAR[@Cuota='" & c & "' and @Concepto='CAPITAL']") Is Nothing Then
                                        oRet &= " Capital=""" & Math.Round(CType(an.SelectSingleNode("/RESPUESTA/PVAR[@Cuota='" & c & "' and @Concepto='CAPITAL']/@Valor").Value, Double), oloParametros.Decimales) & """"
                                        capitalQueda = Math.Round(CType(an.SelectSingleNode("/RESPUESTA/PVAR[@Cuota='" & c & "' and @Concepto='CAPITAL']/@Valor").Value, Double), oloParametros.Decimales)
                                    Else
                                        oRet &= " Capital=""" & Math.Round(pagoCuota - dInteres, oloParametros.Decimales) & """"
                                        capitalQueda = 0
                                    End If
                                Case "CUOTAFIJA"
                                    oRet &= " Capital=""" & Math.Round(pagoCuota - dInteres, oloParametros.Decimales) & """"
                                Case "NOKVAR"
                                    oRet &= " Capital=""" & Math.Round(pagoCuota - dInteres, oloParametros.Decimales) & """"
                                Case Else
                                    oRet &= " Capital='0'"
                                    capitalQueda = 0
                            End Select
                        Else
                            oRet &= " Capital=""" & capitalQueda & """"
                        End If
                        ' Interest is reduced by any residual saldo - capitalQueda, so capital
                        ' plus interest absorbs rounding left on the balance; with capitalQueda
                        ' equal to saldo it stays dInteres.
                        oRet &= " Interes=""" & Math.Round(dInteres + (-(saldo - capitalQueda)), oloParametros.Decimales) & """" 'El negativo del capital por el saldo queda el interes ajustado al valor del capital por amortizar
                        oRet &= " CuotaCorriente=""" & Math.Round(capitalQueda + dInteres, oloParametros.Decimales) & """"


                        ' sPagoCuota is inserted verbatim, so it must be well-formed attribute
                        ' text with a leading space or LoadXml fails at the end.
                        oRet &= sPagoCuota

                        'en la nueva tabla de amortizacion hay que envir la sumatoria del capital abonado mas lo que se abona a intereses, 
                        'no se puede enviar el valor completo del saldo anterior 
                        oRet &= " Saldo=""" & 0 & """"
                        oRet &= " FechaPago=""" & FechaInicial.AddMonths(c).ToString("yyyy/MM/dd") & """"
                        oRet &= " DiasMoraC= ""0"""
                        oRet &= " ValorMoraC= ""0"""
                        ' Each column name is turned back into its SIGLA: "IXTOTAL" loses "TOTAL"
                        ' to give "IX", then the first character to give "X". DiasMoraX and
                        ' ValorMoraX are then emitted as 0.
                        For Each sColumna As String In xColumnas
                            Dim sConcepto As String = sColumna.ToUpper.Replace("TOTAL", "")
                            sConcepto = sConcepto.Substring(1, sConcepto.Length - 1)
                            oRet &= " DiasMora" & sConcepto & "= """ & 0 & """"
                            oRet &= " ValorMora" & sConcepto & "= """ & 0 & """"
                        Next
                        oRet &= " CuotaTotal=""" & Math.Round(capitalQueda + dInteres + (sPagoDCuota), oloParametros.Decimales) & """"
                        oRet &= " TVenta= ""Propio"""
                        oRet &= " TTitulo= """""
                        oRet &= "/> "
                        ' Forcing saldo to 0 ends the loop after the closing installment.
                        saldo = 0
                    Else
                        oRet &= "<Cuota "
                        oRet &= " Estado=""1"""
                        oRet &= " NoCuota=""" & c & """"
                        oRet &= " FechaVencimiento=""" & FechaInicial.AddMonths(c).ToString("yyyy/MM/dd") & """"
                        ' getCuotaVariable decides the capital. CUOTAEXACTA reads the CAPITAL
                        ' value for cuota c from the schedule, or 0 when it is absent. CUOTAFIJA
                        ' uses pagoCuota - dInteres, and any other answer gives zero capital.
                        If salida And Not an Is Nothing Then
                            Select Case getCuotaVariable(c, an, pagoCuota)
                                Case "CUOTAEXACTA"
                                    If Not an.SelectSingleNode("/RESPUESTA/PVAR[@Cuota='" & c & "' and @Concepto='CAPITAL']") Is Nothing Then
                                        oRet &= " Capital=""" & Math.Round(CType(an.SelectSingleNode("/RESPUESTA/PVAR[@Cuota='" & c & "' and @Concepto='CAPITAL']/@Valor").Value, Double), oloParametros.Decimales) & """"
                                        capitalQueda = Math.Round(CType(an.SelectSingleNode("/RESPUESTA/PVAR[@Cuota='" & c & "' and @Concepto='CAPITAL']/@Valor").Value, Double), oloParametros.Decimales)
                                    Else
                                        oRet &= " Capital='0'"
                                        capitalQueda = 0
                                    End If
                                Case "CUOTAFIJA"
                                    oRet &= " Capital=""" & Math.Round(pagoCuota - dInteres, oloParametros.Decimales) & """"
                                    capitalQueda = Math.Round(pagoCuota - dInteres, oloParametros.Decimales)
                                Case Else
                                    oRet &= " Capital='0'"
                                    capitalQueda = 0
                            End Select
                        Else
                            ' Without a schedule or with salida False, Capital repeats
                            ' capitalQueda from the previous installment, which is 0 on the first
                            ' pass.
                            oRet &= " Capital=""" & capitalQueda & """"
                        End If
                        oRet &= " Interes=""" & Math.Round(dInteres, oloParametros.Decimales) & """"
                        oRet &= " CuotaCorriente=""" & Math.Round(capitalQueda + dInteres, oloParametros.Decimales) & """"

                        oRet &= sPagoCuota

                        'en la nueva tabla de amortizacion hay que envir la sumatoria del capital abonado mas lo que se abona a intereses, 
                        'no se puede enviar el valor completo del saldo anterior 
                        oRet &= " Saldo=""" & Math.Round(saldo - capitalQueda, oloParametros.Decimales) & """"
                        oRet &= " FechaPago=""" & FechaInicial.AddMonths(c).ToString("yyyy/MM/dd") & """"
                        oRet &= " DiasMoraC= ""0"""
                        oRet &= " ValorMoraC= ""0"""
                        For Each sColumna As String In xColumnas
                            Dim sConcepto As String = sColumna.ToUpper.Replace("TOTAL", "")
                            sConcepto = sConcepto.Substring(1, sConcepto.Length - 1)
                            oRet &= " DiasMora" & sConcepto & "= """ & 0 & """"
                            oRet &= " ValorMora" & sConcepto & "= """ & 0 & """"
                        Next

                        oRet &= " CuotaTotal=""" & Math.Round(capitalQueda + dInteres + (sPagoDCuota), oloParametros.Decimales) & """"
                        oRet &= " TVenta= ""Propio"""
                        oRet &= " TTitulo= """""
                        ' TotalOtrosCargos is written only on non-final installments.
                        oRet &= " TotalOtrosCargos= """ & sPagoDCuota & """"
                        oRet &= "/> "
                        ' The next interest is computed on the reduced balance; continuing the
                        ' example, 921.15 × 0.01 = 9.21.
                        saldo -= Math.Round(capitalQueda, oloParametros.Decimales)
                        dInteres = Math.Round(saldo * (Interes / 100), oloParametros.Decimales)
                    End If
                    c = c + 1
                End While
            Case Else
                While saldo > 0
                    If lEsIntervaloCargos Then
                        sPagoCuota = getPagosCuota(c, -1)
                        sPagoDCuota = getDPagosCuota(False, c, -1)
                    End If
                    If CType(sPagoDCuota, Double) <> ldPagosCuota Then
                        hmCargosValor.Add(c, CType(sPagoDCuota, Double))
                        hmCargosString.Add(c, sPagoCuota)
                    End If
                    ' At c = Plazo, the closing branch runs only if the balance left after this
                    ' capital is within ±dTopeAmortiza. Otherwise the loop keeps adding
                    ' installments beyond Plazo until saldo is no longer positive.
                    If c = Plazo And saldo - (pagoCuota - dInteres) < dTopeAmortiza And saldo - (pagoCuota - dInteres) > -dTopeAmortiza Then
                        oRet &= "<Cuota "
                        oRet &= " Estado=""1"""
                        oRet &= " NoCuota=""" & c & """"
                        oRet &= " FechaVencimiento=""" & FechaInicial.AddMonths(c).ToString("yyyy/MM/dd") & """"

                        oRet &= " Capital=""" & Math.Round(pagoCuota - dInteres, oloParametros.Decimales) & """"
                        ' The leftover balance is subtracted from interest: a residual of 0.01
                        ' turns interest 0.87 into 0.86, while Capital stays pagoCuota - dInteres.
                        oRet &= " Interes=""" & Math.Round(dInteres + (-(saldo - (pagoCuota - dInteres))), oloParametros.Decimales) & """" 'El negativo del capital por el saldo queda el interes ajustado al valor del capital por amortizar
                        oRet &= " CuotaCorriente=""" & Math.Round(pagoCuota, oloParametros.Decimales) & """"
                        oRet &= sPagoCuota

                        'en la nueva tabla de amortizacion hay que envir la sumatoria del capital abonado mas lo que se abona a intereses, 
                        'no se puede enviar el valor completo del saldo anterior 
                        oRet &= " Saldo=""" & 0 & """"
                        oRet &= " FechaPago=""" & FechaInicial.AddMonths(c).ToString("yyyy/MM/dd") & """"
                        oRet &= " DiasMoraC= ""0"""
                        oRet &= " ValorMoraC= ""0"""
                        For Each sColumna As String In xColumnas
                            Dim sConcepto As String = sColumna.ToUpper.Replace("TOTAL", "")
                            sConcepto = sConcepto.Substring(1, sConcepto.Length - 1)
                            oRet &= " DiasMora" & sConcepto & "= """ & 0 & """"
                            oRet &= " ValorMora" & sConcepto & "= """ & 0 & """"
                        Next


                        ' Fixed-payment total is the annuity payment plus this installment's
                        ' charges.
                        oRet &= " CuotaTotal=""" & Math.Round(pagoCuota + (sPagoDCuota), oloParametros.Decimales) & """"
                        oRet &= " TVenta= ""Propio"""
                        oRet &= " TTitulo= """""
                        oRet &= "/> "
                        saldo = 0
                    Else
                        oRet &= "<Cuota "
                        oRet &= " Estado=""1"""
                        oRet &= " NoCuota=""" & c & """"
                        oRet &= " FechaVencimiento=""" & FechaInicial.AddMonths(c).ToString("yyyy/MM/dd") & """"

                        oRet &= " Capital=""" & Math.Round(pagoCuota - dInteres, oloParametros.Decimales) & """"
                        oRet &= " Interes=""" & Math.Round(dInteres, oloParametros.Decimales) & """"
                        'Corregido el valor de la Cuota Corriente
                        oRet &= " CuotaCorriente=""" & Math.Round(pagoCuota, oloParametros.Decimales) & """"
                        oRet &= sPagoCuota

                        'en la nueva tabla de amortizacion hay que envir la sumatoria del capital abonado mas lo que se abona a intereses, 
                        'no se puede enviar el valor completo del saldo anterior 
                        oRet &= " Saldo=""" & Math.Round(saldo - (pagoCuota - dInteres), oloParametros.Decimales) & """"
                        oRet &= " FechaPago=""" & FechaInicial.AddMonths(c).ToString("yyyy/MM/dd") & """"
                        oRet &= " DiasMoraC= ""0"""
                        oRet &= " ValorMoraC= ""0"""
                        For Each sColumna As String In xColumnas
                            Dim sConcepto As String = sColumna.ToUpper.Replace("TOTAL", "")
                            sConcepto = sConcepto.Substring(1, sConcepto.Length - 1)
                            oRet &= " DiasMora" & sConcepto & "= """ & 0 & """"
                            oRet &= " ValorMora" & sConcepto & "= """ & 0 & """"
                        Next
                        oRet &= " CuotaTotal=""" & Math.Round(pagoCuota + (sPagoDCuota), oloParametros.Decimales) & """"
                        oRet &= " TVenta= ""Propio"""
                        oRet &= " TTitulo= """""
                        oRet &= " TotalOtrosCargos= """ & sPagoDCuota & """"
                        oRet &= "/> "
                        ' As in the PVAR loop, balance and next interest are recomputed with
                        ' rounding before the next installment.
                        saldo -= Math.Round(pagoCuota - dInteres, oloParametros.Decimales)
                        dInteres = Math.Round(saldo * (Interes / 100), oloParametros.Decimales)
                    End If
                    c = c + 1
                End While
        End Select
        ' Per-installment charge values from the last iteration are replaced by the general values
        ' once the loop ends.
        sPagoCuota = getPagosCuota(-1, -1) 'Ahora reseteo los valores porque realmente no tendre el siguiente valor
        sPagoDCuota = getDPagosCuota(False, -1, -1)

        oRet &= "</AmortizacionInicial>"
        ' Throws XmlException if any appended fragment, such as sPagoCuota, is not well-formed.
        xml.LoadXml(oRet)
        Return xml

    End Function

    ''' <summary>
    ''' Reads CNORMALIZAR from a loan XML string and returns it as an Integer, or 0 when the element
    ''' is absent.
    ''' </summary>
    Public Function getCuotasNormalizadas(ByVal xDoc As String) As Integer
        Dim oRet As New XmlDocument

        ' Malformed input makes LoadXml throw; nothing is returned in that case.
        oRet.LoadXml(xDoc)

        If Not oRet.SelectSingleNode("/PRESTAMO/ENCABEZADO/CNORMALIZAR") Is Nothing Then
            ' The element text is converted implicitly to Integer, so non-numeric text throws
            ' InvalidCastException rather than returning 0.
            Return oRet.SelectSingleNode("/PRESTAMO/ENCABEZADO/CNORMALIZAR").InnerText
        Else
            Return 0
        End If

    End Function

End Class
