' Applies a loan repayment ("reintegro") to the loan's instalment table and computes instalment
' amounts or daily interest without saving. procesarReintegro builds a PRSTSM from xDoc, reads the
' fund's payment rules, and walks each Cuota node of the table from get_OPrestamoPagoTrx. It
' splits the amount over late interest, Aporte, Seguro, Interes and Capital, updates PRSTMSSALDOS
' and posts an ADetalle through procesar for each instalment. Any remainder is posted once more,
' and the caller's transaction is committed or rolled back. calcularCuota and GetInteresesDiarios
' open a transaction only to roll it back in Finally, so nothing they touch persists.
Imports PrisaDex
Imports ElraZo
Imports FACHADA
Imports CapaNegocios
Imports System.Drawing

Imports System.Data.SqlClient

Partial Public Class FRNKatios

#Region "Funciones de Prestamos"
    ''' <summary>
    ''' oCmdEjecutar must already carry an open transaction, because this method ends it itself with
    ''' Commit or Rollback. lError is passed ByRef into PRSTSM, get_OPrestamoPagoTrx, get_CtivoFondo
    ''' and procesar, and only its final value chooses the outcome. sParametros must be XML with
    ''' ATRIBUTO nodes whose ID values are VLR (amount) and FPG (payment date).
    ''' </summary>
    Public Function procesarReintegro(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long) As Xml.XmlDocument
        Dim xRtaBD As New Xml.XmlDocument
        Dim xRta As New Xml.XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance
        Dim osqlParam As New SqlClient.SqlParameter
        Dim xParams As New Xml.XmlDocument
        xParams.LoadXml(sParametros)
        Dim sPyG As String = ""
        Dim sError As String
        Dim oPrestamo As New PRSTSM(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, False, oCmdEjecutar:=oCmdEjecutar, lError:=lError)
        Dim xRuleEmpresa As New Xml.XmlDocument
        ' Holds the fund's rules for the loan's product, read further down from the Pagos
        ' attribute of /RESPUESTA/row.
        xRuleEmpresa = empresa_DProductosxFondo(oPrestamo.Producto)
        ' Instalment table whose DocumentElement holds Cuota children with NoCuota,
        ' FechaVencimiento, ValorMoraC, ValorMoraS, Aporte, Seguro, Interes and Capital
        ' attributes.
        Dim xTablaAmService As Xml.XmlDocument = Me.get_OPrestamoPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sParametros, oCmdEjecutar, lError)
        ' Any credit balance already held is folded into the amount being applied. It is then
        ' zeroed on the next line, so it is not counted twice.
        Dim dValorReintegrar As Decimal = CDec(xParams.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText) + oPrestamo.PRSTMSSALDOS.SaldoAFavor
        oPrestamo.PRSTMSSALDOS.SaldoAFavor = 0
        Dim xTrx As New Xml.XmlDocument
        ' Running count of paid instalments. It starts from the stored value and is written back
        ' after every Cuota.
        Dim iCPagadas As Integer = oPrestamo.PRSTMSSALDOS.Cpagadas
        Dim bEntra As Boolean = True
        Dim bAbonar As Boolean = False
        Dim oDetalle As ADetalle
        Dim dFPagoReintegro As Date = CDate(xParams.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)
        Dim fFpago As Date
        Dim x As Xml.XmlDocument = New System.Xml.XmlDocument()

        ' The Pagos attribute holds a second XML document as text, so it is parsed into its own
        ' XmlDocument before the Regla nodes can be read.
        x.LoadXml(xRuleEmpresa.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)
        ' MTAMORA selects how late interest is handled in the loop. "1" deducts it from the
        ' amount, "2" adds it to the IMTOTAL/ISTOTAL totals. Any other value leaves late interest
        ' untouched.
        Dim sTipoPagoMora As String = x.DocumentElement.SelectSingleNode("Regla[@ID='MTAMORA']").Attributes.GetNamedItem("Valor").Value
        ' NOCUOTASAFAVOR is a Valor string converted implicitly to Integer. It bounds how much
        ' leftover money may stay as credit balance.
        Dim iCuotas As Integer = x.DocumentElement.SelectSingleNode("Regla[@ID='NOCUOTASAFAVOR']").Attributes.GetNamedItem("Valor").Value


        For Each oNodo As Xml.XmlNode In xTablaAmService.DocumentElement.SelectNodes("Cuota")
            oDetalle = New ADetalle
            ' Due date is derived from FechaInicial rather than read from the node. NoCuota 1
            ' falls on FechaInicial and NoCuota 3 two months later.
            fFpago = oPrestamo.FechaInicial.AddMonths(CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value) - 1)
            bAbonar = False
            ' Records whether any money was left when this instalment was reached. Only then is
            ' its Capital taken off SaldoCapital further down.
            If Not dValorReintegrar <= 0 Then bAbonar = True
            bEntra = True
            ' Only instalments due on or before the payment date get an allocation. A due date
            ' later than FPG gives a negative DateDiff and skips the whole block.
            If DateDiff(DateInterval.Day, fFpago, dFPagoReintegro) >= 0 Then
                Select Case sTipoPagoMora
                    Case "1"
                        ' In mode "1" both late interest amounts are deducted first. When the
                        ' money does not cover one, the amount drops to 0 and the instalment is
                        ' marked as not fully paid.
                        If Not dValorReintegrar <= CDec(oNodo.Attributes.GetNamedItem("ValorMoraC").Value) Then
                            dValorReintegrar = dValorReintegrar - CDec(oNodo.Attributes.GetNamedItem("ValorMoraC").Value)
                        Else
                            dValorReintegrar = 0
                            bEntra = False
                        End If
                        If Not dValorReintegrar <= CDec(oNodo.Attributes.GetNamedItem("ValorMoraS").Value) Then
                            dValorReintegrar = dValorReintegrar - CDec(oNodo.Attributes.GetNamedItem("ValorMoraS").Value)
                        Else
                            dValorReintegrar = 0
                            bEntra = False
                        End If
                    Case "2"
                        ' In mode "2" late interest is not charged against the amount. It is added
                        ' to the totals and recorded as CR entries for this instalment.
                        oPrestamo.PRSTMSSALDOS.IMTOTAL += CDec(oNodo.Attributes.GetNamedItem("ValorMoraC").Value)
                        oDetalle.addValor("IMTOTAL", "CR", CDec(oNodo.Attributes.GetNamedItem("ValorMoraC").Value), , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                                                oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)
                        oPrestamo.PRSTMSSALDOS.ISTOTAL += CDec(oNodo.Attributes.GetNamedItem("ValorMoraS").Value)
                        oDetalle.addValor("ISTOTAL", "CR", CDec(oNodo.Attributes.GetNamedItem("ValorMoraS").Value), , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                                                oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)
                End Select
                ' Each component follows the same pattern. Example with Aporte 100: an amount of
                ' 150 leaves 50, adds 100 to APAGADO and subtracts 100 from SCAA if SCAA is
                ' positive. An amount of 30 instead adds 30 to APAGADO, adds the unpaid 70 to SCAA
                ' and sets the amount to 0.
                If Not dValorReintegrar <= CDec(oNodo.Attributes.GetNamedItem("Aporte").Value) Then
                    dValorReintegrar = dValorReintegrar - CDec(oNodo.Attributes.GetNamedItem("Aporte").Value)

                    oPrestamo.PRSTMSSALDOS.APAGADO += CDec(oNodo.Attributes.GetNamedItem("Aporte").Value)
                    oDetalle.addValor("APAGADO", "CR", CDec(oNodo.Attributes.GetNamedItem("Aporte").Value), , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                            oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)

                    If oPrestamo.PRSTMSSALDOS.SCAA > 0 Then
                        oPrestamo.PRSTMSSALDOS.SCAA -= CDec(oNodo.Attributes.GetNamedItem("Aporte").Value)
                        oDetalle.addValor("SCAA", "DB", CDec(oNodo.Attributes.GetNamedItem("Aporte").Value), , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                                                oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)
                    End If
                Else
                    ' When the amount is already 0, this branch moves the whole component into the
                    ' arrears balance and records an APAGADO entry of 0. Components after the
                    ' money runs out therefore pile up as arrears.
                    oPrestamo.PRSTMSSALDOS.SCAA += CDec(oNodo.Attributes.GetNamedItem("Aporte").Value) - dValorReintegrar
                    oPrestamo.PRSTMSSALDOS.APAGADO += dValorReintegrar
                    oDetalle.addValor("APAGADO", "CR", dValorReintegrar, , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                       oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)
                    oDetalle.addValor("SCAA", "CR", CDec(oNodo.Attributes.GetNamedItem("Aporte").Value) - dValorReintegrar, , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                                            oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)
                    dValorReintegrar = 0
                    bEntra = False
                End If

                ' Seguro is applied after Aporte, using the amount left over from it, with SCAS as
                ' its arrears balance.
                If Not dValorReintegrar <= CDec(oNodo.Attributes.GetNamedItem("Seguro").Value) Then
                    dValorReintegrar = dValorReintegrar - CDec(oNodo.Attributes.GetNamedItem("Seguro").Value)

                    oPrestamo.PRSTMSSALDOS.SPAGADO += CDec(oNodo.Attributes.GetNamedItem("Seguro").Value)
                    oDetalle.addValor("SPAGADO", "CR", CDec(oNodo.Attributes.GetNamedItem("Seguro").Value), , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                            oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)
                    If oPrestamo.PRSTMSSALDOS.SCAS > 0 Then
                        oPrestamo.PRSTMSSALDOS.SCAS -= CDec(oNodo.Attributes.GetNamedItem("Seguro").Value)
                        oDetalle.addValor("SCAS", "DB", CDec(oNodo.Attributes.GetNamedItem("Seguro").Value), , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                                                oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)
                    End If
                Else
                    oPrestamo.PRSTMSSALDOS.SCAS += CDec(oNodo.Attributes.GetNamedItem("Seguro").Value) - dValorReintegrar
                    oPrestamo.PRSTMSSALDOS.SPAGADO += dValorReintegrar
                    oDetalle.addValor("SPAGADO", "CR", dValorReintegrar, , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                       oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)
                    oDetalle.addValor("SCAS", "CR", CDec(oNodo.Attributes.GetNamedItem("Seguro").Value) - dValorReintegrar, , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                                            oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)
                    dValorReintegrar = 0
                    bEntra = False
                End If

                ' Interes is applied third, with SCAI as its arrears balance.
                If Not dValorReintegrar <= CDec(oNodo.Attributes.GetNamedItem("Interes").Value) Then
                    dValorReintegrar = dValorReintegrar - CDec(oNodo.Attributes.GetNamedItem("Interes").Value)

                    oPrestamo.PRSTMSSALDOS.IPAGADO += CDec(oNodo.Attributes.GetNamedItem("Interes").Value)
                    oDetalle.addValor("IPAGADO", "CR", CDec(oNodo.Attributes.GetNamedItem("Interes").Value), , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                            oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)
                    If oPrestamo.PRSTMSSALDOS.SCAI > 0 Then
                        oPrestamo.PRSTMSSALDOS.SCAI -= CDec(oNodo.Attributes.GetNamedItem("Interes").Value)
                        oDetalle.addValor("SCAI", "DB", CDec(oNodo.Attributes.GetNamedItem("Interes").Value), , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                                                oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)
                    End If
                Else
                    oPrestamo.PRSTMSSALDOS.SCAI += CDec(oNodo.Attributes.GetNamedItem("Interes").Value) - dValorReintegrar
                    oPrestamo.PRSTMSSALDOS.IPAGADO += dValorReintegrar
                    oDetalle.addValor("IPAGADO", "CR", dValorReintegrar, , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                       oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)
                    oDetalle.addValor("SCAI", "CR", CDec(oNodo.Attributes.GetNamedItem("Interes").Value) - dValorReintegrar, , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                                            oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)
                    dValorReintegrar = 0
                    bEntra = False
                End If

                ' Capital is applied last, with SCAK as its arrears balance.
                If Not dValorReintegrar <= CDec(oNodo.Attributes.GetNamedItem("Capital").Value) Then
                    dValorReintegrar = dValorReintegrar - CDec(oNodo.Attributes.GetNamedItem("Capital").Value)

                    oPrestamo.PRSTMSSALDOS.KPAGADO += CDec(oNodo.Attributes.GetNamedItem("Capital").Value)
                    oDetalle.addValor("KPAGADO", "CR", CDec(oNodo.Attributes.GetNamedItem("Capital").Value), , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                            oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)
                    If oPrestamo.PRSTMSSALDOS.SCAK > 0 Then
                        oPrestamo.PRSTMSSALDOS.SCAK -= CDec(oNodo.Attributes.GetNamedItem("Capital").Value)
                        oDetalle.addValor("SCAK", "DB", CDec(oNodo.Attributes.GetNamedItem("Capital").Value), , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                                                oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)
                    End If
                Else
                    oPrestamo.PRSTMSSALDOS.SCAK += CDec(oNodo.Attributes.GetNamedItem("Capital").Value) - dValorReintegrar
                    oPrestamo.PRSTMSSALDOS.KPAGADO += dValorReintegrar
                    oDetalle.addValor("KPAGADO", "CR", dValorReintegrar, , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                       oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)
                    oDetalle.addValor("SCAK", "CR", CDec(oNodo.Attributes.GetNamedItem("Capital").Value) - dValorReintegrar, , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                                            oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)
                    dValorReintegrar = 0
                    bEntra = False
                End If
                ' An instalment counts as paid when every component was fully covered. The first
                ' one also counts whenever the stored count is still 0, even if only partly
                ' covered.
                If bEntra Or iCPagadas = 0 Then
                    iCPagadas += 1
                End If
                If bAbonar Then
                    ' SaldoCapital falls by the full Capital of the instalment whenever any money
                    ' reached it, even when only part of that Capital was paid.
                    oPrestamo.PRSTMSSALDOS.SaldoCapital -= CDec(oNodo.Attributes.GetNamedItem("Capital").Value)
                    oDetalle.addValor("SaldoCapital", "DB", CDec(oNodo.Attributes.GetNamedItem("Capital").Value), , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                       oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)
                End If
                ' SCActual is kept equal to the sum of the four arrears balances after each
                ' instalment and is logged as an ACTUALIZACION entry.
                oPrestamo.PRSTMSSALDOS.SCActual = oPrestamo.PRSTMSSALDOS.SCAK + oPrestamo.PRSTMSSALDOS.SCAI + oPrestamo.PRSTMSSALDOS.SCAS + oPrestamo.PRSTMSSALDOS.SCAA
                oDetalle.addValor("SCActual", "ACTUALIZACION", oPrestamo.PRSTMSSALDOS.SCActual, , CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value),
                                       oNodo.Attributes.GetNamedItem("FechaVencimiento").Value)

            End If
            ' These assignments and the processing below run for every Cuota node. For instalments
            ' skipped by the date check, the detail posted is a fresh ADetalle with no entries.
            oPrestamo.PRSTMSSALDOS.Cpagadas = iCPagadas
            oPrestamo.PRSTMSSALDOS.FechaUltimoPago = dFPagoReintegro
            oPrestamo.oDetalle = oDetalle

            ' The account string from get_CtivoFondo is split on "-". Its second segment is
            ' converted with CLng and kept as the text passed to procesar.
            Dim sCTActivoBs As String = Me.get_CtivoFondo("0801", oCmdEjecutar, lError)
            sPyG = CLng(sCTActivoBs.Split("-")(1))
            ' Each instalment is posted as its own "0801" movement with the saldos as they stand
            ' after that instalment.
            oPrestamo.procesar("0801", sPyG, oCmdEjecutar, lError, True)
        Next
        ' Money left after all due instalments is posted once more as a "0802" movement. It is
        ' tagged with NoCuota and FechaVencimiento of the table's last node.
        If dValorReintegrar > 0 Then
            oDetalle = New ADetalle
            ' With NOCUOTASAFAVOR 2 and ValorCuotaTotal 100, a remainder of 250 exceeds 200 and is
            ' taken off SaldoCapital with the credit reset. A remainder of 150 is kept as
            ' SaldoAFavor instead.
            If dValorReintegrar > iCuotas * oPrestamo.ValorCuotaTotal Then
                oPrestamo.PRSTMSSALDOS.SaldoCapital -= dValorReintegrar
                oPrestamo.PRSTMSSALDOS.SaldoAFavor = 0
                oDetalle.addValor("SaldoCapital", "DB", dValorReintegrar, , xTablaAmService.DocumentElement.LastChild.Attributes.GetNamedItem("NoCuota").Value,
                                       xTablaAmService.DocumentElement.LastChild.Attributes.GetNamedItem("FechaVencimiento").Value)
                oDetalle.addValor("SaldoAFavor", "ACTUALIZACION", 0, , xTablaAmService.DocumentElement.LastChild.Attributes.GetNamedItem("NoCuota").Value,
                                       xTablaAmService.DocumentElement.LastChild.Attributes.GetNamedItem("FechaVencimiento").Value)

            Else

                oPrestamo.PRSTMSSALDOS.SaldoAFavor += dValorReintegrar
                oDetalle.addValor("SaldoAFavor", "CR", dValorReintegrar, , xTablaAmService.DocumentElement.LastChild.Attributes.GetNamedItem("NoCuota").Value,
                                       xTablaAmService.DocumentElement.LastChild.Attributes.GetNamedItem("FechaVencimiento").Value)
            End If
            oPrestamo.oDetalle = oDetalle
            Dim sCTActivoBs As String = Me.get_CtivoFondo("0802", oCmdEjecutar, lError)
            sPyG = CLng(sCTActivoBs.Split("-")(1))
            oPrestamo.procesar("0802", sPyG, oCmdEjecutar, lError, True)
        End If
        ' Any nonzero lError from the earlier calls rolls back every movement posted above.
        ' Otherwise all of them are committed together, and the connection is closed either way.
        If Not lError = 0 Then
            oCmdEjecutar.Transaction.Rollback()
            oGSQL.closeConnection()
            ' Failure and success both build their reply with ArmarRtaError, differing only in the
            ' code string passed.
            Return (oGlobales.ArmarRtaError("00000", lError & sError))
        Else
            oCmdEjecutar.Transaction.Commit()
            oGSQL.closeConnection()
            Return (oGlobales.ArmarRtaError("10003", lError & sError))
        End If

    End Function

    ''' <summary>
    ''' Returns the amount payable for date dfecha and value dValor as computed by
    ''' PRSTSM.cuotaAPagar.
    ''' </summary>
    Public Function calcularCuota(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String,
                                  ByVal dfecha As Date, ByVal dValor As Double) As Xml.XmlDocument

        Dim xRtaBD As New Xml.XmlDocument
        Dim xRta As New Xml.XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance
        Dim osqlParam As New SqlClient.SqlParameter
        Dim lError As Long

        Dim ocmdTrans As SqlCommand
        Dim sError As String
        ' The transaction exists only to be rolled back. If it cannot be created, the method
        ' returns Nothing instead of a result.
        ocmdTrans = oGSQL.crearTransaccion(lError, sError)
        If ocmdTrans Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If
        ' The loan is built without the transaction command here, so cuotaAPagar runs without
        ' ocmdTrans.
        Dim oPrestamo As New PRSTSM(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, False, True, "", "", "", Nothing, False, "")
        Try
            Return oPrestamo.cuotaAPagar(dfecha, dValor)
        Finally
            ' Finally runs after the Return value is computed, so the result is handed back while
            ' the transaction is always rolled back.
            ocmdTrans.Transaction.Rollback()
            oGSQL.closeConnection()
        End Try
    End Function
    ''' <summary>
    ''' Returns daily interest for an instalment from PRSTSM.GetInteresesDiarios, given the month's
    ''' balance, days overdue and capital.
    ''' </summary>
    Public Function GetInteresesDiarios(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal iCuota As Integer, ByVal dValorSaldoMes As Double, ByVal iDiasMora As Integer, ByVal dCapital As Double) As Xml.XmlDocument

        Dim xRtaBD As New Xml.XmlDocument
        Dim xRta As New Xml.XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance
        Dim osqlParam As New SqlClient.SqlParameter
        Dim lError As Long

        Dim ocmdTrans As SqlCommand
        Dim sError As String
        ' As in calcularCuota, a failed transaction start returns Nothing.
        ocmdTrans = oGSQL.crearTransaccion(lError, sError)
        If ocmdTrans Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If
        Dim oPrestamo As New PRSTSM(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, False, True, "", "", "", Nothing, False, "")
        Try
            ' The Double inputs are converted to Decimal, and ocmdTrans is passed so that database
            ' work inside runs in the transaction.
            Return oPrestamo.GetInteresesDiarios(iCuota, CDec(dValorSaldoMes), iDiasMora, CDec(dCapital), ocmdTrans)
        Finally
            ' Rolling back in Finally discards anything GetInteresesDiarios wrote, whether it
            ' returned normally or threw.
            ocmdTrans.Transaction.Rollback()
            oGSQL.closeConnection()
        End Try
    End Function

#End Region

End Class
