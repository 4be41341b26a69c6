Imports System.Globalization
Imports System.Threading

' Runs a step under es-CO (day-first dates, decimal comma) and puts the thread's culture back.
Friend Module CulturaDiaMesAnio

    Friend Sub EnCulturaDiaMesAnio(ByVal paso As Action)
        Dim oCultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            Thread.CurrentThread.CurrentCulture = New CultureInfo("es-CO")
            paso()
        Finally
            Thread.CurrentThread.CurrentCulture = oCultura
        End Try
    End Sub

End Module
