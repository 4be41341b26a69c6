' Works out an employee's seniority between two dates as whole years, months and days, checks that
' seniority against a comparison rule, and maps a movement's type and key to a numbered escalafon
' group. ptCalculaDiferenciaFechas fills a caller-owned ArrayList with years, months and days, in
' that order. ptValidaAntiguedad reads that same three-slot layout back and compares it with a
' "years,months,days,sign" string, so the first must run before the second. ptConsultaEscalafon
' stands apart: it reads only positions 13 and 17 of a concept list and returns -1 when nothing
' matches.
Imports PrisaDex
Imports Trace

Partial Public Class OriginarRN

#Region "++++++++++++++++++++++++++++ Calculo de diferencia de fechas ++++++++++++++++++++++++++++"
    ''' <summary>
    ''' Devuelve un arreglo con los valores de diferencia de la antiguedad
    ''' donde la posicion 0 = años, 1 = meses y 2 days
    ''' </summary>
    ''' <param name="dtFechaInicial">Fecha inicial</param>
    ''' <param name="dtFechaFinal">Fecha final</param>
    ''' <param name="arrAntiguedad">Arreglo de antiguedad</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ptCalculaDiferenciaFechas(ByVal dtFechaInicial As Date, ByVal dtFechaFinal As Date, ByRef arrAntiguedad As ArrayList) As Boolean
        ' Used only when the day difference is negative, to hold the start date moved forward by
        ' the final years and months so the remaining days can be counted exactly.
        Dim dtFechaInicialAjustada As Date
        Dim iAños As Integer          ' almacena la diferencia de años
        Dim iDias As Integer          ' almacena la diferencia de días
        Dim iDifMeses As Integer      ' almacena la diferencia de meses, pero si es negativo entonces ya se convierte a positivo
        ' Built only for the trace message, as a two-digit "YY.MM.DD" text; the caller gets the
        ' numbers through the ArrayList instead.
        Dim sDifFechasEncontrada As String

        Try
            we7Trace.GetInstance.escribir(TiposTraza.TRAZA_INFORMACION, "ptCalculaDiferenciaFechas", "Entro")

            ' Raw day-of-month difference, which may be negative; a negative value means a month
            ' has to be borrowed below, and the real day count is then recomputed.
            iDias = DateAndTime.Day(dtFechaFinal) - DateAndTime.Day(dtFechaInicial)                                                                ' se calcula el valor de la diferencia de días
            iDifMeses = DateAndTime.DatePart("m", dtFechaFinal) - DateAndTime.DatePart("m", dtFechaInicial)                                         ' se calcula el valor de la diferencia de meses
            ' DateDiff with "yyyy" counts calendar-year boundaries crossed, not completed years,
            ' so this can be one too high until the month check below takes a year back.
            iAños = DateAndTime.DateDiff("yyyy", dtFechaInicial, dtFechaFinal)                                                                         ' se calcula el valor de la diferencia de años

            ' An incomplete last month (final day-of-month below the start day) means one fewer
            ' whole month has passed.
            If iDias < 0 Then iDifMeses = iDifMeses - 1                                                                            ' se ajusta los las diferencias de meses y años..

            ' A negative month count means the last year is not complete. For example, start on
            ' day 20 of month 3 and end on day 10 of month 1 five years later: days -10, months -2
            ' then -3 after the borrow, so months become 9 and years 4.
            If iDifMeses < 0 Then
                iDifMeses = 12 + iDifMeses
                iAños = iAños - 1
            End If

            ' When a month was borrowed, the day count cannot be a plain subtraction. The start
            ' date is advanced by the final years and months, and the days from there to the end
            ' are counted. In the example above, day 20 of month 12 plus 21 days reaches day 10 of
            ' month 1, giving 4 years, 9 months, 21 days.
            If iDias < 0 Then
                dtFechaInicialAjustada = dtFechaInicial.AddYears(iAños)
                ' AddMonths moves the day back to the last day of a shorter target month, so the
                ' counted days start from that adjusted date.
                dtFechaInicialAjustada = dtFechaInicialAjustada.AddMonths(iDifMeses)
                iDias = DateAndTime.DateDiff(DateInterval.Day, dtFechaInicialAjustada, dtFechaFinal)
            End If

            sDifFechasEncontrada = Format(iAños, "00") & "." & Format(iDifMeses, "00") & "." & Format(iDias, "00")
            we7Trace.GetInstance.escribir(TiposTraza.TRAZA_INFORMACION, "ptCalculaDiferenciaFechas", "sDifFechasEncontrada = " & sDifFechasEncontrada & " - Años.Meses.Dias")

            ' Any previous content of the caller's list is discarded. Positions 0, 1 and 2 always
            ' hold years, months and days, which ptValidaAntiguedad relies on.
            arrAntiguedad.Clear()
            arrAntiguedad.Add(iAños)
            arrAntiguedad.Add(iDifMeses)
            arrAntiguedad.Add(iDias)
            ' The result is True on every normal return; any failure is traced and rethrown
            ' instead of giving False.
            ptCalculaDiferenciaFechas = True

            we7Trace.GetInstance.escribir(TiposTraza.TRAZA_INFORMACION, "ptCalculaDiferenciaFechas", "Sale OK")

        Catch ex As Exception
            we7Trace.GetInstance.escribir(TiposTraza.TRAZA_INFORMACION, "ptCalculaDiferenciaFechas", "RTE: " & ex.Message)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Determina si la antiguedad corresponde a la condicion usione
    ''' </summary>
    ''' <param name="sCadenaValidacion">Cadena con los criterios de validación</param>
    ''' <param name="arrAntiguedad">Arreglo de antiguedad</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ptValidaAntiguedad(ByVal sCadenaValidacion As String, ByRef arrAntiguedad As ArrayList) As Boolean
        Dim bCondicionOk As Boolean

        Try
            bCondicionOk = False
            ' Expects the three-slot layout written by ptCalculaDiferenciaFechas. A list with
            ' fewer than three items, or a non-numeric item, raises an exception that is rethrown
            ' below.
            Dim iAnosAevaluar As Integer = Convert.ToInt32(arrAntiguedad.Item(0).ToString.Trim)
            Dim iMesesAevaluar As Integer = Convert.ToInt32(arrAntiguedad.Item(1).ToString.Trim)
            Dim iDiasAevaluar As Integer = Convert.ToInt32(arrAntiguedad.Item(2).ToString.Trim)

            ' The rule string must be "years,months,days,sign", for example "5,0,0,<". It needs at
            ' least four comma-separated parts, and the first three must parse as integers.
            Dim iAnosaValidar As Integer = Convert.ToInt32(sCadenaValidacion.Split(","c)(0))
            Dim iMesesaValidar As Integer = Convert.ToInt32(sCadenaValidacion.Split(","c)(1))
            Dim iDiasaValidar As Integer = Convert.ToInt32(sCadenaValidacion.Split(","c)(2))
            ' The sign is matched exactly as written, with no trimming, so a space around it falls
            ' into Case Else and the check fails.
            Dim sSignoValidacion As String = sCadenaValidacion.Split(","c)(3)

            ' Each case compares years first, then months, then days, so an earlier field decides
            ' the result whenever it differs.
            Select Case sSignoValidacion

                Case "="
                    If iAnosAevaluar.Equals(iAnosaValidar) And iMesesAevaluar.Equals(iMesesaValidar) And iDiasAevaluar.Equals(iDiasaValidar) Then
                        bCondicionOk = True
                    End If

                ' With seniority 4,9,21 and rule "5,0,0,<", the years 4 < 5 decide the result and
                ' months and days are never looked at: True.
                Case "<"
                    If iAnosAevaluar < iAnosaValidar Then
                        bCondicionOk = True
                    ElseIf iAnosAevaluar.Equals(iAnosaValidar) And iMesesAevaluar < iMesesaValidar Then
                        bCondicionOk = True
                    ElseIf iAnosAevaluar.Equals(iAnosaValidar) And iMesesAevaluar.Equals(iMesesaValidar) And iDiasAevaluar < iDiasaValidar Then
                        bCondicionOk = True
                    Else
                        bCondicionOk = False
                    End If

                ' With seniority 4,9,21 and rule "4,6,30,>", the years are equal and months 9 > 6,
                ' so the result is True even though 21 days is below 30.
                Case ">"
                    If iAnosAevaluar > iAnosaValidar Then
                        bCondicionOk = True
                    ElseIf iAnosAevaluar.Equals(iAnosaValidar) And iMesesAevaluar > iMesesaValidar Then
                        bCondicionOk = True
                    ElseIf iAnosAevaluar.Equals(iAnosaValidar) And iMesesAevaluar.Equals(iMesesaValidar) And iDiasAevaluar > iDiasaValidar Then
                        bCondicionOk = True
                    Else
                        bCondicionOk = False
                    End If


                ' Same chain as "<", with one more branch so that an exact match of all three
                ' fields also passes.
                Case "<="
                    If iAnosAevaluar < iAnosaValidar Then
                        bCondicionOk = True
                    ElseIf iAnosAevaluar.Equals(iAnosaValidar) And iMesesAevaluar < iMesesaValidar Then
                        bCondicionOk = True
                    ElseIf iAnosAevaluar.Equals(iAnosaValidar) And iMesesAevaluar.Equals(iMesesaValidar) And iDiasAevaluar < iDiasaValidar Then
                        bCondicionOk = True
                    ElseIf iAnosAevaluar.Equals(iAnosaValidar) And iMesesAevaluar.Equals(iMesesaValidar) And iDiasAevaluar.Equals(iDiasaValidar) Then
                        bCondicionOk = True
                    Else
                        bCondicionOk = False
                    End If

                ' Same chain as ">", plus the exact-match branch.
                Case ">="
                    If iAnosAevaluar > iAnosaValidar Then
                        bCondicionOk = True
                    ElseIf iAnosAevaluar.Equals(iAnosaValidar) And iMesesAevaluar > iMesesaValidar Then
                        bCondicionOk = True
                    ElseIf iAnosAevaluar.Equals(iAnosaValidar) And iMesesAevaluar.Equals(iMesesaValidar) And iDiasAevaluar > iDiasaValidar Then
                        bCondicionOk = True
                    ElseIf iAnosAevaluar.Equals(iAnosaValidar) And iMesesAevaluar.Equals(iMesesaValidar) And iDiasAevaluar.Equals(iDiasaValidar) Then
                        bCondicionOk = True
                    Else
                        bCondicionOk = False
                    End If

                ' An unrecognised sign is only traced; bCondicionOk stays False, so the rule fails
                ' without raising an error.
                Case Else
                    we7Trace.GetInstance.escribir(TiposTraza.TRAZA_INFORMACION, "ptValidaAntiguedad", "Error signo invalido para validar antiguedad")

            End Select

        Catch ex As Exception
            ' Errors from parsing or indexing reach the caller rather than turning into a False
            ' result.
            Throw ex
        End Try

        Return bCondicionOk

    End Function

    ''' <summary>
    ''' Devuelve el tipo dependiendo de la clave de mov y el estatus ORG.. 1=CD 2=Promocion 3=Sueldo 4=añosAntigueadad 5=Incentivo Cumplimiento 6=Incentivo Liquidación 7=Licencia  8=Entrega   -1=Sin cambio
    ''' </summary>
    ''' <param name="piConceptos"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ptConsultaEscalafon(ByVal piConceptos As ArrayList) As Integer

        ' -1 is what the caller gets for an unknown type, an unlisted key, or any error reading
        ' the list.
        Dim iNumeroEscalafon As Integer = -1
        Try

            ' Position 13 holds the movement type, matched after trimming and upper-casing. The
            ' list must have at least 18 items, because position 17 is read next.
            Select Case piConceptos(13).ToString.Trim.ToUpper()                 ' empieza con el tipo

                Case "CEXP"                                                     ' movimientos expedientes
                    ' The key at position 17 is reduced by one before matching, so every Case
                    ' value is the stored key minus one. For example, stored key 271 becomes 270
                    ' and gives 1.
                    Select Case Convert.ToInt32(piConceptos(17).ToString.Trim) - 1

                        Case 270                                                'DESCON.
                            iNumeroEscalafon = 1

                        Case 27, 29                                             ' cambio promoción y categoría
                            iNumeroEscalafon = 2

                        ' A key that appears in none of these lists leaves the result at -1.
                        Case 18, 19, 22, 23, 25, 40, 43, 44, 46, 47, 48, 49, 50, 51, 52, 53, 54, 55, 56, 57, 58, 59, 60, 61, 62, 63, 65, 66, 67, 68, 71, 72, 73, 74, 75, 77, 78, 79, 80, 82, 83, 85, 86, 88, 90, 91, 92, 94, 95, 96, 101, 102, 103, 104, 105, 106, 107, 108, 109, 110, 112, 113, 115, 116, 117, 118, 119, 120, 122, 124, 126, 131, 132, 133, 134, 135, 136, 137, 138, 139, 140, 142, 143, 144, 145, 146, 148, 149, 150, 151, 152, 153, 154, 157, 158, 159, 160, 161, 162, 163, 164, 166, 167, 168, 169, 170, 171, 172, 173, 174, 175, 176, 177, 178, 179, 181, 183, 184, 185, 186, 187, 188, 189, 190, 191, 192, 193, 194, 195, 196, 198, 199, 200, 202, 203, 204, 205, 206, 209, 210, 211, 212, 213, 214, 216, 217, 219, 220, 221, 222, 223, 224, 226, 228, 230, 232, 235, 236, 238, 239, 240, 241, 248, 249, 250, 251, 253, 254, 255, 256, 258, 259, 260, 261, 262, 263, 264, 265, 266, 268, 269, 271, 272, 273, 274, 275, 277, 278, 279, 280, 281, 283, 284, 285, 286, 288, 290, 294, 295, 296, 297, 298, 299, 300, 301, 302, 303, 304, 305, 306, 307, 308, 309, 310, 311, 312, 313, 314, 315, 316, 317, 318, 319, 320, 322, 323, 324, 325, 326, 327, 328, 329, 330, 331, 333, 334, 335, 336, 337, 340, 341, 342, 343, 344, 345, 346, 349, 350, 351, 352, 353, 355, 356, 357, 358, 359, 360, 361, 362, 363, 364, 367, 368, 369, 370, 371, 372, 373, 376, 378, 379, 380, 381, 382, 383, 384, 385, 386, 387, 389, 390, 391, 392, 393, 394, 395, 396, 397, 401, 402, 404, 406, 407, 408, 409, 411, 412, 413, 414, 415, 416, 417, 418, 419, 420, 424, 425, 426, 427, 429, 431, 432, 434, 435, 436, 437, 438, 439, 440, 441, 442, 443, 444, 445, 446, 447, 448, 449, 451, 452, 453, 455, 456, 457, 458, 459, 460, 461, 462, 463, 468, 469, 470, 471, 472, 473, 474, 475, 476, 477, 478, 480, 481, 482, 483, 484, 486, 490, 491, 492, 493, 495, 496, 497, 498, 499, 500, 501, 502, 503 ' bajas y reingresos,promosiones y reclasificaciones
                            iNumeroEscalafon = 3

                        ' Stored keys 1, 40, 43 and so on (one more than each listed value) give
                        ' 4.
                        Case 0, 39, 42, 69, 70, 114, 125, 128, 165, 182, 208, 234, 242, 243, 244, 245, 252, 267, 282, 339, 348, 374, 405, 410, 422, 423, 465, 479, 489
                            iNumeroEscalafon = 4

                        Case 41, 45, 64, 76, 81, 84, 87, 89, 93, 97, 98, 99, 111, 121, 123, 127, 129, 130, 147, 155, 156, 180, 197, 201, 207, 215, 218, 225, 227, 229, 231, 233, 237, 246, 247, 257, 276, 287, 289, 293, 321, 332, 338, 347, 354, 365, 366, 375, 377, 388, 398, 399, 400, 403, 430, 433, 450, 454, 464, 487, 488, 494 ' Comisiones y descuentos.
                            iNumeroEscalafon = 6

                        Case 31, 33                                             ' Sanciones y amonestaciones
                            iNumeroEscalafon = 7

                        Case 35, 100                                            'Entregas de documentacion
                            iNumeroEscalafon = 8

                        ' Under CEXP the values that can come out are 1 to 4 and 6 to 13.
                        Case 1, 2, 485                                          'Incentivos liquidacion (se paga en quincena 1 del periodo entrante, porque por default es el pago).
                            iNumeroEscalafon = 9

                        Case 141
                            iNumeroEscalafon = 10

                        Case 291
                            iNumeroEscalafon = 11

                        Case 428, 466, 467
                            iNumeroEscalafon = 12

                        Case 292, 421
                            iNumeroEscalafon = 13

                    End Select

                ' The same minus-one shift applies here. For example, stored key 44 becomes 43 and
                ' gives 1, and stored key 45 becomes 44 and gives 11.
                Case "ORG"                                                      ' movimientos de org
                    Select Case Convert.ToInt32(piConceptos(17).ToString.Trim) - 1

                        Case 43
                            iNumeroEscalafon = 1                                ' licencia incapacidad..

                        Case 1, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 16, 17, 18, 19, 20, 23, 24, 26, 27, 28, 29, 30, 34, 35, 36, 38, 39, 41, 45, 47, 49, 50, 51, 52, 54, 55, 56, 59, 63, 64, 65, 66, 67, 68, 69
                            iNumeroEscalafon = 3                                ' seccion, tabulador, cambio salario, categoria, promocion, reajuste salario, cambio de nombre, cambio ubucacion, depto, puesto, segundo turno

                        ' Under ORG the values that can come out are 1, 3, 4, 6 and 11. Any other
                        ' key, or any type other than CEXP or ORG, returns -1.
                        Case 21, 25, 33, 37, 42, 46, 48, 53, 57, 58, 70
                            iNumeroEscalafon = 4

                        Case 0, 2, 14, 15, 22, 31, 32, 40, 60, 61, 62                               ' se toman como incapacidades (se en trega doc. al terminar el periodo y se paga  en quincena 2 o automaticamente 1 si es pago trimestal.)
                            iNumeroEscalafon = 6

                        Case 44                                                 'Entrega documentacion
                            iNumeroEscalafon = 11

                    End Select

            End Select                                                              ' se selecciona el tipo

            Return iNumeroEscalafon                                                 ' se asigna la secuencia del escalafon calculado

        Catch ex As Exception

            ' A list that is too short, or a key that is not numeric, is not traced or rethrown.
            ' It returns -1 just like an unmatched key, so the caller cannot tell the two cases
            ' apart.
            Return iNumeroEscalafon

        End Try

    End Function

#End Region

End Class
