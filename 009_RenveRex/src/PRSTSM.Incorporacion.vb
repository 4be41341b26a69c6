' Works out how a credit's incorporation into the pagaduria is scheduled. It reads the product's
' pagaduria settings (from gxDias when set, otherwise fetched by Producto) and the pagaduria's own
' DIncorporacionLibranza days. It then applies the first Incorporacion rule (Metodo and Valor)
' embedded in that settings row. Depending on whether Valor is @DIASPAGADURIA, @DIASACORTE or a
' plain number, it derives a day count and a start date from the cutoff day (Corte) and the
' disbursement date. Results land in the shared DiasIncorporacion, MetodoIncorporacion and,
' conditionally, FechaInicial, so FechaDesembolso, FechaCreacion and Producto must be set before
' the call.
Imports System.Xml.Serialization
Imports ElraZo

Partial Public Class PRSTSM

    Private Sub calcularIncorporacion()
        Dim lsCorte As String
        Dim lsMetodo As String
        Dim lsValorMetodo As String
        Dim loFuncionesLorrinix As New FRNLorrinix(gsIdLorrinix)
        Dim loXMLPagaduria As Xml.XmlDocument
        Dim lxDiasPagaduria As Xml.XmlDocument
        Dim lbDetectado As Boolean
        Dim ladFechaTemp As Date

        Dim lxIncorporacion As Xml.XmlDocument
        Dim lnDias As Integer
        Dim lsFechaCorte As String

        Dim lnDiasPagaduria As Integer
        Dim lsFechaPagaduria As String = ""

        Dim lDatosPagaduriaXml As New Xml.XmlDocument

        ' An XML string already held in gxDias takes priority, and the product settings are then
        ' never fetched.
        If gxDias <> "" Then
            lDatosPagaduriaXml.LoadXml(gxDias)
        Else
            lDatosPagaduriaXml = loFuncionesLorrinix.empresa_DProductosxFondo(Producto)
        End If

        loXMLPagaduria = New Xml.XmlDocument
        lbDetectado = False
        lxDiasPagaduria = New Xml.XmlDocument


        loXMLPagaduria.LoadXml(loFuncionesLorrinix.empresa_Pagadurias(gsIdLorrinix, gsNDocPagaduria, PGCodigo, Producto).OuterXml)


        ' lbDetectado records whether the pagaduria record carries DIncorporacionLibranza. Only
        ' then do the @DIASPAGADURIA branches shift the start date; otherwise they use the
        ' disbursement date with zero days. CInt throws if the attribute is not numeric.
        If loXMLPagaduria.SelectSingleNode("/RESPUESTA/p") IsNot Nothing Then
            If loXMLPagaduria.SelectSingleNode("/RESPUESTA/p").Attributes("DIncorporacionLibranza") IsNot Nothing Then
                lnDiasPagaduria = CInt(loXMLPagaduria.SelectSingleNode("/RESPUESTA/p").Attributes("DIncorporacionLibranza").Value)
                lbDetectado = True
            End If
        End If

        loXMLPagaduria.LoadXml(loFuncionesLorrinix.empresa_Configuracionv2.OuterXml)
        lxIncorporacion = New Xml.XmlDocument

        ' An unset disbursement date (the Date default) falls back to the creation date, and to
        ' Now when the creation date is also unset; the year check catches that same unset
        ' creation date.
        If FechaDesembolso = #12:00:00 AM# Then
            If FechaCreacion = #12:00:00 AM# Then
                FechaDesembolso = Now
            Else
                FechaDesembolso = FechaCreacion
            End If

            If Year(FechaCreacion) = #1/1/0001#.Year Then
                FechaDesembolso = Now
            End If
        End If

        ' Corte and Incorporacion come from the first row only. Integer.Parse(lsCorte) below
        ' throws when Corte is absent or not numeric, so every cutoff-based branch needs it.
        If lDatosPagaduriaXml.SelectSingleNode("/RESPUESTA/row") IsNot Nothing Then
            If lDatosPagaduriaXml.SelectSingleNode("/RESPUESTA/row").Attributes("Corte") IsNot Nothing Then
                lsCorte = lDatosPagaduriaXml.SelectSingleNode("/RESPUESTA/row").Attributes("Corte").Value
            End If

            If lDatosPagaduriaXml.SelectSingleNode("/RESPUESTA/row").Attributes("Incorporacion") IsNot Nothing Then
                ' The attribute holds a whole XML fragment as text, parsed into its own document.
                lxIncorporacion.LoadXml(lDatosPagaduriaXml.SelectSingleNode("/RESPUESTA/row").Attributes("Incorporacion").Value)
                lsMetodo = Nothing
                lnDias = 0

                Dim i = lxIncorporacion.SelectSingleNode("/Incorporaciones/Incorporacion")
                ' Guards both a missing Incorporacion element and a missing Metodo; with either,
                ' no case runs and the day count stays 0.
                If If(i IsNot Nothing, i.Attributes("Metodo"), Nothing) IsNot Nothing Then
                    lsMetodo = i.Attributes("Metodo").Value
                End If

                If lsMetodo IsNot Nothing Then
                    ' ToUpper makes the method match case-insensitive; an unknown method leaves
                    ' the count at 0 and no start date.
                    Select Case lsMetodo.ToUpper
                        Case "DIAS EXACTOS"
                            lsValorMetodo = i.Attributes("Valor").Value
                            If lsValorMetodo = "@DIASPAGADURIA" Then

                                If lbDetectado = True Then
                                    ' This branch runs only when Corte is below the disbursement
                                    ' day, so the built date always exists in that month. Example:
                                    ' disbursed 2024-03-20 with Corte 15 anchors on 2024-03-15.
                                    If FechaDesembolso.Day > Integer.Parse(lsCorte) Then
                                        ladFechaTemp = CDate(Year(FechaDesembolso) & "/" & Month(FechaDesembolso) & "/" & lsCorte)
                                        ladFechaTemp = Format(ladFechaTemp, "yyyy/MM/dd HH:mm:ss")
                                    ElseIf FechaDesembolso.Day < Integer.Parse(lsCorte) Then
                                        ' Disbursed before the cutoff day: anchor on the cutoff in
                                        ' the previous month, clamped to that month's length.
                                        ' Example: 2024-03-10 with Corte 31 takes February 2024,
                                        ' min(31, 29) = 29, so 2024-02-01 plus 28 days gives
                                        ' 2024-02-29.
                                        ladFechaTemp = DateSerial(Year(FechaDesembolso), Month(FechaDesembolso), 1)
                                        ladFechaTemp = ladFechaTemp.AddMonths(-1)
                                        ladFechaTemp = Format(ladFechaTemp.AddDays(Math.Min(Integer.Parse(lsCorte), Date.DaysInMonth(ladFechaTemp.Year, ladFechaTemp.Month)) - 1), "yyyy/MM/dd HH:mm:ss")
                                    Else
                                        ladFechaTemp = FechaDesembolso
                                    End If

                                    lnDias = lnDiasPagaduria
                                    ' The Double quotient is rounded to the nearest Integer, ties
                                    ' to even: 60 days gives 2 months, 45 gives 2, 75 gives 2.
                                    ' Example: anchor 2024-03-15 plus 2 months is 2024-05-15.
                                    lnDiasPagaduria = lnDiasPagaduria / 30
                                    ladFechaTemp = Format(ladFechaTemp.AddMonths(lnDiasPagaduria), "yyyy/MM/dd HH:mm:ss")
                                Else
                                    ladFechaTemp = Format(FechaDesembolso, "yyyy/MM/dd HH:mm:ss")
                                    lnDias = 0
                                End If
                            ElseIf lsValorMetodo = "@DIASACORTE" Then
                                ' Only the year and month of the following month are kept from
                                ' this text; the day is replaced by the clamped cutoff.
                                lsFechaCorte = Format(FechaDesembolso.AddMonths(1), "yyyy/MM/dd ")
                                ' A cutoff past the end of the next month falls on its last day;
                                ' for example, 31 gives the 30th of a 30-day month.
                                lsFechaPagaduria = lsFechaCorte.Split("/")(0) & "/" & lsFechaCorte.Split("/")(1) & "/" & Math.Min(Integer.Parse(lsCorte), Date.DaysInMonth(FechaDesembolso.AddMonths(1).Year, FechaDesembolso.AddMonths(1).Month))
                                ' DateDiff yields FechaCreacion minus the cutoff date, so a credit
                                ' created earlier gets a negative count. Example: created and
                                ' disbursed 2024-03-10 with Corte 15 targets 2024-04-15, giving
                                ' -36.
                                lnDias = DateDiff(DateInterval.Day, CDate(lsFechaPagaduria), FechaCreacion)
                                ladFechaTemp = Format(CDate(lsFechaPagaduria), "yyyy/MM/dd HH:mm:ss")
                            Else
                                ' A numeric Valor pushes the start date that many days past
                                ' disbursement, and the count equals it. A non-numeric Valor fails
                                ' the implicit conversion.
                                ladFechaTemp = Format(FechaDesembolso.AddDays(i.Attributes("Valor").Value), "yyyy/MM/dd HH:mm:ss")
                                lnDias = i.Attributes("Valor").Value
                            End If

                        ' Both @ values follow the same date logic as DIAS EXACTOS. Only a
                        ' plain-number Valor differs.
                        Case "PERIODOS COMPLETOS"
                            lsValorMetodo = i.Attributes("Valor").Value
                            If lsValorMetodo = "@DIASPAGADURIA" Then
                                lnDias = 0
                                If lbDetectado = True Then
                                    If FechaDesembolso.Day > Integer.Parse(lsCorte) Then
                                        ladFechaTemp = CDate(Year(FechaDesembolso) & "/" & Month(FechaDesembolso) & "/" & lsCorte)
                                        ladFechaTemp = Format(ladFechaTemp, "yyyy/MM/dd HH:mm:ss")
                                    ElseIf FechaDesembolso.Day < Integer.Parse(lsCorte) Then
                                        ladFechaTemp = DateSerial(Year(FechaDesembolso), Month(FechaDesembolso), 1)
                                        ladFechaTemp = ladFechaTemp.AddMonths(-1)
                                        ladFechaTemp = Format(ladFechaTemp.AddDays(Math.Min(Integer.Parse(lsCorte), Date.DaysInMonth(ladFechaTemp.Year, ladFechaTemp.Month)) - 1), "yyyy/MM/dd HH:mm:ss")
                                    Else
                                        ladFechaTemp = FechaDesembolso
                                    End If

                                    lnDias = lnDiasPagaduria
                                    lnDiasPagaduria = lnDiasPagaduria / 30

                                    ladFechaTemp = Format(ladFechaTemp.AddMonths(lnDiasPagaduria), "yyyy/MM/dd HH:mm:ss")
                                Else
                                    ladFechaTemp = Format(FechaDesembolso, "yyyy/MM/dd HH:mm:ss")
                                    lnDias = 0
                                End If
                            ElseIf lsValorMetodo = "@DIASACORTE" Then
                                lsFechaPagaduria = Format(FechaDesembolso.AddMonths(1), "yyyy/MM/dd ")
                                lsFechaPagaduria = lsFechaPagaduria.Split("/")(0) & "/" & lsFechaPagaduria.Split("/")(1) & "/" & Math.Min(Integer.Parse(lsCorte), Date.DaysInMonth(FechaDesembolso.AddMonths(1).Year, FechaDesembolso.AddMonths(1).Month))
                                lnDias = DateDiff(DateInterval.Day, CDate(lsFechaPagaduria), FechaCreacion)
                                ladFechaTemp = Format(CDate(lsFechaPagaduria), "yyyy/MM/dd HH:mm:ss")

                            Else
                                ' No start date is computed here, so ladFechaTemp keeps its
                                ' default and FechaInicial is left unchanged.
                                lnDias = i.Attributes("Valor").Value
                            End If
                    End Select
                End If
                ' Assigned whenever the Incorporacion attribute exists, including 0 when no method
                ' matched.
                DiasIncorporacion = lnDias

                ' FechaInicial changes only when a start date was computed and BufferGeneral8 is
                ' not "CCondiciones".
                If ladFechaTemp <> #12:00:00 AM# And oloParametros.BufferGeneral8 <> "CCondiciones" Then
                    FechaInicial = ladFechaTemp
                End If

                ' Nothing when the fragment carried no Metodo.
                MetodoIncorporacion = lsMetodo
            End If
        End If
    End Sub
End Class
