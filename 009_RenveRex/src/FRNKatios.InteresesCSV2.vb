Imports System.Security.Cryptography
Imports System.Xml
Imports System.Data.SqlTypes
Imports System.Drawing.Text
Imports System.Media
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Management
Imports Trace

Partial Public Class FRNKatios

    ''' <summary>
    ''' Both FPG and REF attributes must be present, or the document is left untouched. The balances
    ''' dictionary is keyed "NOMBRE-SIGLA", and every later step splits on "-" to get the name
    ''' (index 0) and the sigla (index 1). The function always returns Nothing, so callers must read
    ''' the changes from xAmortizacion.
    ''' </summary>
    Private Function calcularInteresesCSV2(ByRef xAmortizacion As XmlDocument, xParametros As XmlDocument, iCuotaPagar As Integer, dFechaVencimiento As Date, oPrestamo As PRSTSM, Optional oCmdEjecutar As SqlCommand = Nothing)
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']") IsNot Nothing AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") IsNot Nothing Then
            ' The FPG text is converted to Date by VB's implicit conversion, so it must parse
            ' under the current culture or an InvalidCastException is raised.
            Dim dFechaFin As Date = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText
            Dim sRef As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
            Dim dFechaVencimientoCuotaAmortizacion As Date = Nothing
            Dim dFechaRealPago As Date = Nothing
            Dim bFechaVencimientoCuotaAmortizacion As Boolean = False
            Dim bCuotaEnMora = False
            Dim cuotasSeguros As New Decimal(oPrestamo.calcularCuotaE("SEGURO", False, -1, -1.0))
            Dim days360 As New PrisaDex.Days360
            Dim xParametrosProducto As New XmlDocument
            Dim dicSaldosCapiMora As New Dictionary(Of String, Decimal)
            ' A product document cached on the loan is preferred, which avoids the lookup through
            ' empresa_DProductosxFondo.
            If oPrestamo.XProductoO IsNot Nothing Then
                xParametrosProducto = oPrestamo.XProductoO
            Else
                xParametrosProducto = empresa_DProductosxFondo(oPrestamo.Producto)
            End If
            Dim xtemp As New XmlDocument
            Dim xnTemp As XmlNode = xParametrosProducto.SelectSingleNode("/RESPUESTA/row")
            ' The PagoCuota attribute of the first RESPUESTA/row holds an XML string of its own.
            ' It is parsed into xtemp so that its PGCUOTA/PCUOTA rules can be queried.
            xtemp.LoadXml(xnTemp.Attributes("PagoCuota").InnerText)
            Dim xDefProducto As XmlDocument
            ' Without a command, xDefProducto stays Nothing and the concept collection below is
            ' skipped. The dictionary then stays empty and every per-concept loop that follows
            ' does nothing, so no mora attribute is written.
            If oCmdEjecutar IsNot Nothing Then
                xDefProducto = get_VConceptosPrestamo(oPrestamo.IdPrestamo, oCmdEjecutar)
            End If
            If xDefProducto IsNot Nothing Then
                If xDefProducto.DocumentElement IsNot Nothing Then
                    ' When the loan has CONCEPTOSXFONDO rows, only those with a PCUOTA rule of the
                    ' same NOMBRE are considered. Otherwise every PCUOTA rule in the product
                    ' configuration is scanned directly.
                    If xDefProducto.DocumentElement.SelectNodes("CONCEPTOSXFONDO").Count > 0 Then
                        For Each xCons As XmlNode In xDefProducto.DocumentElement.SelectNodes("CONCEPTOSXFONDO")
                            If xtemp.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & xCons.Attributes("NOMBRE").Value & "']") IsNot Nothing Then
                                If xtemp.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & xCons.Attributes("NOMBRE").Value & "']").Attributes("REGLA") IsNot Nothing AndAlso xtemp.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & xCons.Attributes("NOMBRE").Value & "']").Attributes("METODOLOGIA") IsNot Nothing Then
                                    ' Only rules with REGLA exactly "MORA" and METODOLOGIA
                                    ' (trimmed) "APLICACIONDEREFERENCA" contribute a balance. Both
                                    ' attributes must exist, or the rule is skipped.
                                    If xtemp.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & xCons.Attributes("NOMBRE").Value & "']").Attributes("REGLA").Value = "MORA" And xtemp.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & xCons.Attributes("NOMBRE").Value & "']").Attributes("METODOLOGIA").Value.Trim = "APLICACIONDEREFERENCA" Then
                                        ' The CAPITAL concept takes its opening balance from the
                                        ' loan's SCAK saldo, and other concepts take theirs from
                                        ' the row's SC attribute. Dictionary.Add throws if two
                                        ' rows produce the same NOMBRE-SIGLA key.
                                        If xCons.Attributes("NOMBRE").Value.ToUpper.Trim = "CAPITAL" Then
                                            dicSaldosCapiMora.Add(xCons.Attributes("NOMBRE").Value & "-" & xCons.Attributes("SIGLA").Value, oPrestamo.PRSTMSSALDOS.SCAK)
                                        Else
                                            dicSaldosCapiMora.Add(xCons.Attributes("NOMBRE").Value & "-" & xCons.Attributes("SIGLA").Value, xCons.Attributes("SC").Value)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Else
                        For Each xCons As XmlNode In xtemp.SelectNodes("PGCUOTA/PCUOTA")
                            If xCons.Attributes("REGLA") IsNot Nothing AndAlso xCons.Attributes("METODOLOGIA") IsNot Nothing Then
                                If xCons.Attributes("REGLA").Value = "MORA" AndAlso xCons.Attributes("METODOLOGIA").Value = "APLICACIONDEREFERENCA" Then
                                    If xCons.Attributes("NOMBRE").Value.ToUpper.Trim = "CAPITAL" Then
                                        dicSaldosCapiMora.Add(xCons.Attributes("NOMBRE").Value & "-" & xCons.Attributes("SIGLA").Value, oPrestamo.PRSTMSSALDOS.SCAK)
                                    Else
                                        ' In the fallback path, non-capital concepts start at 0.
                                        ' The refresh step in the cuota loop treats 0 as "read
                                        ' from the cuota", so these balances are then filled from
                                        ' the cuota's own attribute.
                                        dicSaldosCapiMora.Add(xCons.Attributes("NOMBRE").Value & "-" & xCons.Attributes("SIGLA").Value, 0)
                                    End If
                                End If
                            End If
                        Next
                    End If

                End If
            End If


            ' This first lookup of the requested cuota ignores Estado. It serves only to clear
            ' mora when REF is TERCEROS and the cuota falls due in the same month as FPG.
            Dim xNodoCuotaAmortizacion As XmlNode = xAmortizacion.SelectSingleNode("PRESTAMO/AmortizacionAlDia/Cuota[@NoCuota='" & iCuotaPagar & "']")
            If xNodoCuotaAmortizacion IsNot Nothing Then
                If xNodoCuotaAmortizacion.Attributes("FechaVencimiento") IsNot Nothing Then
                    dFechaVencimientoCuotaAmortizacion = xNodoCuotaAmortizacion.Attributes("FechaVencimiento").InnerText
                    bFechaVencimientoCuotaAmortizacion = True
                End If
                If sRef.ToUpper.Trim = "TERCEROS" Then
                    ' Months are compared as yyyyMM integers, so the day of the month does not
                    ' matter. If the cuota has no FechaVencimiento, the default Date is compared
                    ' and no match occurs.
                    If CLng(Format(dFechaVencimientoCuotaAmortizacion, "yyyyMM")) = CLng(Format(dFechaFin, "yyyyMM")) Then
                        For Each llave As String In dicSaldosCapiMora.Keys
                            Dim sConceptoPivote As String = llave.Split("-")(1).ToUpper
                            ' CAPITAL maps to the fixed ValorMoraC/DiasMoraC attributes. Other
                            ' concepts map to ValorMora/DiasMora followed by the uppercased sigla,
                            ' and each attribute is cleared only if it already exists.
                            If llave.Split("-")(0).Trim.ToUpper = "CAPITAL" Then
                                If xNodoCuotaAmortizacion.Attributes("ValorMoraC") IsNot Nothing Then
                                    xNodoCuotaAmortizacion.Attributes("ValorMoraC").Value = 0
                                End If
                                If xNodoCuotaAmortizacion.Attributes("DiasMoraC") IsNot Nothing Then
                                    xNodoCuotaAmortizacion.Attributes("DiasMoraC").Value = 0
                                End If
                            Else
                                If xNodoCuotaAmortizacion.Attributes("ValorMora" & sConceptoPivote) IsNot Nothing Then
                                    xNodoCuotaAmortizacion.Attributes("ValorMora" & sConceptoPivote).Value = 0
                                End If
                                If xNodoCuotaAmortizacion.Attributes("DiasMora" & sConceptoPivote) IsNot Nothing Then
                                    xNodoCuotaAmortizacion.Attributes("DiasMora" & sConceptoPivote).Value = 0
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            ' The outer loop runs from 0 through the number of cuotas with Estado 3 or 5, which is
            ' one pass more than that count. Each pass handles cuota number iCuotaPagar, then
            ' increments it, so consecutive cuota numbers are visited regardless of which ones are
            ' in those states.
            For i As Integer = 0 To xAmortizacion.SelectNodes("PRESTAMO/AmortizacionAlDia/Cuota[(@Estado='3' or @Estado='5')]").Count
                Dim dicSaldos As New Dictionary(Of String, Decimal)

                ' Only a cuota with the current number and Estado 3 or 5 is processed. A pass
                ' whose number has another state writes nothing, but it still resets the balances
                ' below.
                For Each xNodoCuotaAmortizacion In xAmortizacion.SelectNodes("PRESTAMO/AmortizacionAlDia/Cuota[@NoCuota='" & iCuotaPagar & "' and (@Estado='3' or @Estado='5')]")
                    dicSaldos.Clear()
                    For Each llave As String In dicSaldosCapiMora.Keys
                        ' The concept name becomes the cuota attribute name by lowercasing it and
                        ' then uppercasing the first letter. For example, "CAPITAL" becomes
                        ' "Capital" and "SEGURO" becomes "Seguro". An empty name would make First
                        ' throw.
                        Dim sConceptoPivote As String = llave.Split("-")(0).ToLower.Trim
                        Dim sFirstc As Char = sConceptoPivote.First
                        sConceptoPivote = sFirstc.ToString.ToUpper & sConceptoPivote.Substring(1)
                        ' A balance of 0 is replaced by the cuota's attribute of that name, when
                        ' present. A nonzero balance, such as SCAK for capital on the first cuota,
                        ' is kept. The rebuilt values are copied back into dicSaldosCapiMora,
                        ' because the dictionary cannot be modified while its keys are being
                        ' enumerated.
                        If dicSaldosCapiMora(llave) = 0 AndAlso xNodoCuotaAmortizacion.Attributes(sConceptoPivote) IsNot Nothing Then
                            dicSaldos.Add(llave, CDec(xNodoCuotaAmortizacion.Attributes(sConceptoPivote).InnerText))
                        Else
                            dicSaldos.Add(llave, dicSaldosCapiMora(llave))
                        End If
                    Next
                    dicSaldosCapiMora.Clear()
                    For Each llave As String In dicSaldos.Keys
                        dicSaldosCapiMora.Add(llave, dicSaldos(llave))
                    Next
                    If xNodoCuotaAmortizacion.Attributes("FechaVencimiento") IsNot Nothing Then
                        dFechaVencimientoCuotaAmortizacion = xNodoCuotaAmortizacion.Attributes("FechaVencimiento").InnerText
                        bFechaVencimientoCuotaAmortizacion = True
                    End If
                    ' A cuota is in mora only if a due date was read and its due month is strictly
                    ' earlier than the FPG month. For instance, yyyyMM 202403 against 202404 is in
                    ' mora, while a cuota due anywhere in the FPG month is not.
                    bCuotaEnMora = bFechaVencimientoCuotaAmortizacion AndAlso CLng(Format(dFechaVencimientoCuotaAmortizacion, "yyyyMM")) < CLng(Format(dFechaFin, "yyyyMM"))
                    If sRef.ToUpper.Trim = "TERCEROS" Then
                        ' With REF TERCEROS, mora is computed only for cuotas found to be in mora.
                        ' Every other selected cuota has its mora attributes set to 0.
                        If bCuotaEnMora Then
                            Dim oNodos As XmlNodeList = xNodoCuotaAmortizacion.SelectNodes("ENCABEZADO/ENCABEZADODIARIO/TRX")
                            ' The real payment date defaults to the due date and is replaced only
                            ' if a qualifying transaction is found.
                            dFechaRealPago = dFechaVencimientoCuotaAmortizacion
                            If xNodoCuotaAmortizacion.SelectNodes("ENCABEZADO/ENCABEZADODIARIO/TRX").Count <> 0 Then
                                ' Transactions are scanned from last to first, and the first
                                ' qualifying one wins. A transaction qualifies if its REFERENCIA
                                ' is none of TERCEROS, CANTICIPADAS, GIRO ANTICIPADO or GIRO, does
                                ' not contain SALDOAFAVORA, and it has a FechaPago. Transactions
                                ' without REFERENCIA are skipped.
                                For k As Integer = xNodoCuotaAmortizacion.SelectNodes("ENCABEZADO/ENCABEZADODIARIO/TRX").Count - 1 To 0 Step -1
                                    If oNodos(k).Attributes("REFERENCIA") IsNot Nothing Then
                                        If oNodos(k).Attributes("REFERENCIA").InnerText.Trim <> "TERCEROS" And Not oNodos(k).Attributes("REFERENCIA").InnerText.Trim.Contains("SALDOAFAVORA") And oNodos(k).Attributes("REFERENCIA").InnerText.Trim <> "CANTICIPADAS" And oNodos(k).Attributes("REFERENCIA").InnerText.Trim <> "GIRO ANTICIPADO" And oNodos(k).Attributes("REFERENCIA").InnerText.Trim <> "GIRO" Then
                                            If oNodos(k).Attributes("FechaPago") IsNot Nothing Then
                                                dFechaRealPago = oNodos(k).Attributes("FechaPago").InnerText
                                                Exit For
                                            End If
                                        Else
                                            ' A TERCEROS transaction counts only when its
                                            ' FechaPago month is later than the cuota's due month.
                                            ' Transactions whose references contain SALDOAFAVORA
                                            ' or are CANTICIPADAS, GIRO ANTICIPADO or GIRO never
                                            ' count.
                                            If oNodos(k).Attributes("REFERENCIA").InnerText.Trim = "TERCEROS" Then
                                                If oNodos(k).Attributes("FechaPago") IsNot Nothing Then
                                                    If CLng(Format(CDate(oNodos(k).Attributes("FechaPago").InnerText), "yyyyMM")) > CLng(Format(dFechaVencimientoCuotaAmortizacion, "yyyyMM")) Then
                                                        dFechaRealPago = oNodos(k).Attributes("FechaPago").InnerText
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                            Dim ValorMora As Decimal = 0
                            Dim valorMora2 As Decimal = 0
                            For Each llave As String In dicSaldosCapiMora.Keys
                                ' The daily rate is Interes/100/30, multiplied by the balance and
                                ' by the days from the real payment date to FPG, then rounded to
                                ' whole units. For example, a balance of 1,000,000 at Interes 2
                                ' over 15 days gives 1,000,000 × 0.02/30 × 15 = 10,000.
                                ValorMora = Math.Round(dicSaldosCapiMora(llave) * (oPrestamo.Interes / 100 / 30) * DateDiff(DateInterval.Day, dFechaRealPago, dFechaFin), 0)
                                Dim pivoteconcepto As String = llave.Split("-")(1).ToUpper
                                If llave.Split("-")(0).Trim.ToUpper = "CAPITAL" Then
                                    If xNodoCuotaAmortizacion.Attributes("ValorMoraC") IsNot Nothing Then
                                        xNodoCuotaAmortizacion.Attributes("ValorMoraC").Value = ValorMora
                                    End If
                                    If xNodoCuotaAmortizacion.Attributes("DiasMoraC") IsNot Nothing Then
                                        ' The day count written here is the same DateDiff used for
                                        ' the amount, so DiasMora and ValorMora stay consistent.
                                        xNodoCuotaAmortizacion.Attributes("DiasMoraC").Value = DateDiff(DateInterval.Day, dFechaRealPago, dFechaFin)
                                    End If
                                Else
                                    If xNodoCuotaAmortizacion.Attributes("ValorMora" & pivoteconcepto) IsNot Nothing Then
                                        xNodoCuotaAmortizacion.Attributes("ValorMora" & pivoteconcepto).Value = ValorMora
                                    End If
                                    If xNodoCuotaAmortizacion.Attributes("DiasMora" & pivoteconcepto) IsNot Nothing Then
                                        xNodoCuotaAmortizacion.Attributes("DiasMora" & pivoteconcepto).Value = DateDiff(DateInterval.Day, dFechaRealPago, dFechaFin)
                                    End If
                                End If
                            Next
                        Else
                            For Each llave As String In dicSaldosCapiMora.Keys
                                Dim pivoteconcepto As String = llave.Split("-")(1).ToUpper
                                If llave.Split("-")(0).Trim.ToUpper = "CAPITAL" Then
                                    If xNodoCuotaAmortizacion.Attributes("ValorMoraC") IsNot Nothing Then
                                        xNodoCuotaAmortizacion.Attributes("ValorMoraC").Value = 0
                                    End If
                                    If xNodoCuotaAmortizacion.Attributes("DiasMoraC") IsNot Nothing Then
                                        xNodoCuotaAmortizacion.Attributes("DiasMoraC").Value = 0
                                    End If
                                Else
                                    If xNodoCuotaAmortizacion.Attributes("ValorMora" & pivoteconcepto) IsNot Nothing Then
                                        xNodoCuotaAmortizacion.Attributes("ValorMora" & pivoteconcepto).Value = 0
                                    End If
                                    If xNodoCuotaAmortizacion.Attributes("DiasMora" & pivoteconcepto) IsNot Nothing Then
                                        xNodoCuotaAmortizacion.Attributes("DiasMora" & pivoteconcepto).Value = 0
                                    End If
                                End If
                            Next
                        End If
                    Else
                        ' When REF is not TERCEROS, no month check is made. Every selected cuota
                        ' gets mora from its real payment date, found by the same backward
                        ' transaction scan, up to FPG.
                        Dim oNodos As XmlNodeList = xNodoCuotaAmortizacion.SelectNodes("ENCABEZADO/ENCABEZADODIARIO/TRX")
                        dFechaRealPago = dFechaVencimientoCuotaAmortizacion
                        If xNodoCuotaAmortizacion.SelectNodes("ENCABEZADO/ENCABEZADODIARIO/TRX").Count <> 0 Then
                            For k As Integer = xNodoCuotaAmortizacion.SelectNodes("ENCABEZADO/ENCABEZADODIARIO/TRX").Count - 1 To 0 Step -1
                                If oNodos(k).Attributes("REFERENCIA") IsNot Nothing Then
                                    If oNodos(k).Attributes("REFERENCIA").InnerText.Trim <> "TERCEROS" And Not oNodos(k).Attributes("REFERENCIA").InnerText.Trim.Contains("SALDOAFAVORA") And oNodos(k).Attributes("REFERENCIA").InnerText.Trim <> "CANTICIPADAS" And oNodos(k).Attributes("REFERENCIA").InnerText.Trim <> "GIRO ANTICIPADO" And oNodos(k).Attributes("REFERENCIA").InnerText.Trim <> "GIRO" Then
                                        If oNodos(k).Attributes("FechaPago") IsNot Nothing Then
                                            dFechaRealPago = oNodos(k).Attributes("FechaPago").InnerText
                                            Exit For
                                        End If
                                    Else
                                        If oNodos(k).Attributes("REFERENCIA").InnerText.Trim = "TERCEROS" Then
                                            If oNodos(k).Attributes("FechaPago") IsNot Nothing Then
                                                If CLng(Format(CDate(oNodos(k).Attributes("FechaPago").InnerText), "yyyyMM")) > CLng(Format(dFechaVencimientoCuotaAmortizacion, "yyyyMM")) Then
                                                    dFechaRealPago = oNodos(k).Attributes("FechaPago").InnerText
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        Dim ValorMora As Decimal = 0
                        Dim valorMora2 As Decimal = 0
                        For Each llave As String In dicSaldosCapiMora.Keys
                            ' This uses the same formula as the TERCEROS branch: balance ×
                            ' Interes/100/30 × days, rounded to 0 decimals.
                            ValorMora = Math.Round(dicSaldosCapiMora(llave) * (oPrestamo.Interes / 100 / 30) * DateDiff(DateInterval.Day, dFechaRealPago, dFechaFin), 0)
                            Dim pivoteconcepto As String = llave.Split("-")(1).ToUpper
                            If llave.Split("-")(0).Trim.ToUpper = "CAPITAL" Then
                                If xNodoCuotaAmortizacion.Attributes("ValorMoraC") IsNot Nothing Then
                                    xNodoCuotaAmortizacion.Attributes("ValorMoraC").Value = ValorMora
                                End If
                                If xNodoCuotaAmortizacion.Attributes("DiasMoraC") IsNot Nothing Then
                                    xNodoCuotaAmortizacion.Attributes("DiasMoraC").Value = DateDiff(DateInterval.Day, dFechaRealPago, dFechaFin)
                                End If
                            Else
                                If xNodoCuotaAmortizacion.Attributes("ValorMora" & pivoteconcepto) IsNot Nothing Then
                                    xNodoCuotaAmortizacion.Attributes("ValorMora" & pivoteconcepto).Value = ValorMora
                                End If
                                If xNodoCuotaAmortizacion.Attributes("DiasMora" & pivoteconcepto) IsNot Nothing Then
                                    xNodoCuotaAmortizacion.Attributes("DiasMora" & pivoteconcepto).Value = DateDiff(DateInterval.Day, dFechaRealPago, dFechaFin)
                                End If
                            End If
                        Next
                    End If

                Next
                ' After each pass, all balances are reset to 0 while the keys are kept. The next
                ' cuota therefore reads every concept balance, capital included, from its own
                ' attributes, so SCAK and SC are used only for the first processed cuota.
                dicSaldos.Clear()
                For Each llave As String In dicSaldosCapiMora.Keys
                    dicSaldos.Add(llave, 0)
                Next
                dicSaldosCapiMora.Clear()
                For Each llave As String In dicSaldos.Keys
                    dicSaldosCapiMora.Add(llave, dicSaldos(llave))
                Next
                iCuotaPagar += 1
            Next
            ' The balances are rebuilt with keys whose name part is exactly "CAPITAL"
            ' (case-sensitive) set to 0, while other keys keep their values. The dictionary is
            ' local, so this has no effect outside the function.
            Dim dicSaldosCapiMora2 As New Dictionary(Of String, Decimal)
            For Each llave As String In dicSaldosCapiMora.Keys
                If llave.Split("-")(0) = "CAPITAL" Then
                    dicSaldosCapiMora2.Add(llave, 0)
                Else
                    dicSaldosCapiMora2.Add(llave, dicSaldosCapiMora(llave))
                End If
            Next
            dicSaldosCapiMora.Clear()
            For Each llave As String In dicSaldosCapiMora2.Keys
                dicSaldosCapiMora.Add(llave, dicSaldosCapiMora2(llave))
            Next
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' This applies the concepts marked AFTER='1' in the product's PagoCuota, and only GAC is
    ''' handled here. Errors are traced and then rethrown, so the caller is told that the
    ''' calculation failed.
    ''' </summary>
    Public Sub calcularConceptosDinamicos(ByRef xAmortizacion As XmlDocument, xParametros As XmlDocument, oPrestamo As PRSTSM)
        Try
            we7Trace.GetInstance.escribir(1, "calcularConceptosDinamicos ", "calcularConceptosDinamicos Entro")
            Dim xParametrosProducto As New XmlDocument
            Dim xPago As New XmlDocument
            Dim tipo_concepto As String = ""
            ' The product configuration is resolved the same way as in calcularInteresesCSV2: the
            ' cached document on the loan first, then the lookup by product.
            If oPrestamo.XProductoO IsNot Nothing Then
                xParametrosProducto = oPrestamo.XProductoO
            Else
                xParametrosProducto = empresa_DProductosxFondo(oPrestamo.Producto)
            End If
            Dim xnTemp As XmlNode = xParametrosProducto.SelectSingleNode("/RESPUESTA/row")
            ' The PagoCuota attribute contains an XML string. Its PCUOTA rules are loaded into
            ' their own document for querying.
            xPago.LoadXml(xnTemp.Attributes("PagoCuota").InnerText)
            For Each xConcepto As XmlNode In xPago.SelectNodes("/PGCUOTA/PCUOTA[@AFTER='1']")
                ' The name is uppercased and trimmed, so " gac" also selects the GAC handler.
                ' Other names in the AFTER='1' set are ignored.
                Dim tmpCodigo As String = xConcepto.Attributes("NOMBRE").Value.ToUpper.Trim
                If tmpCodigo = "GAC" Then
                    we7Trace.GetInstance.escribir(1, "calcularConceptosDinamicos ", "Encontro configurado GAC")
                    ' The matched PCUOTA node is passed along, so calcularGAC receives that
                    ' concept's configuration together with the amortization document it may
                    ' modify.
                    calcularGAC(xAmortizacion, xParametros, oPrestamo, xConcepto)
                End If
            Next
            we7Trace.GetInstance.escribir(1, "calcularConceptosDinamicos ", "calcularConceptosDinamicos Salio")
        Catch ex As Exception
            we7Trace.GetInstance.escribir(1, "calcularConceptosDinamicos ", "calcularConceptosDinamicos Error Exception: " & ex.Message)
            ' Throw without an argument rethrows the same exception and keeps its original stack
            ' trace.
            Throw
        End Try

    End Sub

End Class
