' Applies credit-policy rules to an ArrayList of request values that every function reads by fixed
' index. validaSectorPrivado picks rule sets by the option at index 2 and the score band at index
' 14. It returns one XML CAUSAL fragment for each rule broken. validaPoliticasVenta runs three of
' the cumple tests and returns a single CAUSAL naming the funders whose test passed. The other
' cumple functions are stand-alone yes/no tests on the same list, and cambioTasaxAcierta maps a
' score to a rate. Callers must fill every index a function reads, and each step is written to the
' we7Trace log.
Imports Trace

Partial Public Class OriginarRN
    ''' <summary>
    ''' Returns the concatenated CAUSAL fragments for every failed rule, or an empty string when
    ''' none fail. Index 0 is checked against fixed caps and against a multiple of index 16. Index
    ''' 11 is checked against month limits. When index 2 equals 1, index 11 is checked against
    ''' windows based on time since the date at index 9.
    ''' </summary>
    Private Function validaSectorPrivado(
                            ByVal piConceptos As ArrayList
                            ) As String

        Dim liOpcion As Integer
        Dim lcCausalFinal As String = ""

        Dim recorrido As New ArrayList
        Dim liTiempoParaSalir As Integer = 0

        Dim laLapsoLaborando As New ArrayList
        Dim laTiempoSalir As New ArrayList

        Dim lcMinimo As String
        Dim lcMaximo As String
        Try

            we7Trace.GetInstance.escribir(0, "validaPoliticasSectorPrivado", "ENTRO")

            ' Seniority is computed before the branch because the option-1 rules below read
            ' laLapsoLaborando. The other branch only traces it.
            laLapsoLaborando.Clear()
            Me.ptCalculaDiferenciaFechas(CDate(piConceptos(9)).Date, Now.Date, laLapsoLaborando)

            we7Trace.GetInstance.escribir(0, "validaPoliticasSectorPrivado", "Años.Meses.Dias antigüedad=" + laLapsoLaborando(0).ToString.ToUpper.Trim() + "." + laLapsoLaborando(1).ToString.ToUpper.Trim() + "." + laLapsoLaborando(2).ToString.ToUpper.Trim())

            ' A non-numeric value at index 2 makes Convert.ToInt32 throw, which reaches the Catch
            ' and is rethrown.
            liOpcion = Convert.ToInt32(piConceptos(2).ToString.Trim)

            If liOpcion <> 1 Then

                ' Scores below 250 match no Case, so this branch adds nothing for them. Within one
                ' band all three checks run independently, so up to three causes can be added.
                Select Case piConceptos(14)
                    Case Is >= 700

                        If piConceptos(0) > 40000000 Then

                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='426'/>"

                        End If

                        ' Example: score 620, index 0 = 25,000,000 and index 16 = 2,500,000 fall
                        ' in the 600–699 band. That band's multiple is 9 × 2,500,000 = 22,500,000,
                        ' which 25,000,000 exceeds, so cause 430 is added. The 30,000,000 cap is
                        ' not passed, and a term of 48 does not pass 60, so the result is just
                        ' "<CAUSAL ID='430'/>".
                        If piConceptos(0) > piConceptos(16) * 10 Then

                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='427'/>"

                        End If
                        If piConceptos(11) > 60 Then

                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='428'/>"

                        End If

                    Case 600 To 699

                        If piConceptos(0) > 30000000 Then

                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='429'/>"

                        End If

                        If piConceptos(0) > piConceptos(16) * 9 Then

                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='430'/>"

                        End If
                        If piConceptos(11) > 60 Then

                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='431'/>"

                        End If
                    Case 550 To 599
                        If piConceptos(0) > 27000000 Then

                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='432'/>"

                        End If

                        If piConceptos(0) > piConceptos(16) * 8 Then

                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='433'/>"

                        End If
                        If piConceptos(11) > 48 Then

                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='434'/>"

                        End If
                    Case 450 To 549
                        If piConceptos(0) > 24000000 Then

                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='435'/>"

                        End If


                        If piConceptos(0) > piConceptos(16) * 7 Then

                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='436'/>"

                        End If
                        If piConceptos(11) > 48 Then

                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='437'/>"

                        End If
                    Case 350 To 449
                        If piConceptos(0) > 21000000 Then

                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='438'/>"

                        End If

                        If piConceptos(0) > piConceptos(16) * 6 Then

                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='439'/>"

                        End If
                        If piConceptos(11) > 36 Then

                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='440'/>"

                        End If
                    Case 250 To 349
                        If piConceptos(0) > 18000000 Then

                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='441'/>"

                        End If

                        ' The multiple of index 16 falls band by band: 10, 9, 8, 7, 6, then 4 for
                        ' the 250–349 band.
                        If piConceptos(0) > piConceptos(16) * 4 Then

                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='442'/>"

                        End If
                        If piConceptos(11) > 36 Then

                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='443'/>"

                        End If
                End Select

            Else

                laTiempoSalir.Clear()
                ' The interval runs from today to the date at index 15, the reverse order of the
                ' seniority call above.
                Me.ptCalculaDiferenciaFechas(Now.Date, CDate(piConceptos(15)).Date, laTiempoSalir)

                we7Trace.GetInstance.escribir(0, "validaPoliticasSectorPrivado", "Años.Meses.Dias Tiempo para salir=" + laTiempoSalir(0).ToString.ToUpper.Trim() + "." + laTiempoSalir(1).ToString.ToUpper.Trim() + "." + laTiempoSalir(2).ToString.ToUpper.Trim())

                ' Months used as the term cap in the first seniority window below: years times 12
                ' plus months from laTiempoSalir, with days dropped. Example: 2 years, 3
                ' months, 20 days gives 27, so a 36-month term adds that band's cause.
                liTiempoParaSalir = (Convert.ToInt32(laTiempoSalir(0).ToString.Trim) * 12) + Convert.ToInt32(laTiempoSalir(1).ToString.Trim)
                we7Trace.GetInstance.escribir(0, "validaPoliticasSectorPrivado", "Tiempo para salir en meses iTiempoParaSalir =" + liTiempoParaSalir.ToString)

                Select Case piConceptos(14)
                    Case Is >= 700

                        ' In this branch every band uses the same 15,000,000 cap on index 0. Only
                        ' the cause ID differs between bands.
                        If piConceptos(0) > 15000000 Then
                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='444'/>"
                        End If


                        ' Each bound string is a years,months,days,operator pattern that
                        ' ptValidaAntiguedad compares against laLapsoLaborando. This first window
                        ' covers at least one month and under twelve months of seniority.
                        ' Seniority under one month meets no window, so it adds no term cause.
                        lcMinimo = "0,1,0,>="
                        lcMaximo = "0,12,0,<"
                        ' The non-short-circuit And calls ptValidaAntiguedad for both bounds even
                        ' when the first already fails.
                        If ptValidaAntiguedad(lcMinimo, laLapsoLaborando) And ptValidaAntiguedad(lcMaximo, laLapsoLaborando) Then
                            If piConceptos(11) > liTiempoParaSalir Then
                                lcCausalFinal = lcCausalFinal + "<CAUSAL ID='445'/>"
                            End If
                        End If
                        ' The second window spans one to two years inclusive, with a fixed
                        ' 24-month term limit.
                        lcMinimo = "1,0,0,>="
                        lcMaximo = "2,0,0,<="
                        If ptValidaAntiguedad(lcMinimo, laLapsoLaborando) And ptValidaAntiguedad(lcMaximo, laLapsoLaborando) Then
                            If piConceptos(11) > 24 Then
                                lcCausalFinal = lcCausalFinal + "<CAUSAL ID='446'/>"
                            End If
                        End If
                        ' The third window has only a lower bound: anything from two years and one
                        ' day upward. lcMaximo keeps its previous value but is not used here.
                        lcMinimo = "2,0,1,>="

                        If ptValidaAntiguedad(lcMinimo, laLapsoLaborando) Then
                            ' The two top bands allow up to 60 months in this window, while the
                            ' bands from 550 down allow only 36.
                            If piConceptos(11) > 60 Then
                                lcCausalFinal = lcCausalFinal + "<CAUSAL ID='447'/>"
                            End If
                        End If
                    Case 600 To 699

                        If piConceptos(0) > 15000000 Then
                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='448'/>"
                        End If


                        lcMinimo = "0,1,0,>="
                        lcMaximo = "0,12,0,<"
                        If ptValidaAntiguedad(lcMinimo, laLapsoLaborando) And ptValidaAntiguedad(lcMaximo, laLapsoLaborando) Then
                            If piConceptos(11) > liTiempoParaSalir Then
                                lcCausalFinal = lcCausalFinal + "<CAUSAL ID='449'/>"
                            End If
                        End If
                        lcMinimo = "1,0,0,>="
                        lcMaximo = "2,0,0,<="
                        If ptValidaAntiguedad(lcMinimo, laLapsoLaborando) And ptValidaAntiguedad(lcMaximo, laLapsoLaborando) Then
                            If piConceptos(11) > 24 Then
                                lcCausalFinal = lcCausalFinal + "<CAUSAL ID='450'/>"
                            End If
                        End If
                        lcMinimo = "2,0,1,>="
                        If ptValidaAntiguedad(lcMinimo, laLapsoLaborando) Then
                            If piConceptos(11) > 60 Then
                                lcCausalFinal = lcCausalFinal + "<CAUSAL ID='451'/>"
                            End If
                        End If
                    Case 550 To 599

                        If piConceptos(0) > 15000000 Then
                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='452'/>"
                        End If

                        lcMinimo = "0,1,0,>="
                        lcMaximo = "0,12,0,<"
                        If ptValidaAntiguedad(lcMinimo, laLapsoLaborando) And ptValidaAntiguedad(lcMaximo, laLapsoLaborando) Then
                            If piConceptos(11) > liTiempoParaSalir Then
                                lcCausalFinal = lcCausalFinal + "<CAUSAL ID='453'/>"
                            End If
                        End If
                        lcMinimo = "1,0,0,>="
                        lcMaximo = "2,0,0,<="
                        If ptValidaAntiguedad(lcMinimo, laLapsoLaborando) And ptValidaAntiguedad(lcMaximo, laLapsoLaborando) Then
                            If piConceptos(11) > 24 Then
                                lcCausalFinal = lcCausalFinal + "<CAUSAL ID='454'/>"
                            End If
                        End If
                        lcMinimo = "2,0,1,>="
                        If ptValidaAntiguedad(lcMinimo, laLapsoLaborando) Then
                            If piConceptos(11) > 36 Then
                                lcCausalFinal = lcCausalFinal + "<CAUSAL ID='455'/>"
                            End If
                        End If
                    Case 450 To 549
                        If piConceptos(0) > 15000000 Then
                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='456'/>"
                        End If

                        lcMinimo = "0,1,0,>="
                        lcMaximo = "0,12,0,<"
                        If ptValidaAntiguedad(lcMinimo, laLapsoLaborando) And ptValidaAntiguedad(lcMaximo, laLapsoLaborando) Then
                            If piConceptos(11) > liTiempoParaSalir Then
                                lcCausalFinal = lcCausalFinal + "<CAUSAL ID='457'/>"
                            End If
                        End If
                        lcMinimo = "1,0,0,>="
                        lcMaximo = "2,0,0,<="
                        If ptValidaAntiguedad(lcMinimo, laLapsoLaborando) And ptValidaAntiguedad(lcMaximo, laLapsoLaborando) Then
                            If piConceptos(11) > 24 Then
                                lcCausalFinal = lcCausalFinal + "<CAUSAL ID='458'/>"
                            End If
                        End If
                        lcMinimo = "2,0,1,>="
                        If ptValidaAntiguedad(lcMinimo, laLapsoLaborando) Then
                            If piConceptos(11) > 36 Then
                                lcCausalFinal = lcCausalFinal + "<CAUSAL ID='459'/>"
                            End If
                        End If

                    Case 350 To 449

                        If piConceptos(0) > 15000000 Then
                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='460'/>"
                        End If

                        lcMinimo = "0,1,0,>="
                        lcMaximo = "0,12,0,<"
                        If ptValidaAntiguedad(lcMinimo, laLapsoLaborando) And ptValidaAntiguedad(lcMaximo, laLapsoLaborando) Then
                            If piConceptos(11) > liTiempoParaSalir Then
                                lcCausalFinal = lcCausalFinal + "<CAUSAL ID='461'/>"
                            End If
                        End If
                        lcMinimo = "1,0,0,>="
                        lcMaximo = "2,0,0,<="
                        If ptValidaAntiguedad(lcMinimo, laLapsoLaborando) And ptValidaAntiguedad(lcMaximo, laLapsoLaborando) Then
                            If piConceptos(11) > 24 Then
                                lcCausalFinal = lcCausalFinal + "<CAUSAL ID='462'/>"
                            End If
                        End If
                        lcMinimo = "2,0,1,>="
                        If ptValidaAntiguedad(lcMinimo, laLapsoLaborando) Then
                            If piConceptos(11) > 36 Then
                                lcCausalFinal = lcCausalFinal + "<CAUSAL ID='463'/>"
                            End If
                        End If
                    Case 250 To 349

                        If piConceptos(0) > 15000000 Then
                            lcCausalFinal = lcCausalFinal + "<CAUSAL ID='464'/>"
                        End If

                        lcMinimo = "0,1,0,>="
                        lcMaximo = "0,12,0,<"
                        If ptValidaAntiguedad(lcMinimo, laLapsoLaborando) And ptValidaAntiguedad(lcMaximo, laLapsoLaborando) Then
                            If piConceptos(11) > liTiempoParaSalir Then
                                lcCausalFinal = lcCausalFinal + "<CAUSAL ID='465'/>"
                            End If
                        End If
                        lcMinimo = "1,0,0,>="
                        lcMaximo = "2,0,0,<="
                        If ptValidaAntiguedad(lcMinimo, laLapsoLaborando) And ptValidaAntiguedad(lcMaximo, laLapsoLaborando) Then
                            If piConceptos(11) > 24 Then
                                lcCausalFinal = lcCausalFinal + "<CAUSAL ID='466'/>"
                            End If
                        End If
                        lcMinimo = "2,0,1,>="
                        If ptValidaAntiguedad(lcMinimo, laLapsoLaborando) Then
                            If piConceptos(11) > 36 Then
                                lcCausalFinal = lcCausalFinal + "<CAUSAL ID='467'/>"
                            End If
                        End If

                End Select
            End If
            ' An empty lcCausalFinal here means the request passed every rule applied to its band.
            we7Trace.GetInstance.escribir(0, "validaPoliticasSectorPrivado", "SALIO OK " + lcCausalFinal)
            Return lcCausalFinal
        Catch ex As Exception
            ' Any exception, such as a non-numeric value at index 2 or an unreadable date, ends
            ' here, is traced and is thrown again to the caller.
            we7Trace.GetInstance.escribir(0, "validaPoliticasSectorPrivado", "SALIO ERROR " + ex.Message)
            Throw

        End Try

    End Function


    ''' <summary>
    ''' Maps a score to a rate. Scores under 450 give 2.147, 450 to 549 give 2.0, and 550 or more
    ''' give 1.8. For example, 500 gives 2.0. The result is assigned to the function name, which
    ''' Visual Basic returns at End Function.
    ''' </summary>
    Function cambioTasaxAcierta(ByVal iAcierta As Integer) As Double

        we7Trace.GetInstance.escribir("0", "cambioTasaxAcierta", "Entro")

        If iAcierta < 450 Then
            cambioTasaxAcierta = 2.147
        ElseIf iAcierta >= 450 And iAcierta < 550 Then
            cambioTasaxAcierta = 2.0
        ElseIf iAcierta >= 550 Then
            cambioTasaxAcierta = 1.8
        Else
            cambioTasaxAcierta = 2.147

        End If

        we7Trace.GetInstance.escribir(0, "cambioTasaxAcierta", "Cambio de Tasa del " & cambioTasaxAcierta)
        we7Trace.GetInstance.escribir("0", "cambioTasaxAcierta", "Salio")
    End Function

    ''' <summary>
    ''' Runs three funder tests in a fixed order and appends each passing funder's name,
    ''' comma-separated, to a single CAUSAL 468 DETALLE attribute. The causal is returned even when
    ''' no funder passes, and then the list after "Fondeadores Permitidos " is empty. Example: score
    ''' 500, index 4 = 24 and index 0 = 30,000,000 pass all three tests, giving three names in test
    ''' order.
    ''' </summary>
    Private Function validaPoliticasVenta(
                            ByVal piConceptos As ArrayList
                            ) As String

        Dim lcFondeadores As String = ""
        Dim liPermite As Integer = 0

        Dim lcCausal As String = ""

        Try
            we7Trace.GetInstance.escribir("0", "validaPoliticasVenta", "Entro ")

            If cumplePelrizo(piConceptos) Then
                lcFondeadores = lcFondeadores + "COLTEFINANCIERA S.A."
                liPermite = liPermite + 1
            End If
            If cumplePINCHINCHA(piConceptos) Then
                ' A comma is added only when a name is already present, so the list never starts
                ' with a separator.
                If Len(lcFondeadores) > 0 Then
                    lcFondeadores = lcFondeadores + ","
                End If
                lcFondeadores = lcFondeadores + "PICHINCHA"
                liPermite = liPermite + 1
            End If

            If cumplecumplePOPULAR(piConceptos) Then
                If Len(lcFondeadores) > 0 Then
                    lcFondeadores = lcFondeadores + ","
                End If
                lcFondeadores = lcFondeadores + "POPULAR"
                liPermite = liPermite + 1
            End If
            lcCausal = "<CAUSAL ID='468' DETALLE='Fondeadores Permitidos " + lcFondeadores + "'/>"

            Return lcCausal
        Catch ex As Exception
            ' Unlike validaSectorPrivado, a failure here is not rethrown. The caller receives an
            ' empty string, the same as if no causal were produced.
            lcCausal = ""
            we7Trace.GetInstance.escribir("0", "validaPoliticasVenta", "SALIO ERROR " + ex.Message)
            Return lcCausal

        End Try

    End Function

    Private Function cumplePelrizo(ByVal piConceptos As ArrayList) As Boolean
        ' Passes for score 0 or 450 and above, with index 4 strictly under 84. A value of 84 at
        ' index 4 fails here but passes cumplecumplePOPULAR.
        If (piConceptos(14) = 0 Or piConceptos(14) >= 450) And piConceptos(4) < 84 Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function cumplePINCHINCHA(ByVal piConceptos As ArrayList) As Boolean
        ' Requires a score strictly above 400, index 4 from 12 to 84 inclusive, and index 0 under
        ' 40,000,000. A score of 400 fails here, and so does an index 0 of exactly 40,000,000.
        If piConceptos(14) > 400 And (piConceptos(4) >= 12 And piConceptos(4) <= 84) And piConceptos(0) < 40000000 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function cumplecumplePOPULAR(ByVal piConceptos As ArrayList) As Boolean
        ' The only test is index 4 at 84 or below. Score and index 0 play no part.
        If piConceptos(4) <= 84 Then
            Return True
        Else
            Return False
        End If

    End Function
    Private Function cumpleGNB(ByVal piConceptos As ArrayList) As Boolean
        ' Passes every value at index 17 except "45" after trimming. Calling trim on an Object
        ' element relies on late binding.
        If piConceptos(17).trim() = "45" Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Function cumpleDANN(ByVal piConceptos As ArrayList) As Boolean


        ' Rejects scores below 308 first, then index 13 equal to USUARIOCOOP in any letter case.
        If CDbl(piConceptos(14)) < 308 Then
            Return False
        ElseIf piConceptos(13).toupper = "USUARIOCOOP" Then
            Return False
        End If


        ' Index 9 is converted implicitly to Date, so a value that cannot be read as a date throws
        ' here.
        Dim ldfecha As Date = piConceptos(9)
        ' Rejects when the date at index 9 plus one year is still now or later. Example: a date
        ' ten months ago plus a year lies in the future, so the result is False.
        If DateAdd(DateInterval.Year, 1, ldfecha) >= Now Then
            Return False
        End If


        Return True
    End Function
    ''' <summary>
    ''' Its limits differ from cumplePINCHINCHA at the edges. A score of exactly 400 is rejected
    ''' here and also there. An index 0 of exactly 40,000,000 passes here but fails there.
    ''' </summary>
    Private Function cumplePichincha(ByVal piConceptos As ArrayList) As Boolean
        Dim lcListado As New ArrayList

        If CDbl(piConceptos(14)) < 400 Then
            Return False
        ElseIf piConceptos(13).toupper = "USUARIOCOOP" Then
            Return False
        ElseIf CDbl(piConceptos(0)) > 40000000 Then
            Return False

        End If

        lcListado.Clear()
        ' The list is cleared and refilled on each call, then given to getValidacion_Opciones
        ' together with the code at index 17. Any result other than 0 rejects.
        cargaPagaduriasHospitales(lcListado)

        If Not getValidacion_Opciones(lcListado, piConceptos(17)) = 0 Then
            Return False
        End If

        Return True
    End Function

    Private Function cumpleGirosyFinanzas(ByVal piConceptos As ArrayList) As Boolean

        Dim lcListado As New ArrayList

        ' Index 7 equal to PENSIONADOS allows index 0 up to 50,000,000 with no term check. Any
        ' other value allows up to 30,000,000 and index 11 up to 60. Example: 45,000,000 passes
        ' this step for PENSIONADOS and fails for any other value.
        If piConceptos(7).trim = "PENSIONADOS" And CDbl(piConceptos(0)) > 50000000 Then
            Return False
        ElseIf piConceptos(7).trim <> "PENSIONADOS" And (CDbl(piConceptos(0)) > 30000000 Or CDbl(piConceptos(11)) > 60) Then
            Return False
        End If


        lcListado.Clear()
        ' After the amount checks, the code at index 17 goes through getValidacion_Opciones
        ' against the list from cargaPagaduriasGirosYFinanzas. Here the result is used directly as
        ' the If condition rather than compared with 0.
        cargaPagaduriasGirosYFinanzas(lcListado)

        If Not getValidacion_Opciones(lcListado, piConceptos(17)) Then
            Return False
        End If

        Return True
    End Function


End Class
