' Turns a positional ArrayList of request concepts into rejection causes, each written as a
' <CAUSAL ID='n'/> fragment; the causes are concatenated into one string, which is empty when no
' rule fires. The seniority validators read item 18 as the option code that decides whether their
' rules apply at all. They turn the date in item 9 into years, months and days with
' ptCalculaDiferenciaFechas and pass that result to ptValidaAntiguedad with band strings of the
' form years,months,days,operator, as the inline labels such as 'Menor a 4 meses' beside '0,4,0,<'
' show. Inside each band they check item 11 as the term and item 0 as the amount. The prenomina,
' fiscalías and product checks match single items against code or name lists through
' getValidacion_Opciones; the lists are filled by the carga subs or built inline. Three validators
' trace and rethrow any exception, while the other three trace it and return an empty string.
Imports Trace


Partial Public Class OriginarRN

#Region "Validaciones Sector Oficial conceptos de Centurion"

    ''' <summary>
    ''' Sobrecarga que valida con los conceptos del API de Centurion las políticas sector Oficial
    ''' </summary>
    ''' <param name="piConceptos"></param>
    ''' <returns>string lsCausales</returns>
    ''' <remarks></remarks>
    Private Function validaPoliticasSectorOficial(ByVal piConceptos As ArrayList, ByVal bEsPensionado As Boolean) As String
        ' Causes accumulate here in check order. An empty result means either that the option code
        ' was out of scope or that no rule fired.
        Dim lsCausales As String = ""
        ' Receives the seniority as years, months and days at positions 0, 1 and 2. Every later
        ' ptValidaAntiguedad call in this method reads that same list.
        Dim larrResParam As New ArrayList
        Dim larrResEscal As New ArrayList
        Dim arrOpciones As ArrayList = New ArrayList
        Dim lsFormulaAEvaluarC As String
        Dim lsFormulaAEvaluar As String
        Dim liCodOpcPagaduria As Integer

        Try
            we7Trace.GetInstance.escribir(0, "validaPoliticasSectorOficial", "ENTRO")
            ' The item is trimmed and converted to Int32. A Nothing item, non-numeric text or a
            ' value outside Int32 throws here and goes to the catch block.
            liCodOpcPagaduria = Convert.ToInt32(piConceptos.Item(18).ToString.Trim)
            ' Only codes 3 and 5, and code 12 for a non-pensioner, go on to the rules. Any other
            ' code, or 12 with bEsPensionado True, returns the empty string before item 9 is read,
            ' so those requests never fail on a bad date.
            Select Case liCodOpcPagaduria
                Case 3, 5
                    we7Trace.GetInstance.escribir(0, "validaPoliticasSectorOficial", "Si aplica para validar Politicas Sector Oficial")
                Case 12
                    If bEsPensionado = True Then
                        we7Trace.GetInstance.escribir(0, "validaPoliticasSectorOficial", "SALIO OK no aplica Politicas Sector Oficial, escalafon 12, es pensionado" & lsCausales)
                        Return lsCausales
                    Else
                        we7Trace.GetInstance.escribir(0, "validaPoliticasSectorOficial", "Si aplica para validar Politicas Sector Oficial")
                    End If
                Case Else
                    we7Trace.GetInstance.escribir(0, "validaPoliticasSectorOficial", "SALIO OK no aplica Politicas Sector Oficial" & lsCausales)
                    Return lsCausales
            End Select

            larrResParam.Clear()
            ' Seniority runs from the date part of item 9 up to today's date, so the same request
            ' can gain or lose causes as days pass. CDate throws if item 9 cannot be read as a
            ' date.
            ptCalculaDiferenciaFechas(CDate(piConceptos.Item(9)).Date, Now.Date, larrResParam)
            ' The trace reads positions 0 to 2 of the result, so it throws if
            ' ptCalculaDiferenciaFechas left fewer than three entries.
            we7Trace.GetInstance.escribir(0, "validaPoliticasSectorOficial", "Años.Meses.Dias antiguedad=" & larrResParam.Item(0).ToString.ToUpper.Trim & "." & larrResParam.Item(1).ToString.ToUpper.Trim & "." & larrResParam.Item(2).ToString.ToUpper.Trim)

            arrOpciones.Clear()

            ' The same two-code list is matched against item 2 twice below. A return of -1 selects
            ' the months-based rules and a return of 0 selects the year-based rules; any other
            ' return value runs neither block and leaves only the code-5 check further down.
            arrOpciones.Add("2")
            arrOpciones.Add("3")
            If getValidacion_Opciones(arrOpciones, piConceptos.Item(2)) = -1 Then
                lsFormulaAEvaluar = "0,4,0,<"  'Menor a 4 meses
                ' Cause 384 is the seniority floor of this branch. The term and amount limits are
                ' checked only when the second formula, with the same numbers and '>=', holds.
                If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True Then
                    lsCausales &= "<CAUSAL ID='384'/>"
                End If

                lsFormulaAEvaluar = "0,4,0,>=" 'Mayor o igual a 4 meses
                If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True Then
                    ' Items 11 and 0 are Objects compared with integers through late binding, so
                    ' they must hold numbers or numeric text. For example, a term of 90 with an
                    ' amount of 70000000 adds 386 and 387 but not 385.
                    If piConceptos.Item(11) < 12 Then  ' plazo mínimo
                        lsCausales &= "<CAUSAL ID='385'/>"
                    End If
                    If piConceptos.Item(11) > 84 Then  ' plazo máximo
                        lsCausales &= "<CAUSAL ID='386'/>"
                    End If
                    If piConceptos.Item(0) > 60000000 Then  ' Valor maximo
                        lsCausales &= "<CAUSAL ID='387'/>"
                    End If
                End If

            End If

            ' The same list and item are matched again. A 0 return applies a floor of 2 years
            ' (cause 388) and then two bands with their own term and amount caps.
            If getValidacion_Opciones(arrOpciones, piConceptos.Item(2)) = 0 Then
                lsFormulaAEvaluar = "2,0,0,<"  'Menor a 2 años
                If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True Then
                    lsCausales &= "<CAUSAL ID='388'/>"
                End If

                lsFormulaAEvaluar = "2,0,0,>="
                lsFormulaAEvaluarC = "5,0,0,<="
                ' Both formulas must hold, bounding the band between 2 years and 5 years
                ' inclusive. Here the term is capped at 48 and the amount at 30000000. For
                ' example, a term of 60 with an amount of 35000000 adds 390 and 391.
                If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True And
                    ptValidaAntiguedad(lsFormulaAEvaluarC, larrResParam) = True Then
                    If piConceptos.Item(11) < 12 Then  ' plazo mínimo
                        lsCausales &= "<CAUSAL ID='389'/>"
                    End If
                    If piConceptos.Item(11) > 48 Then  ' plazo máximo
                        lsCausales &= "<CAUSAL ID='390'/>"
                    End If
                    If piConceptos.Item(0) > 30000000 Then  ' Valor máximo
                        lsCausales &= "<CAUSAL ID='391'/>"
                    End If
                End If
                ' This band starts at 5,0,1 while the previous one ends at 5,0,0 with '<=', so the
                ' two bounds share no value. Above it, the caps rise to 84 months and 60000000.
                lsFormulaAEvaluar = "5,0,1,>="
                If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True Then
                    If piConceptos.Item(11) < 12 Then  ' plazo mínimo
                        lsCausales &= "<CAUSAL ID='392'/>"
                    End If
                    If piConceptos.Item(11) > 84 Then  ' plazo máximo
                        lsCausales &= "<CAUSAL ID='393'/>"
                    End If
                    If piConceptos.Item(0) > 60000000 Then  ' Valor máximo
                        lsCausales &= "<CAUSAL ID='394'/>"
                    End If

                End If

            End If

            ' Item 18 is read again. Only code 5 gets this extra check, which adds cause 395 at
            ' the 25,0,1 bound, whichever item-2 branch ran above.
            liCodOpcPagaduria = Convert.ToInt32(piConceptos.Item(18).ToString.Trim)
            If liCodOpcPagaduria.Equals(5) Then
                lsFormulaAEvaluar = "25,0,1,>="
                If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True Then
                    lsCausales &= "<CAUSAL ID='395'/>"
                End If

            End If

            ' Success path. The fragments are returned back to back with no separator.
            we7Trace.GetInstance.escribir(0, "validaPoliticasSectorOficial", "SALIO OK " & lsCausales)
            Return lsCausales

        Catch ex As Exception
            ' Any exception drops every cause gathered so far and is traced and passed on to the
            ' caller. This covers a list with fewer than 19 items, a non-numeric option code or
            ' a non-date in item 9.
            we7Trace.GetInstance.escribir(0, "validaPoliticasSectorOficial", "SALIO ERROR " & ex.Message)
            Throw
        End Try

    End Function

#End Region

#Region "Validaciones conceptos de Centurion"

    ''' <summary>
    ''' Validación de Pagaduria que se descuentan por Prenomina
    ''' </summary>
    ''' <param name="piConceptos"></param>
    ''' <returns>string lsCausales</returns>
    ''' <remarks></remarks>
    Private Function validaPrenomina(ByVal piConceptos As ArrayList) As String
        ' Holds at most one cause, because only one check is made.
        Dim lsCausales As String = ""
        Dim arrOpciones As ArrayList = New ArrayList

        Try
            we7Trace.GetInstance.escribir(0, "validaPrenomina", "ENTRO")
            ' The list is new and empty, so Clear leaves it unchanged. cargaPagaduriasPrenomina
            ' then appends to it.
            arrOpciones.Clear()

            cargaPagaduriasPrenomina(arrOpciones)
            ' Item 17 is matched against the prenomina code list. A return of -1 adds cause 44,
            ' followed by a trailing space that the seniority causes do not carry.
            If getValidacion_Opciones(arrOpciones, piConceptos.Item(17)) = -1 Then
                lsCausales &= "<CAUSAL ID='44'/> "
            End If

            we7Trace.GetInstance.escribir(0, "validaPrenomina", "SALIO OK " & lsCausales)
            Return lsCausales
        Catch ex As Exception
            ' Any failure, such as a list too short to have item 17, yields the empty string. The
            ' caller therefore gets the same value as for a request with no causes.
            lsCausales = ""
            we7Trace.GetInstance.escribir(0, "validaPrenomina", "SALIO ERROR " & ex.Message)
            Return lsCausales
        End Try
    End Function

    ''' <summary>
    ''' Validación de Pagaduria que tienen políticas de Fiscalías
    ''' </summary>
    ''' <param name="piConceptos"></param>
    ''' <returns>string lsCausales</returns>
    ''' <remarks></remarks>
    Private Function validaPoliticasFiscalias(ByVal piConceptos As ArrayList) As String
        Dim lsCausales As String = ""
        Dim arrOpciones As ArrayList = New ArrayList

        Try
            we7Trace.GetInstance.escribir(0, "validaPoliticasFiscalias", "ENTRO")
            arrOpciones.Clear()

            ' The fiscalías list is loaded into the fresh list before item 17 is matched against
            ' it.
            cargaPagaduriasFiscalias(arrOpciones)
            If getValidacion_Opciones(arrOpciones, piConceptos.Item(17)) = -1 Then
                ' The term limit applies only on a -1 return. For example, a term of 72 adds 152,
                ' while a term of exactly 60 adds nothing because the test is strictly greater.
                If piConceptos.Item(11) > 60 Then
                    lsCausales &= "<CAUSAL ID='152'/> "
                End If
            End If

            we7Trace.GetInstance.escribir(0, "validaPoliticasFiscalias", "SALIO OK " & lsCausales)
            Return lsCausales
        Catch ex As Exception
            ' As in validaPrenomina, errors are traced and turned into an empty result instead of
            ' being passed on.
            lsCausales = ""
            we7Trace.GetInstance.escribir(0, "validaPoliticasFiscalias", "SALIO ERROR " & ex.Message)
            Return lsCausales
        End Try
    End Function

    ''' <summary>
    ''' Validación para cuales Productos no toman RC
    ''' </summary>
    ''' <param name="piConceptos"></param>
    ''' <returns>string lsCausales</returns>
    ''' <remarks></remarks>
    Private Function validaPoliticasProductoRetanqueo(ByVal piConceptos As ArrayList) As String
        Dim lsCausales As String = ""
        Dim arrOpciones As ArrayList = New ArrayList

        Try
            we7Trace.GetInstance.escribir(0, "validaPoliticasProductoRetanqueo", "ENTRO")
            ' These traces read items 10, 17, 13 and 6 before any check. A list with fewer than 18
            ' items, or a Nothing in any of those positions, therefore ends in the catch block
            ' with an empty result.
            we7Trace.GetInstance.escribir(0, "validaPoliticasProductoRetanqueo", "piConceptos(10), Codigo pagaduria en TF=" & piConceptos.Item(10).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaPoliticasProductoRetanqueo", "piConceptos(17), PGCodigoPropio=" & piConceptos.Item(17).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaPoliticasProductoRetanqueo", "piConceptos(13), Originador=" & piConceptos.Item(13).ToString.Trim)
            we7Trace.GetInstance.escribir(0, "validaPoliticasProductoRetanqueo", "piConceptos(6), Producto=" & piConceptos.Item(6).ToString.Trim)

            ' Six product names are listed inline rather than loaded by a carga sub. They are
            ' matched against item 6 after trimming.
            arrOpciones.Add("CEXP Retanqueo")
            arrOpciones.Add("CEXP Retanqueo Compra Cartera")
            arrOpciones.Add("ORG Retanqueo")
            arrOpciones.Add("ORG Retanqueo Compra Cartera")
            arrOpciones.Add("ORG Retanqueo Pv")
            arrOpciones.Add("ORG Retanqueo Compra Carte Pv")
            ' Only a return of -1 adds cause 399, so a product missing from the list, or a
            ' different return value, adds nothing.
            If getValidacion_Opciones(arrOpciones, piConceptos.Item(6).ToString.Trim) = -1 Then
                lsCausales &= "<CAUSAL ID='399'/>"
            End If

            we7Trace.GetInstance.escribir(0, "validaPoliticasProductoRetanqueo", "SALIO OK " & lsCausales)
            Return lsCausales
        Catch ex As Exception
            lsCausales = ""
            we7Trace.GetInstance.escribir(0, "validaPoliticasProductoRetanqueo", "SALIO ERROR " & ex.Message)
            Return lsCausales
        End Try
    End Function

    ''' <summary>
    ''' Validaciones que deben aplicar a las Secretarias de Educación
    ''' </summary>
    ''' <param name="piConceptos"></param>
    ''' <returns>String lsCausales</returns>
    ''' <remarks></remarks>
    Private Function validaPoliticasSecretariasEducacion(ByVal piConceptos As ArrayList) As String
        ' Unlike the other validators, this one starts from String.Empty, which holds the same
        ' value as the "" used elsewhere.
        Dim lsCausales As String = String.Empty
        Dim larrResParam As New ArrayList
        Dim larrResEscal As New ArrayList
        Dim lsFormulaAEvaluarC As String
        Dim lsFormulaAEvaluar As String
        Dim lsDescTipoPlanta As String
        Dim liCodOpcPagaduria As Integer

        Try
            we7Trace.GetInstance.escribir(0, "validaPoliticasSecretariasEducacion", "ENTRO")

            ' Only option codes 6 and 13 are in scope. Any other code returns the empty string
            ' before item 9 is read.
            liCodOpcPagaduria = Convert.ToInt32(piConceptos.Item(18).ToString.Trim)
            Select Case liCodOpcPagaduria
                Case 6, 13
                    we7Trace.GetInstance.escribir(0, "validaPoliticasSecretariasEducacion", "Si aplica para validar Politicas Secretarias Educacion")
                Case Else
                    we7Trace.GetInstance.escribir(0, "validaPoliticasSecretariasEducacion", "SALIO OK no aplica Politicas Secretarias Educacion" & lsCausales)
                    Return lsCausales
            End Select

            larrResParam.Clear()
            ' Uses the same seniority source and date-only arithmetic as the sector oficial rules,
            ' so the result again depends on today's date.
            ptCalculaDiferenciaFechas(CDate(piConceptos.Item(9)).Date, Now.Date, larrResParam)
            we7Trace.GetInstance.escribir(0, "validaPoliticasSecretariasEducacion", "Años.Meses.Dias antiguedad=" & larrResParam.Item(0).ToString.ToUpper.Trim & "." & larrResParam.Item(1).ToString.ToUpper.Trim & "." & larrResParam.Item(2).ToString.ToUpper.Trim)

            ' Item 7 is trimmed and upper-cased so that spacing and letter case do not affect the
            ' match. A plant type that is not one of the four cases below adds no cause.
            lsDescTipoPlanta = piConceptos.Item(7).ToString.Trim.ToUpper
            Select Case lsDescTipoPlanta
                ' Career teachers have no seniority check, so item 9 only has to be a valid date.
                ' Their term must lie between 12 and 84 and the amount must not exceed 60000000.
                Case "DOCENTES CARRERA"
                    If piConceptos.Item(11) < 12 Then  ' plazo mínimo
                        lsCausales &= "<CAUSAL ID='400'/>"
                    End If
                    If piConceptos.Item(11) > 84 Then  ' plazo máximo
                        lsCausales &= "<CAUSAL ID='401'/>"
                    End If
                    If piConceptos.Item(0) > 60000000 Then  ' Valor máximo
                        lsCausales &= "<CAUSAL ID='402'/>"
                    End If
                Case "DOCENTES PROVISIONALES"
                    ' Provisional teachers under 1 year get cause 403. The band from 1 to 2 years
                    ' allows at most 24 months and 15000000, so a term of 36 with an amount of
                    ' 20000000 adds 405 and 406.
                    lsFormulaAEvaluar = "1,0,0,<"  'Menor a 1 año
                    If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True Then
                        lsCausales &= "<CAUSAL ID='403'/>"
                    End If

                    lsFormulaAEvaluar = "1,0,0,>="
                    lsFormulaAEvaluarC = "2,0,0,<="
                    If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True And
                        ptValidaAntiguedad(lsFormulaAEvaluarC, larrResParam) = True Then
                        If piConceptos.Item(11) < 12 Then  ' plazo mínimo
                            lsCausales &= "<CAUSAL ID='404'/>"
                        End If
                        If piConceptos.Item(11) > 24 Then  ' plazo máximo
                            lsCausales &= "<CAUSAL ID='405'/>"
                        End If
                        If piConceptos.Item(0) > 15000000 Then  ' Valor máximo
                            lsCausales &= "<CAUSAL ID='406'/>"
                        End If
                    End If
                    ' This band starts at 2,0,1, one day past the inclusive 2,0,0 end of the band
                    ' above, and restores the 84-month and 60000000 caps.
                    lsFormulaAEvaluar = "2,0,1,>="
                    If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True Then
                        If piConceptos.Item(11) < 12 Then  ' plazo mínimo
                            lsCausales &= "<CAUSAL ID='407'/>"
                        End If
                        If piConceptos.Item(11) > 84 Then  ' plazo máximo
                            lsCausales &= "<CAUSAL ID='408'/>"
                        End If
                        If piConceptos.Item(0) > 60000000 Then  ' Valor máximo
                            lsCausales &= "<CAUSAL ID='409'/>"
                        End If

                    End If

                Case "TRABAJADORES ADMINISTRATIVOS EN CARRERA ADMINISTRATIVA"
                    ' For career administrative staff the 1-year floor (cause 410) is added
                    ' alongside the term and amount checks below, not instead of them. Those
                    ' checks run whatever the seniority.
                    lsFormulaAEvaluar = "1,0,0,<"  'Menor a 1 año
                    If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True Then
                        lsCausales &= "<CAUSAL ID='410'/>"
                    End If

                    If piConceptos.Item(11) < 12 Then  ' plazo mínimo
                        lsCausales &= "<CAUSAL ID='411'/>"
                    End If
                    If piConceptos.Item(11) > 84 Then  ' plazo máximo
                        lsCausales &= "<CAUSAL ID='412'/>"
                    End If
                    If piConceptos.Item(0) > 60000000 Then  ' Valor máximo
                        lsCausales &= "<CAUSAL ID='413'/>"
                    End If

                Case "TRABAJADORES ADMINISTRATIVOS PROVISIONALES"
                    ' This floor uses '<=' at 2 years, unlike the '<' floors elsewhere. The next
                    ' band therefore starts at 2,0,1 instead of 2,0,0.
                    lsFormulaAEvaluar = "2,0,0,<="  'Hasta 2 años
                    If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True Then
                        lsCausales &= "<CAUSAL ID='414'/>"
                    End If

                    lsFormulaAEvaluar = "2,0,1,>="
                    lsFormulaAEvaluarC = "5,0,0,<="
                    ' The band runs from 2 years and 1 day up to 5 years inclusive. Inside it the
                    ' term is capped at 48 and the amount at 30000000, so a term of 48 with an
                    ' amount of 30000000 adds nothing.
                    If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True And
                        ptValidaAntiguedad(lsFormulaAEvaluarC, larrResParam) = True Then
                        If piConceptos.Item(11) < 12 Then  ' plazo mínimo
                            lsCausales &= "<CAUSAL ID='415'/>"
                        End If
                        If piConceptos.Item(11) > 48 Then  ' plazo máximo
                            lsCausales &= "<CAUSAL ID='416'/>"
                        End If
                        If piConceptos.Item(0) > 30000000 Then  ' Valor máximo
                            lsCausales &= "<CAUSAL ID='417'/>"
                        End If
                    End If
                    ' Past 5 years the caps widen to 84 months and 60000000, under causes 418 to
                    ' 420.
                    lsFormulaAEvaluar = "5,0,1,>="
                    If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True Then
                        If piConceptos.Item(11) < 12 Then  ' plazo mínimo
                            lsCausales &= "<CAUSAL ID='418'/>"
                        End If
                        If piConceptos.Item(11) > 84 Then  ' plazo máximo
                            lsCausales &= "<CAUSAL ID='419'/>"
                        End If
                        If piConceptos.Item(0) > 60000000 Then  ' Valor máximo
                            lsCausales &= "<CAUSAL ID='420'/>"
                        End If
                    End If

            End Select

            we7Trace.GetInstance.escribir(0, "validaPoliticasSecretariasEducacion", "SALIO OK " & lsCausales)
            Return lsCausales

        Catch ex As Exception
            ' Errors are rethrown here, as in the sector oficial rules, so a bad date or a missing
            ' item reaches the caller instead of producing an empty result.
            we7Trace.GetInstance.escribir(0, "validaPoliticasSecretariasEducacion", "SALIO ERROR " & ex.Message)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Validaciones que deben aplicar a las Fuerzas Militares (Oficiales, SubOficiales, No Uniformados)
    ''' </summary>
    ''' <param name="piConceptos"></param>
    ''' <returns>string lsCausales</returns>
    ''' <remarks></remarks>
    Private Function validaPoliticasMilitares(ByVal piConceptos As ArrayList) As String
        Dim lsCausales As String = ""
        Dim larrResParam As New ArrayList
        Dim larrResEscal As New ArrayList
        Dim lsFormulaAEvaluarC As String
        Dim lsFormulaAEvaluar As String
        Dim lsDescTipoPlanta As String
        Dim liCodOpcPagaduria As Integer

        Try
            we7Trace.GetInstance.escribir(0, "validaPoliticasMilitares", "ENTRO")

            ' Only option codes 2, 7 and 8 are in scope. Other codes return the empty string
            ' before the date or the plant type is read.
            liCodOpcPagaduria = Convert.ToInt32(piConceptos.Item(18).ToString.Trim)
            Select Case liCodOpcPagaduria
                Case 2, 7, 8
                    we7Trace.GetInstance.escribir(0, "validaPoliticasMilitares", "Si aplica para validar Politicas Militares")
                Case Else
                    we7Trace.GetInstance.escribir(0, "validaPoliticasMilitares", "SALIO OK no aplica politicas militares" & lsCausales)
                    Return lsCausales
            End Select

            larrResParam.Clear()
            ptCalculaDiferenciaFechas(CDate(piConceptos.Item(9)).Date, Now.Date, larrResParam)
            we7Trace.GetInstance.escribir(0, "validaPoliticasMilitares", "Años.Meses.Dias antiguedad=" & larrResParam.Item(0).ToString.ToUpper.Trim & "." & larrResParam.Item(1).ToString.ToUpper.Trim & "." & larrResParam.Item(2).ToString.ToUpper.Trim)

            ' The match on item 7 is trimmed and upper-case. Only the three plant types below
            ' produce causes; any other value returns the empty string.
            lsDescTipoPlanta = piConceptos.Item(7).ToString.Trim.ToUpper
            Select Case lsDescTipoPlanta
                Case "SUBOFICIALES"

                    ' For suboficiales the floor at 3 years (361) and the ceiling at 25,0,1 (362)
                    ' are checked apart from the bands. A request can carry a ceiling cause and
                    ' still get no term or amount causes, because the last band ends at 25,0,0.
                    lsFormulaAEvaluar = "3,0,0,<"  'Menor a 3 años
                    If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True Then
                        lsCausales &= "<CAUSAL ID='361'/>"
                    End If

                    lsFormulaAEvaluar = "25,0,1,>="
                    If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True Then
                        lsCausales &= "<CAUSAL ID='362'/>"
                    End If

                    lsFormulaAEvaluar = "3,0,0,>="
                    lsFormulaAEvaluarC = "8,0,0,<="
                    ' In the band from 3 to 8 years the amount cap is 40000000 while the term
                    ' still allows 84. For example, a term of 84 with an amount of 50000000 adds
                    ' only 365.
                    If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True And
                        ptValidaAntiguedad(lsFormulaAEvaluarC, larrResParam) = True Then
                        If piConceptos.Item(11) < 12 Then  ' plazo mínimo
                            lsCausales &= "<CAUSAL ID='363'/>"
                        End If
                        If piConceptos.Item(11) > 84 Then  ' plazo máximo
                            lsCausales &= "<CAUSAL ID='364'/>"
                        End If
                        If piConceptos.Item(0) > 40000000 Then  ' Valor máximo
                            lsCausales &= "<CAUSAL ID='365'/>"
                        End If
                    End If

                    ' Starting at 8,0,1 keeps this band apart from the inclusive 8,0,0 end of the
                    ' band above. Here the amount cap rises to 60000000.
                    lsFormulaAEvaluar = "8,0,1,>="
                    lsFormulaAEvaluarC = "25,0,0,<="
                    If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True And
                        ptValidaAntiguedad(lsFormulaAEvaluarC, larrResParam) = True Then
                        If piConceptos.Item(11) < 12 Then  ' plazo mínimo
                            lsCausales &= "<CAUSAL ID='366'/>"
                        End If
                        If piConceptos.Item(11) > 84 Then  ' plazo máximo
                            lsCausales &= "<CAUSAL ID='367'/>"
                        End If
                        If piConceptos.Item(0) > 60000000 Then  ' Valor máximo
                            lsCausales &= "<CAUSAL ID='368'/>"
                        End If
                    End If

                Case "OFICIALES"
                    ' Oficiales follow the suboficiales pattern with a 1-year floor (369) and a
                    ' 5-year split between the 40000000 and 60000000 amount caps.
                    lsFormulaAEvaluar = "1,0,0,<"  'Menor a 1 año
                    If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True Then
                        lsCausales &= "<CAUSAL ID='369'/>"
                    End If

                    lsFormulaAEvaluar = "25,0,1,>="
                    If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True Then
                        lsCausales &= "<CAUSAL ID='370'/>"
                    End If

                    lsFormulaAEvaluar = "1,0,0,>="
                    lsFormulaAEvaluarC = "5,0,0,<="
                    If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True And
                        ptValidaAntiguedad(lsFormulaAEvaluarC, larrResParam) = True Then
                        If piConceptos.Item(11) < 12 Then  ' plazo mínimo
                            lsCausales &= "<CAUSAL ID='371'/>"
                        End If
                        If piConceptos.Item(11) > 84 Then  ' plazo máximo
                            lsCausales &= "<CAUSAL ID='372'/>"
                        End If
                        If piConceptos.Item(0) > 40000000 Then  ' Valor máximo
                            lsCausales &= "<CAUSAL ID='373'/>"
                        End If
                    End If

                    lsFormulaAEvaluar = "5,0,1,>="
                    lsFormulaAEvaluarC = "25,0,0,<="
                    If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True And
                        ptValidaAntiguedad(lsFormulaAEvaluarC, larrResParam) = True Then
                        If piConceptos.Item(11) < 12 Then  ' plazo mínimo
                            lsCausales &= "<CAUSAL ID='374'/>"
                        End If
                        If piConceptos.Item(11) > 84 Then  ' plazo máximo
                            lsCausales &= "<CAUSAL ID='375'/>"
                        End If
                        If piConceptos.Item(0) > 60000000 Then  ' Valor máximo
                            lsCausales &= "<CAUSAL ID='376'/>"
                        End If
                    End If

                Case "CIVILES"
                    ' Civiles use the same bands, caps and limits as the 0-return branch of the
                    ' sector oficial rules, but report causes 377 to 383. Unlike the other
                    ' military types, they have no 25-year ceiling.
                    lsFormulaAEvaluar = "2,0,0,<"  'Menor a 2 años
                    If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True Then
                        lsCausales &= "<CAUSAL ID='377'/>"
                    End If

                    lsFormulaAEvaluar = "2,0,0,>="
                    lsFormulaAEvaluarC = "5,0,0,<="
                    If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True And
                        ptValidaAntiguedad(lsFormulaAEvaluarC, larrResParam) = True Then
                        If piConceptos.Item(11) < 12 Then  ' plazo mínimo
                            lsCausales &= "<CAUSAL ID='378'/>"
                        End If
                        If piConceptos.Item(11) > 48 Then  ' plazo máximo
                            lsCausales &= "<CAUSAL ID='379'/>"
                        End If
                        If piConceptos.Item(0) > 30000000 Then  ' Valor máximo
                            lsCausales &= "<CAUSAL ID='380'/>"
                        End If

                    End If

                    lsFormulaAEvaluar = "5,0,1,>="
                    If ptValidaAntiguedad(lsFormulaAEvaluar, larrResParam) = True Then
                        If piConceptos.Item(11) < 12 Then  ' plazo mínimo
                            lsCausales &= "<CAUSAL ID='381'/>"
                        End If
                        If piConceptos.Item(11) > 84 Then  ' plazo máximo
                            lsCausales &= "<CAUSAL ID='382'/>"
                        End If
                        If piConceptos.Item(0) > 60000000 Then  ' Valor máximo
                            lsCausales &= "<CAUSAL ID='383'/>"
                        End If

                    End If

            End Select

            we7Trace.GetInstance.escribir(0, "validaPoliticasMilitares", "SALIO OK " & lsCausales)
            Return lsCausales

        Catch ex As Exception
            ' Traced and rethrown, so the caller decides how a failed military check is handled.
            we7Trace.GetInstance.escribir(0, "validaPoliticasMilitares", "SALIO ERROR " & ex.Message)
            Throw
        End Try

    End Function

#Region "Cargar Arreglos"

    ''' <summary>
    ''' Arreglo de Pagaduria que se descuentan por Prenomina
    ''' </summary>
    ''' <param name="pi_arrOpciones"></param>
    ''' <remarks></remarks>
    Private Sub cargaPagaduriasPrenomina(ByRef pi_arrOpciones As ArrayList)

        ' Codes are added as strings and appended to the caller's list without clearing it first.
        ' Calling the sub twice on the same list would repeat each code.
        pi_arrOpciones.Add("3") 'EDUCACION  MINISTERIO DE EDUCACION NACIONAL
        pi_arrOpciones.Add("2") 'FUERZAS MILITARES - FAC
        pi_arrOpciones.Add("40") 'SECRETARIA DE EDUCACION DE CARTAGENA - BOLIVAR
        pi_arrOpciones.Add("271") 'EDUCACION SEC DE EDUCACION DPTAL MAGDALENA
        pi_arrOpciones.Add("292") 'EDUCACION SECRETARIA DE EDUCACION-ANTIOQUIA

    End Sub

    ''' <summary>
    ''' Arreglo de Pagaduria que tienen políticas de Fiscalías
    ''' </summary>
    ''' <param name="pi_arrOpciones"></param>
    ''' <remarks></remarks>
    Private Sub cargaPagaduriasFiscalias(ByRef pi_arrOpciones As ArrayList)

        ' Appends 24 codes in the same string form as cargaPagaduriasPrenomina. A code must appear
        ' here for validaPoliticasFiscalias to apply its 60-month term limit.
        pi_arrOpciones.Add("97") 'FISCALIA
        pi_arrOpciones.Add("121") 'FISCALIA GENERAL DE LA NACION
        pi_arrOpciones.Add("167") 'FISCALIA GENERAL DE LA NACION
        pi_arrOpciones.Add("217") 'JUSTICIA FISCALIA GENERAL DE LA NACION
        pi_arrOpciones.Add("218") 'JUSTICIA FISCALIA GENERAL DE LA NACION
        pi_arrOpciones.Add("280") 'FISCALIA DPTAL
        pi_arrOpciones.Add("282") 'FISCALIA
        pi_arrOpciones.Add("300") 'FISCALIA GENERAL DE LA NACION
        pi_arrOpciones.Add("314") 'FISCALIA MUNICIPAL
        pi_arrOpciones.Add("342") 'FISCALIA DPTAL
        pi_arrOpciones.Add("347") 'FISCALIAS
        pi_arrOpciones.Add("352") 'FISCALIA DPTAL
        pi_arrOpciones.Add("357") 'FISCALIA LOCAL
        pi_arrOpciones.Add("360") 'FISCALIAS DISTRITAL DE CARTAGENA -BOLIVAR-
        pi_arrOpciones.Add("361") 'FISCALIAS
        pi_arrOpciones.Add("369") 'JUSTICIAS
        pi_arrOpciones.Add("371") 'CONTRALORIA DEPARTAMENTAL
        pi_arrOpciones.Add("383") 'EDUCACIÓN SECRETARIA DE EDUCACIÓN DEL HUILA
        pi_arrOpciones.Add("387") 'EDUCACIÓN SECRETARIA DE EDUCACIÓN DE CUNDINAMARCA
        pi_arrOpciones.Add("395") 'JUSTICIAS
        pi_arrOpciones.Add("396") 'COLEGIOS DEL DEPARTAMENTO DEL MAGDALENA
        pi_arrOpciones.Add("398") 'EDUCACIÓN SECRETARIA DE EDUCACIÓN
        pi_arrOpciones.Add("415") 'SECRETARÍA DE EDUCACIÓN DEL DEPARTAMENTO DEL META
        pi_arrOpciones.Add("478") 'JUSTICIA - FGN

    End Sub

#End Region

#End Region

#Region "Validaciones conceptos Pensionados de Centurion"

    ''' <summary>
    ''' Arreglo de Pagaduria de las cuales se consulta con API Centurion
    ''' </summary>
    ''' <param name="pi_arrOpciones"></param>
    Private Sub cargaPagaduriasPensionados(ByRef pi_arrOpciones As ArrayList)

        ' Appends 21 codes as strings to the caller's list without clearing it, in the same way as
        ' the other carga subs.
        pi_arrOpciones.Add("1")   'MINISTERIO DE JUSTICIA Y DEL DERECHO
        pi_arrOpciones.Add("2")   'MINISTERIO DE DEFENSA NACIONAL - FUERZA AEREA COLOMBIANA
        pi_arrOpciones.Add("3")   'MINISTERIO DE EDUCACION NACIONAL
        pi_arrOpciones.Add("40")  'SECRETARIA DE EDUCACION DE CARTAGENA - BOLIVAR
        pi_arrOpciones.Add("71")  'GOBERNACION DEL VALLE DEL CAUCA
        pi_arrOpciones.Add("90")  'CONTRALORIA GENERAL DE LA REPUBLICA
        pi_arrOpciones.Add("103") 'HOSPITAL REGIONAL SAN RAFAEL
        pi_arrOpciones.Add("126") 'FISCALIA GENERAL DE LA NACION
        pi_arrOpciones.Add("127") 'RAMA JUDICIAL- CONSEJO SUPERIOR DE LA JUDICATURA
        pi_arrOpciones.Add("129") 'DEPARTAMENTO ADMINISTRATIVO DE LA PRESIDENCIA DE LA REPUBLICA
        pi_arrOpciones.Add("142") 'MINISTERIO DE TRANSPORTE
        pi_arrOpciones.Add("148") 'ICBF
        pi_arrOpciones.Add("153") 'POLICIA NACIONAL
        pi_arrOpciones.Add("166") 'SENA
        pi_arrOpciones.Add("191") 'GOBERNACION DEL TOLIMA
        pi_arrOpciones.Add("270") 'GOBERNACION DE NARIÑO
        pi_arrOpciones.Add("324") 'GOBERNACION CORDOBA
        pi_arrOpciones.Add("367") 'MINISTERIO DE RELACIONES EXTERIORES
        pi_arrOpciones.Add("392") 'MINISTERIO DE GUERRA - EJERCITO NACIONAL
        pi_arrOpciones.Add("393") 'MINISTERIO DE DEFENSA ARMADA NACIONAL
        pi_arrOpciones.Add("480") 'MINISTERIO DE DEFENSA NACIONAL - POLICIA NACIONAL

    End Sub

#End Region


End Class
