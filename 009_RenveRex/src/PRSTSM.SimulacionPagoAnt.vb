' Rebuilds a loan's balances by replaying its accounting journals in date windows. Each window
' runs from the previous window end (or the day before the loan's start date) up to the next end
' date. Unflagged journals are summed straight into PRSTMSSALDOS until the first journal flagged
' with APLPagoAnterior is met. That journal and every one after it are handed to simPago, together
' with its parameter query. All reads and simPago calls share one SqlCommand: either a transaction
' opened and committed here, or the command held in goPRSTMSCmd, which this code leaves for its
' owner to finish.
Imports System.Data.SqlClient
Imports System.Xml

Partial Public Class PRSTSM

#Region "Miembros Propiedades"

#End Region


#Region "Cualculo de Saldos apartir de un momento"

    ''' <summary>
    ''' Has no explicit return value, so its results live in PRSTMSSALDOS and in whatever simPago
    ''' does. Windows are visited in ascending date order, and journals inside a window in document
    ''' order. That order decides which journals are summed before the first flagged one switches
    ''' processing over to simPago.
    ''' </summary>
    Public Function simulacionPagoAnt()
        ' oFechas supplies the connection string for oSQL and both XML queries used below: the
        ' journal list and each journal's parameter query.
        Dim oFechas As New FRNLorrinix(gsIdLorrinix)
        Dim oSQL As New GSQL(oFechas.Conexion)
        Dim SqlCmd As SqlCommand
        ' trnID and msgError go into crearTransaccion and later to prestamo_getParamDiario and
        ' simPago, so every call works under the same transaction id.
        Dim trnID As Long
        Dim msgError As String

        Dim roResp As XmlDocument
        Dim roNodos As XmlNodeList
        Dim rNodo As XmlNode
        Dim rNodo1 As XmlNode
        Dim rEnc As XmlNode


        ' Holds the end points of the replay windows. These are the dates of the flagged journals
        ' plus FechaUltponer, and they only work as windows after the sort below.
        Dim Fechas As New List(Of Date)
        Dim XmlDoc As New XmlDocument
        ' Effective date of the last unflagged journal in document order; it becomes one of the
        ' window ends.
        Dim FechaUltponer As Date
        ' Loan start date from the CREACION header; the first window opens one day before it.
        Dim FechaIniActual As Date

        Dim sConsultaParamD As String

        Dim RevActual As Date
        Dim sFecha As Date
        ' Starts False and is only ever set to True, so one flagged journal diverts all later
        ' journals of the run to simPago.
        Dim bnPrimeraVuelta As Boolean = False
        Try
            ' A null goPRSTMSCmd means this method owns its transaction: it creates it here and
            ' commits or rolls it back below.
            If goPRSTMSCmd Is Nothing Then
                SqlCmd = oSQL.crearTransaccion(trnID, msgError)
                ' No command means no transaction could be started. The connection is closed and
                ' the function exits, and the Finally block still runs and closes it again.
                If SqlCmd Is Nothing Then
                    oSQL.closeConnection()
                    Exit Function
                End If
            Else
                ' Reusing the caller's command puts every read and simPago write into the caller's
                ' transaction, which this method then neither commits nor rolls back.
                SqlCmd = goPRSTMSCmd
            End If

            'Obtengo todas las fechas de los diarios dentro del rango de pago anteriro y la mas reciente 
            roResp = oFechas.prestamo_getTRXCuotaTrx(0, Me.IdPrestamo, SqlCmd, True, False)

            'FRNLorrinix, X_idprestamo, enControl, true -> todos los diarios 
            roNodos = roResp.DocumentElement.SelectNodes("//RESPUESTA/Diario[@APLPagoAnterior='1']")
            ' roResp holds every Diario of the loan under RESPUESTA. Only journals whose
            ' APLPagoAnterior is exactly '1' supply a window end here. A value such as '2' adds no
            ' date, but the branch test further down still sends that journal to simPago.
            For Each rNodo In roNodos
                ' CDate parses with the current culture. A missing or unparsable FechaEfectiva
                ' throws, and the exception goes to the Catch.
                Fechas.Add(CDate(rNodo.Attributes.GetNamedItem("FechaEfectiva").Value))
            Next


            ' boolean(@APLPagoAnterior) is false when the attribute is absent, so the node set
            ' holds journals with no flag or with flag '0'. Item(Count - 1) takes the last of
            ' these in document order, which is the latest date only if the document is ordered by
            ' date. The query runs twice, once for the count and once for the item.
            FechaUltponer = CDate(roResp.DocumentElement.SelectNodes("//RESPUESTA/Diario[boolean(@APLPagoAnterior)=false or @APLPagoAnterior='0']").Item(roResp.DocumentElement.SelectNodes("//RESPUESTA/Diario[boolean(@APLPagoAnterior)=false or @APLPagoAnterior='0']").Count - 1).Attributes.GetNamedItem("FechaEfectiva").Value)
            ' Adding this date makes the last window reach the latest unflagged journal, so
            ' journals after the final flagged one are still replayed.
            Fechas.Add(FechaUltponer)
            ' The window loop needs ascending end points. A date that appears twice, for example
            ' flagged and unflagged journals on the same instant, yields an empty second window
            ' (d, d] and does no harm.
            Fechas.Sort()
            ' Reads the Estado attribute of the FechaInicial detail in the CREACION header. If
            ' that detail is missing, SelectSingleNode returns Nothing, the attribute access
            ' throws, and nothing is replayed.
            FechaIniActual = CDate(roResp.DocumentElement.SelectSingleNode("//RESPUESTA/Diario/PrstmsEnc[@REFERENCIA='CREACION']/Detalle[@NombreCuenta='FechaInicial']").Attributes.GetNamedItem("Estado").Value)

            'Del preiro diario del pago anterior se sumo el saldo del pago anterior 
            'de ahi en adalante se suma a los saldos de los diarios de cada fecha 
            'recordando que cuando se llegua a un diario diferente de APLPagoAnterior se tiere calcular de nuevo 
            'al final estamos sobre el diario dedel pago a la fecha

            RevActual = FechaIniActual.AddDays(-1)
            ' Each pass covers the half-open interval (RevActual, sFecha], so a journal lands in
            ' at most one window. Starting one day before the loan start lets a journal dated on
            ' the start day fall into the first window. Journals dated after the largest entry in
            ' Fechas are never visited.
            For Each sFecha In Fechas
                ' translate removes '-', '/', 'T' and ':', so a stored FechaEfectiva such as
                ' yyyy-MM-ddTHH:mm:ss becomes the same fourteen digits as
                ' ToString("yyyyMMddHHmmss"). XPath 1.0 turns both sides of > and <= into numbers,
                ' so the test is a numeric comparison of two 14-digit values.
                For Each rNodo1 In roResp.DocumentElement.SelectNodes("//RESPUESTA/Diario[translate(@FechaEfectiva,'-/T:','') > '" & RevActual.ToString("yyyyMMddHHmmss") & "' and translate(@FechaEfectiva,'-/T:','') <= '" & sFecha.ToString("yyyyMMddHHmmss") & "' ]")
                    ' A journal is added straight to the balances only while no journal with an
                    ' APLPagoAnterior attribute has been met. The attribute must be present with a
                    ' value other than '0', so a journal with APLPagoAnterior='0' is still summed.
                    ' From the first flagged journal on, bnPrimeraVuelta keeps every later
                    ' journal, flagged or not, on the simPago branch.
                    If Not ((rNodo1.Attributes.GetNamedItem("APLPagoAnterior") IsNot Nothing AndAlso rNodo1.Attributes.GetNamedItem("APLPagoAnterior").Value <> "0") OrElse bnPrimeraVuelta) Then
                        'se agregan los valores al saldo del prestamo

                        For Each rEnc In rNodo1.SelectNodes("PrstmsEnc")
                            ' Covers each PrstmsEnc header of the journal. Account names are
                            ' matched without regard to case by uppercasing NombreCuenta through
                            ' translate, and only the first matching Detalle in a header is used.
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='FECHAULTIMOPAGO']") IsNot Nothing Then
                                ' FechaUltimoPago is overwritten rather than summed, so the last
                                ' header that carries it, in window and document order, wins.
                                PRSTMSSALDOS.FechaUltimoPago = CDate(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='FECHAULTIMOPAGO']").Attributes.GetNamedItem("Estado").Value)
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='APAGADO']") IsNot Nothing Then
                                ' Each balance gains Debito minus Credito. For example, Debito 150
                                ' with Credito 40 adds 110, and Debito 0 with Credito 40 subtracts
                                ' 40. Both attributes must be present and numeric; if either is
                                ' missing or bad, the exception aborts the whole replay.
                                PRSTMSSALDOS.APAGADO += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='APAGADO']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='APAGADO']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='AVPAGADO']") IsNot Nothing Then

                                ' The sums build on whatever PRSTMSSALDOS held before the call;
                                ' nothing in this method resets these fields first.
                                PRSTMSSALDOS.AVPAGADO += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='AVPAGADO']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='AVPAGADO']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='CAPITALVENCIDO']") IsNot Nothing Then
                                PRSTMSSALDOS.CapitalVencido += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='CAPITALVENCIDO']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='CAPITALVENCIDO']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='CCAUSADAS']") IsNot Nothing Then
                                PRSTMSSALDOS.Ccausadas += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='CCAUSADAS']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='CCAUSADAS']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='CPAGADAS']") IsNot Nothing Then
                                PRSTMSSALDOS.Cpagadas += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='CPAGADAS']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='CPAGADAS']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='CPAGADASF']") IsNot Nothing Then
                                PRSTMSSALDOS.CPagadasF += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='CPAGADASF']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='CPAGADASF']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='CVENCIDAS']") IsNot Nothing Then
                                PRSTMSSALDOS.Cvencidas += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='CVENCIDAS']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='CVENCIDAS']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='IMTOTAL']") IsNot Nothing Then

                                ' IMTOTAL follows the same debit-minus-credit rule as the other
                                ' accounts; its detail is located again for each attribute read.
                                PRSTMSSALDOS.IMTOTAL += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='IMTOTAL']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='IMTOTAL']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='INTERESESCAPITAL']") IsNot Nothing Then
                                PRSTMSSALDOS.InteresesCapital += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='INTERESESCAPITAL']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='INTERESESCAPITAL']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='IPAGADO']") IsNot Nothing Then
                                PRSTMSSALDOS.IPAGADO += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='IPAGADO']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='IPAGADO']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='ISTOTAL']") IsNot Nothing Then
                                PRSTMSSALDOS.ISTOTAL += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='ISTOTAL']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='ISTOTAL']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='KPAGADO']") IsNot Nothing Then

                                PRSTMSSALDOS.KPAGADO += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='KPAGADO']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='KPAGADO']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SALDOAFAVOR']") IsNot Nothing Then

                                PRSTMSSALDOS.SaldoAFavor += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SALDOAFAVOR']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SALDOAFAVOR']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SALDOCAPITAL']") IsNot Nothing Then

                                ' SaldoCapital gets the same signed sum. A journal whose credits
                                ' exceed its debits lowers the balance, and the result may go
                                ' below zero without any check here.
                                PRSTMSSALDOS.SaldoCapital += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SALDOCAPITAL']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SALDOCAPITAL']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SALDOEFECTIVO']") IsNot Nothing Then

                                PRSTMSSALDOS.SaldoEfectivo += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SALDOEFECTIVO']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SALDOEFECTIVO']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SALDOTITULOS']") IsNot Nothing Then

                                PRSTMSSALDOS.SaldoTitulos += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SALDOTITULOS']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SALDOTITULOS']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SCAA']") IsNot Nothing Then

                                PRSTMSSALDOS.SCAA += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SCAA']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SCAA']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SCAAV']") IsNot Nothing Then

                                PRSTMSSALDOS.SCAAV += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SCAAV']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SCAAV']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SCACTUAL']") IsNot Nothing Then

                                PRSTMSSALDOS.SCActual += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SCACTUAL']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SCACTUAL']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SCAI']") IsNot Nothing Then

                                PRSTMSSALDOS.SCAI += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SCAI']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SCAI']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SCAK']") IsNot Nothing Then

                                PRSTMSSALDOS.SCAK += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SCAK']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SCAK']").Attributes.GetNamedItem("Credito").Value))
                            End If

                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SCAS']") IsNot Nothing Then

                                PRSTMSSALDOS.SCAS += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SCAS']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SCAS']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SKFONDEADOR']") IsNot Nothing Then

                                PRSTMSSALDOS.SKFondeador += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SKFONDEADOR']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SKFONDEADOR']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SPAGADO']") IsNot Nothing Then

                                PRSTMSSALDOS.SPAGADO += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SPAGADO']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='SPAGADO']").Attributes.GetNamedItem("Credito").Value))
                            End If
                            If rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='USURA']") IsNot Nothing Then

                                ' USURA is the last account tested. A Detalle whose name matches
                                ' none of the accounts above is skipped without error.
                                PRSTMSSALDOS.USURA += CDbl(rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='USURA']").Attributes.GetNamedItem("Debito").Value) - CDbl((rEnc.SelectSingleNode("Detalle[translate(@NombreCuenta,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='USURA']").Attributes.GetNamedItem("Credito").Value))
                            End If
                        Next
                    Else
                        ' Set before the parameter lookup, so even the first flagged journal and
                        ' every journal after it, flagged or not, go through this branch.
                        bnPrimeraVuelta = True
                        ' Es el diario sigueinte al vuelto a calcular

                        sConsultaParamD = oFechas.prestamo_getParamDiario(rNodo1.Attributes.GetNamedItem("IdDiario").Value, SqlCmd, trnID, msgError)
                        ' simPago receives an empty first argument, this journal's parameter query
                        ' and its IdDiario parsed as Long, and runs on the same SqlCmd and trnID.
                        ' Its writes therefore commit or roll back together with everything else
                        ' here. A non-numeric IdDiario makes CLng throw.
                        simPago("", sConsultaParamD, CLng(rNodo1.Attributes.GetNamedItem("IdDiario").Value), SqlCmd, trnID)
                    End If
                Next
                ' Moves the window's lower bound up to this end date, so the next window starts
                ' just after it and no journal is visited twice.
                RevActual = sFecha
            Next

            'commit
            If goPRSTMSCmd Is Nothing Then
                ' Commits only a transaction this method opened; with goPRSTMSCmd the commit
                ' belongs to the caller.
                SqlCmd.Transaction.Commit()
                ' Releases the connection at once after the commit; the Finally block below closes
                ' it again.
                oSQL.closeConnection()
            End If
        Catch ex As Exception
            ' Rolls back only a transaction this method owns. The exception is not rethrown or
            ' logged, so the caller gets no failure signal. With a shared command, the caller's
            ' transaction is left as it was, including any simPago writes made before the failure.
            If goPRSTMSCmd Is Nothing Then
                SqlCmd.Transaction.Rollback()
                oSQL.closeConnection()
            End If
        Finally
            ' Runs on every path: normal end, the early exit when no transaction could be made,
            ' and after a caught exception. It closes oSQL's connection even when the caller's
            ' command was used for the work.
            oSQL.closeConnection()
        End Try


    End Function

#End Region

End Class
