''' <summary>
''' Counts days between two dates on a 360-day calendar of 30-day months, negating the count when
''' the end precedes the start. CheckDays adjusts the day numbers. With pNASD True (the default), a
''' start on February's last day or on a 31st becomes 30, and a 31st end becomes 30 only when the
''' start is then at least 30. With False, every 31 becomes 30. Within one month the count is end
''' minus start, floored at 0. Otherwise it is (30 - start) + 30 per whole month between + end, so
''' day 15 of month 1 to day 10 of month 3 gives 15 + 30 + 10 = 55.
''' </summary>
Public Class Days360

    Public Function Days360(ByVal pDateFrom As Date, ByVal pDateTo As Date) As Integer

        Return Days360(pDateFrom, pDateTo, True)

    End Function

    Public Function Days360(ByVal pDateFrom As Date, ByVal pDateTo As Date, ByVal pNASD As Boolean) As Integer

        Dim lDaysFrom As Object
        Dim lDaysTo As Object
        Dim lDaysCount As Object
        Dim lbNegative As Boolean = False
        Dim lDateAux As Date

        If pDateTo < pDateFrom Then
            lbNegative = True
            lDateAux = pDateFrom
            pDateFrom = pDateTo
            pDateTo = lDateAux
        End If


        '*------------------------------------------
        '* Cálculo del número de días
        '*------------------------------------------

        lDaysFrom = pDateFrom.Day
        lDaysTo = pDateTo.Day
        CheckDays(pDateFrom, pDateTo, lDaysFrom, lDaysTo, pNASD)
        If IsSameMonth(pDateFrom, pDateTo) Then

            '* La fecha1 y la fecha2 tienen el mismo mes
            lDaysCount = lDaysTo - lDaysFrom

            If lDaysCount < 0 Then lDaysCount = 0
            If lbNegative Then lDaysCount = lDaysCount * -1

            Return lDaysCount

        Else

            '* Meses distintos
            lDaysCount = (30 - lDaysFrom) + DaysFullMonth(pDateFrom, pDateTo) + lDaysTo

            If lDaysCount < 0 Then lDaysCount = 0
            If lbNegative Then lDaysCount = lDaysCount * -1

            Return lDaysCount

        End If

    End Function

    Private Function DaysFullMonth(ByVal pDateFrom As Date, ByVal pDateTo As Date) As Integer

        '* Días que tienen entre medio

        Dim lDays As Integer

        lDays = ((pDateTo.Month - pDateFrom.Month) - 1) * 30 + (pDateTo.Year - pDateFrom.Year) * 360

        If lDays < 0 Then lDays = 0

        Return lDays

    End Function

    Private Function IsSameMonth(ByVal pDateFrom As Date, ByVal pDateTo As Date) As Boolean

        Return pDateFrom.Month = pDateTo.Month AndAlso pDateFrom.Year = pDateTo.Year

    End Function

    Private Function CheckDays(ByVal pDateFrom As Date, ByVal pDateTo As Date, ByRef pDayFrom As Integer, ByRef pDayTo As Integer, ByVal pNASD As Boolean)

        If pNASD Then

            If (LastDayOfMonth(pDateFrom) AndAlso pDateFrom.Month = 2) = True Then pDayFrom = 30
            If pDayTo = 31 AndAlso pDayFrom >= 30 Then pDayTo = 30
            If pDayFrom = 31 Then pDayFrom = 30

        Else

            If pDayFrom = 31 Then pDayFrom = 30
            If pDayTo = 31 Then pDayTo = 30

        End If

    End Function

    Private Function LastDayOfMonth(ByVal pdate As Date)

        Return pdate.AddDays(1).Month = pdate.Month + 1

    End Function

End Class
