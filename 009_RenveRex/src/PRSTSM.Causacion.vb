' What CausacionMX sets on a promoter credit it creates.
Partial Public Class PRSTSM

    ''' <summary>The loan's credit line; addPrestamos and prestamos_upd store Linea empty.</summary>
    Public Property Linea As String

End Class
