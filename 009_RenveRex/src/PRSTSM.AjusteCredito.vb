' Applies a credit adjustment to a loan. Each TRX concept in the input XML moves a loan balance or
' term field by its signed amount and is logged in an ADetalle, and some concepts also go through
' ajusteConceptos into a history document. AjusteCredito reads the ledger identifiers from xDiario
' and walks the concepts. It then folds SCA-type adjustments into SCActual, hands the accumulated
' history to procesar and updates the related Katios transactions. For CPAGADAS it calls
' addDetalleCpagadasAjuste, which compares the new paid-installment count with later installment
' headers. Both routines share PRSTMSSALDOS, oDetalle and the loan identifiers, and the data calls
' shown all receive the same oCmdEjecutar.
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports System.Xml
Imports PrisaDex
Imports ElraZo
Imports System.Math
Imports wnvhtmltopdf
Imports wnvpdfmerge

Partial Public Class PRSTSM

    ''' <summary>
    ''' Returns a RESPUESTA document: ERROR 0 plus the totalized installments on success, 10006 for
    ''' a concept without NombreCuenta or a non-zero lError, and 10003 for any exception. lError is
    ''' ByRef and is set by procesar and updEstadoTRX.
    ''' </summary>
    Public Function AjusteCredito(ByVal dFecha As Date, ByVal sMemo As String, ByVal sTipo As String, ByVal xConceptos As XmlDocument, ByVal xPrestamo As XmlDocument, ByVal xDiario As XmlDocument, ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long) As XmlDocument

        Dim IdContablePRST As String
        Dim gsMonedaLocal As String
        Dim IdContable As String
        Dim IdDiario As Long

        Dim sMoneda As String
        Dim sNombreCuenta As String
        Dim valorCorrientesI As Double
        Dim sNaturaleza As String
        Dim valor As Double
        Dim total As Double
        Dim totalPagado As Double
        Dim valorTotalAjustesSCA As Double

        Dim gsModulo As String
        Dim gsOperacion As String

        Dim oResp As XmlDocument
        Dim xHistoria As String
        Dim xTempHistoria As XmlDocument
        Dim totalTrx As Decimal

        Dim vControl As String = ""
        Dim sValorNuevo As String = ""
        Dim sValorAnterior As String = ""

        Dim loRNAKatios As FRNKatios
        Dim xRta As XmlDocument
        Dim xAux As XmlDocument

        Dim logAuditoria As Boolean = True

        Dim oConcepto As XmlNode

        Dim oGlobales As Globales = Globales.GetInstance

        Trace.we7Trace.GetInstance.escribir(0, "Ajuste de Crédito", "Entro")
        Try

            ' Module and operation codes are passed unchanged to addEValor and procesar.
            gsModulo = "1"
            gsOperacion = "5016"

            xAux = New XmlDocument
            total = 0
            valorTotalAjustesSCA = 0

            ' The Katios rules object is shared by addDetalleCpagadasAjuste, updEstadoTRX and
            ' totalizarCuotas during this call.
            loRNAKatios = New FRNKatios(gsIdKatios)

            xTempHistoria = New XmlDocument
            totalTrx = 0
            ' This history starts as an empty CONCEPTOS root. ajusteConceptos writes into it for
            ' the concepts routed there, and its OuterXml is later handed to procesar.
            xTempHistoria.LoadXml("<CONCEPTOS/>")

            ' The InnerText is converted implicitly to Long. A missing DIARIO, CODCTIVO or CTIVO
            ' node raises an exception, which the Catch turns into a 10003 response.
            IdDiario = xDiario.SelectSingleNode("/RESPUESTA/DIARIO").InnerText

            IdContablePRST = xDiario.SelectSingleNode("/RESPUESTA/CODCTIVO").InnerText
            gsMonedaLocal = xDiario.SelectSingleNode("/RESPUESTA/CTIVO").InnerText

            ' A new ADetalle is created on each call, so only this call's rows go into it.
            oDetalle = New ADetalle ' para actualizar el swtLog
            For Each oConcepto In xConceptos.SelectNodes("/TRXS/TRX")

                ' The attribute text is compared with 0 through implicit numeric conversion, so a
                ' non-numeric DB or CR value raises an exception and ends in the 10003 path.
                If oConcepto.Attributes.GetNamedItem("DB") IsNot Nothing AndAlso oConcepto.Attributes.GetNamedItem("DB").Value <> 0 Then
                    sNaturaleza = "DB"
                    valorCorrientesI = oConcepto.Attributes.GetNamedItem("DB").Value
                    If valorCorrientesI <> 0 Then
                        valor = valorCorrientesI
                    End If
                End If

                ' When both DB and CR are non-zero, this block runs second and wins. For example,
                ' DB 150 with CR 80 gives sNaturaleza CR and valor -80.
                If oConcepto.Attributes.GetNamedItem("CR") IsNot Nothing AndAlso oConcepto.Attributes.GetNamedItem("CR").Value <> 0 Then
                    sNaturaleza = "CR"
                    valorCorrientesI = oConcepto.Attributes.GetNamedItem("CR").Value
                    If valorCorrientesI <> 0 Then
                        valor = valorCorrientesI * -1
                    End If
                End If
                If IsNumeric(valor) Then
                    ' totalTrx sums absolute amounts across all concepts. For example, DB 150 and
                    ' CR 80 add up to 230, which addEValor receives as the transaction total.
                    totalTrx += Abs(valor)
                End If

                ' A missing DB or CR attribute counts as zero here.
                If (oConcepto.Attributes.GetNamedItem("DB") Is Nothing OrElse oConcepto.Attributes.GetNamedItem("DB").Value = 0) And (oConcepto.Attributes.GetNamedItem("CR") Is Nothing OrElse oConcepto.Attributes.GetNamedItem("CR").Value = 0) Then
                    ' This reset keeps a concept with neither amount from reusing the previous
                    ' concept's valor.
                    valor = 0
                End If
                ' total is the unsigned amount written to the detail rows, while valor keeps the
                ' sign applied to the balances: CR 80 gives valor -80 and total 80.
                If valor < 0 Then
                    total = valor * -1
                Else
                    total = valor
                End If

                If Not oConcepto.Attributes("NombreCuenta") Is Nothing Then
                    Trace.we7Trace.GetInstance.escribir(1, "Ajuste de Crédito", "Entro a concepto: " & _
                        oConcepto.Attributes("NombreCuenta").Value.Trim.ToUpper & ", con valor:" & valor)
                    ' The name is matched after trimming and upper-casing, so matching ignores
                    ' case. The addValor calls still record the attribute's original text.
                    Select Case oConcepto.Attributes("NombreCuenta").Value.Trim.ToUpper
                        Case "SALDOCAPITAL"
                            PRSTMSSALDOS.SaldoCapital += valor
                            ' Balance movements are logged as DB/CR rows with NDoc/TDoc, whereas
                            ' the ACTUALIZACION rows below use gsNDoc/gsTDoc.
                            oDetalle.addValor(oConcepto.Attributes("NombreCuenta").Value, sNaturaleza, CStr(total), "0", CStr(total), IdPrestamo, NDoc, TDoc, "0", "")
                        Case "SALDODESEMBOLSADO"
                            SaldoDesembolsado += valor
                            oDetalle.addValor(oConcepto.Attributes("NombreCuenta").Value, sNaturaleza, CStr(total), "0", CStr(total), IdPrestamo, NDoc, TDoc, "0", "")
                        Case "IPAGADO"
                            ' IPAGADO, KPAGADO, SCAK, IMTOTAL, SCAI and unlisted names also go
                            ' through ajusteConceptos, which feeds xTempHistoria. The other named
                            ' balances only change PRSTMSSALDOS and the log.
                            ajusteConceptos(oCmdEjecutar, oConcepto.Attributes("NombreCuenta").Value.Trim.ToUpper, valor, xTempHistoria)
                            PRSTMSSALDOS.IPAGADO += valor
                            oDetalle.addValor(oConcepto.Attributes("NombreCuenta").Value, sNaturaleza, CStr(total), "0", CStr(total), IdPrestamo, NDoc, TDoc, "0", "")
                        Case "KPAGADO"
                            ajusteConceptos(oCmdEjecutar, oConcepto.Attributes("NombreCuenta").Value.Trim.ToUpper, valor, xTempHistoria)
                            PRSTMSSALDOS.KPAGADO += valor
                            oDetalle.addValor(oConcepto.Attributes("NombreCuenta").Value, sNaturaleza, CStr(total), "0", CStr(total), IdPrestamo, NDoc, TDoc, "0", "")
                        Case "CCAUSADAS"
                            PRSTMSSALDOS.Ccausadas += valor
                            oDetalle.addValor(oConcepto.Attributes("NombreCuenta").Value, sNaturaleza, CStr(total), "0", CStr(total), IdPrestamo, NDoc, TDoc, "0", "")
                        Case "CPAGADASF"
                            PRSTMSSALDOS.CPagadasF += valor
                            oDetalle.addValor(oConcepto.Attributes("NombreCuenta").Value, sNaturaleza, CStr(total), "0", CStr(total), IdPrestamo, NDoc, TDoc, "0", "")
                        Case "SALDOAFAVOR"
                            PRSTMSSALDOS.SaldoAFavor += valor
                            oDetalle.addValor(oConcepto.Attributes("NombreCuenta").Value, sNaturaleza, CStr(total), "0", CStr(total), IdPrestamo, NDoc, TDoc, "0", "")
                        Case "SKFONDEADOR"
                            PRSTMSSALDOS.SKFondeador += valor
                            oDetalle.addValor(oConcepto.Attributes("NombreCuenta").Value, sNaturaleza, CStr(total), "0", CStr(total), IdPrestamo, NDoc, TDoc, "0", "")
                        Case "SALDOTITULOS"
                            PRSTMSSALDOS.SaldoTitulos += valor
                            oDetalle.addValor(oConcepto.Attributes("NombreCuenta").Value, sNaturaleza, CStr(total), "0", CStr(total), IdPrestamo, NDoc, TDoc, "0", "")
                        Case "SCAK"
                            ajusteConceptos(oCmdEjecutar, oConcepto.Attributes("NombreCuenta").Value.Trim.ToUpper, valor, xTempHistoria)
                            PRSTMSSALDOS.SCAK += valor
                            oDetalle.addValor(oConcepto.Attributes("NombreCuenta").Value, sNaturaleza, CStr(total), "0", CStr(total), IdPrestamo, NDoc, TDoc, "0", "")
                            ' SCAK and SCAI amounts are collected so that SCActual can be moved
                            ' once after the loop.
                            valorTotalAjustesSCA += valor
                        Case "IMTOTAL"
                            ajusteConceptos(oCmdEjecutar, oConcepto.Attributes("NombreCuenta").Value.Trim.ToUpper, valor, xTempHistoria)
                            PRSTMSSALDOS.IMTOTAL += valor
                            oDetalle.addValor(oConcepto.Attributes("NombreCuenta").Value, sNaturaleza, CStr(total), "0", CStr(total), IdPrestamo, NDoc, TDoc, "0", "")
                        Case "SCAI"
                            ajusteConceptos(oCmdEjecutar, oConcepto.Attributes("NombreCuenta").Value.Trim.ToUpper, valor, xTempHistoria)
                            PRSTMSSALDOS.SCAI += valor
                            oDetalle.addValor(oConcepto.Attributes("NombreCuenta").Value, sNaturaleza, CStr(total), "0", CStr(total), IdPrestamo, NDoc, TDoc, "0", "")
                            valorTotalAjustesSCA += valor
                        Case "CPAGADAS"
                            PRSTMSSALDOS.Cpagadas += valor
                            oDetalle.addValor(oConcepto.Attributes("NombreCuenta").Value, sNaturaleza, CStr(total), "0", CStr(total), IdPrestamo, NDoc, TDoc, "0", "")
                            ' This must run after Cpagadas has been updated above, because
                            ' addDetalleCpagadasAjuste compares installment headers against the
                            ' new paid count.
                            addDetalleCpagadasAjuste(oDetalle, loRNAKatios, oCmdEjecutar)
                        Case "VALORCUOTACORRIENTE"
                            ' Term fields are changed in place. The previous and new values are
                            ' stored as strings through implicit conversion.
                            sValorAnterior = ValorCuotaCorriente
                            ValorCuotaCorriente += valor
                            sValorNuevo = ValorCuotaCorriente
                            sNaturaleza = "ACTUALIZACION"
                            ' Term fields log the new value (sValorNuevo) and the previous one (sValorAnterior)
                            ' under ACTUALIZACION instead of a DB/CR movement. For example, Plazo
                            ' 24 with valor 6 logs 30 and 24.
                            oDetalle.addValor(oConcepto.Attributes("NombreCuenta").Value, sNaturaleza, sValorNuevo, sValorAnterior, CStr(total), IdPrestamo, gsNDoc, gsTDoc, "0", "")
                        Case "VALORCUOTATOTAL"
                            sValorAnterior = ValorCuotaTotal
                            ValorCuotaTotal += valor
                            sValorNuevo = ValorCuotaTotal
                            sNaturaleza = "ACTUALIZACION"
                            oDetalle.addValor(oConcepto.Attributes("NombreCuenta").Value, sNaturaleza, sValorNuevo, sValorAnterior, CStr(total), IdPrestamo, gsNDoc, gsTDoc, "0", "")
                        Case "INTERES"
                            sValorAnterior = Interes
                            Interes = Interes + valor
                            sValorNuevo = Interes
                            sNaturaleza = "ACTUALIZACION"
                            oDetalle.addValor(oConcepto.Attributes("NombreCuenta").Value, sNaturaleza, sValorNuevo, sValorAnterior, CStr(total), IdPrestamo, gsNDoc, gsTDoc, "0", "")
                        Case "PLAZO"
                            sValorAnterior = Plazo
                            Plazo += valor
                            sValorNuevo = Plazo
                            sNaturaleza = "ACTUALIZACION"
                            oDetalle.addValor(oConcepto.Attributes("NombreCuenta").Value, sNaturaleza, sValorNuevo, sValorAnterior, CStr(total), IdPrestamo, gsNDoc, gsTDoc, "0", "")
                        Case Else
                            ' Any name not listed above is handled only through ajusteConceptos
                            ' and the log, without changing a PRSTMSSALDOS field.
                            ajusteConceptos(oCmdEjecutar, oConcepto.Attributes("NombreCuenta").Value.Trim.ToUpper, valor, xTempHistoria)
                            oDetalle.addValor(oConcepto.Attributes("NombreCuenta").Value, sNaturaleza, CStr(total), "0", CStr(total), IdPrestamo, NDoc, TDoc, "0", "")
                            'Para Saldo AFavor, en el JOB, para que haya coherencia al momento
                            'de ajustar en la cuota corriente, dado que el SCAK e IMTotal ya liquidaron ese valor
                            'se mira como item critico/corriente
                            If oConcepto.Attributes("NombreCuenta").Value.Trim.ToUpper.Contains("SCA") Then
                                ' Any other name containing SCA also counts toward SCActual, just
                                ' like SCAK and SCAI.
                                valorTotalAjustesSCA += valor
                            End If

                    End Select
                Else

                    ' The loop stops at the first concept without NombreCuenta. Changes already
                    ' applied to the balances, the log and ajusteConceptos stay in place, and
                    ' procesar is not called.
                    Trace.we7Trace.GetInstance.escribir(0, "Ajuste de Crédito", "No encontro Atributo: NombreCuenta")

                    xAux.LoadXml("<RESPUESTA>" & _
                            "<ERROR>10006</ERROR>" & _
                            "<DESCRIPCION>Error en estrucutra de Info. No encontro Atributo: NombreCuenta</DESCRIPCION>" & _
                            "</RESPUESTA>")
                    Return xAux
                End If

            Next

            ' xHistoria starts as Nothing, which VB concatenates as an empty string. The history
            ' is built from oDetalle as it stands after the loop, before the addEValor and
            ' SCActual entries are added.
            xHistoria = xHistoria & "<DIARIO IdDiario=""" & IdDiario & """>"
            xHistoria = xHistoria & "<TIPOTRX MOTOR='PRESTAMOS'>"
            xHistoria = xHistoria & oDetalle.getXMLEncabezadoContabilidad.DocumentElement.InnerXml
            xHistoria = xHistoria & "</TIPOTRX>"
            xHistoria = xHistoria & "</DIARIO>"
            oResp = New XmlDocument
            oResp.LoadXml(xHistoria)

            ' This is the header entry for the whole transaction, carrying totalTrx and the
            ' updated paid-installment count.
            oDetalle.addEValor(gsModulo, gsOperacion, CStr(totalTrx), Decimal.Zero, PRSTMSSALDOS.Cpagadas, sMemo, IdDiario, IdPrestamo, IdContablePRST, gsMonedaLocal)

            'verificando cuales son las que hay que ajustar en los campos del swtLog del Prestamo
            If valorTotalAjustesSCA <> 0 Then
                ' For example, SCAK CR 200 and SCAI DB 50 give a net -150, so an SCActual of 1000
                ' becomes 850, logged as new 850 and previous 1000. CStr(total) here carries the
                ' amount of the last concept in the loop.
                sValorAnterior = PRSTMSSALDOS.SCActual
                PRSTMSSALDOS.SCActual += valorTotalAjustesSCA
                sValorNuevo = PRSTMSSALDOS.SCActual
                sNaturaleza = "ACTUALIZACION"
                oDetalle.addValor("SCActual", sNaturaleza, sValorNuevo, sValorAnterior, CStr(total), IdPrestamo, gsNDoc, gsTDoc, "0", "")
            End If
            'Procesando el crédito en el Katios
            procesar(gsOperacion, IdDiario, oCmdEjecutar, lError, True, True, xTempHistoria.OuterXml, "", Nothing, False)

            'Cambiando el estado de las trxs asociadas en el Katios
            loRNAKatios.updEstadoTRX(oCmdEjecutar, IdKatios, IdPrestamo, lError, "")

            ' updEstadoTRX runs whatever lError procesar left, so the final lError alone decides
            ' which response is built.
            If lError = 0 Then
                Trace.we7Trace.GetInstance.escribir(0, "Ajuste de Crédito", "Salio OK")
                ' On success the installment totals produced from oResp are embedded next to ERROR
                ' 0.
                xAux.LoadXml("<RESPUESTA>" & _
                "<ERROR>0</ERROR>" & _
                totalizarCuotas(oResp, loRNAKatios).OuterXml & _
                "</RESPUESTA>")
            Else
                Trace.we7Trace.GetInstance.escribir(0, "Ajuste de Crédito", "Salio Error en la actualizacion del Prestamo")
                xAux.LoadXml("<RESPUESTA>" & _
                    "<ERROR>10006</ERROR>" & _
                    "<DESCRIPCION>Error Actualizando Prestamo</DESCRIPCION>" & _
                    "</RESPUESTA>")
            End If

            Return xAux

        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(0, "Ajuste de Crédito", "Error en la Excepcipcion:" & ex.Message)
            ' The code string concatenates lError with the message. For example, lError 0 gives
            ' text starting with 0.
            Return oGlobales.ArmarRtaError("10003", lError & ex.Message)
        End Try

    End Function

    '20170302: OJO!!!XXX muy diferente a addCuotas (....) OJO en la manera de hacer el detalle
    'Ese metodo de performance es para la Táctica_2 del Trueque, que aplica para el ajuste de crédito,
    'ya que el credito esta al dia y no se necesita consultar cuotas, lo que se debe es hacer un ajuste
    'al credito basado en las cuotas que se pagaron.
    Public Sub addDetalleCpagadasAjuste(ByRef oDetalle As ADetalle, ByVal loRNAKatios As FRNKatios, _
                                        ByVal oCmdEjecutar As SqlCommand)
        Dim sDebCre As String
        Dim x As XmlNode
        Dim xCuotas As XmlDocument = New XmlDocument 'resultado del select de las cuotas pagadas

        ' Any exception in this block is passed on to the caller.
        Try

            ' Fetches installment headers relative to the already adjusted paid count. Each header
            ' carries IdEncabezado, IdDiario and CUOTA.
            xCuotas = loRNAKatios.getCuotasPosterioresACuotaEsp(PRSTMSSALDOS.Cpagadas, IdPrestamo, oCmdEjecutar)

            For Each x In xCuotas.SelectNodes("/RESPUESTA/PRSTMSENC")
                ' Rows missing any of the three attributes, or with a non-numeric CUOTA, are
                ' skipped without a log entry.
                If Not x.Attributes("IdEncabezado") Is Nothing AndAlso _
                        Not x.Attributes("IdDiario") Is Nothing AndAlso _
                        Not x.Attributes("CUOTA") Is Nothing AndAlso _
                        IsNumeric(x.Attributes("CUOTA").Value) Then
                    ' The sign of Cpagadas minus CUOTA picks the nature. For example, Cpagadas 10
                    ' with CUOTA 7 gives DB 3, and with CUOTA 12 gives CR 2.
                    If PRSTMSSALDOS.Cpagadas - x.Attributes("CUOTA").Value > 0 Then
                        sDebCre = "DB"
                    Else
                        sDebCre = "CR"
                    End If
                    ' A header equal to the paid count gives a difference of 0 and produces no
                    ' row.
                    If PRSTMSSALDOS.Cpagadas - x.Attributes("CUOTA").Value <> 0 Then
                        ' Logs the absolute difference as a CPAGADASAJ row, referenced as
                        ' IdDiario-IdEncabezado of that header.
                        oDetalle.addValor("CPAGADASAJ", sDebCre, CStr(Abs(PRSTMSSALDOS.Cpagadas - x.Attributes("CUOTA").Value)), "0", CStr(Abs(PRSTMSSALDOS.Cpagadas - x.Attributes("CUOTA").Value)), IdPrestamo, NDoc, TDoc, "0", x.Attributes("IdDiario").Value & "-" & x.Attributes("IdEncabezado").Value)
                    End If
                End If
            Next
            'Actualizando el nuevo valor de la cuota corriente
            loRNAKatios.actualizarCuotasPagadasPost(PRSTMSSALDOS.Cpagadas, IdPrestamo, oCmdEjecutar)
        Catch ex As Exception
            ' A bare Throw keeps the original stack trace. Inside AjusteCredito, the outer Catch
            ' converts it into a 10003 response.
            Throw

        End Try

    End Sub

End Class
