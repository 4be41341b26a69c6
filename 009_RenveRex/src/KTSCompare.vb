''' <summary>
''' Provides three non-generic comparers that parse both values from their ToString text with the
''' current culture. KTSCompare sorts dates ascending, KTSCompareVal sorts decimals descending, and
''' KTSCompareDsc sorts dates descending. Unparsable values throw.
''' </summary>
Public Class KTSCompare
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim iX As DateTime, iY As DateTime
        iX = DateTime.Parse(x.ToString)
        iY = DateTime.Parse(y.ToString)
        Return iX.CompareTo(iY)
    End Function
End Class
Public Class KTSCompareVal
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim iX As Decimal, iY As Decimal
        iX = Decimal.Parse(x.ToString)
        iY = Decimal.Parse(y.ToString)
        ' Arguments are swapped, so larger values come first: 10 sorts before 2.
        Return iY.CompareTo(iX)
    End Function
End Class
Public Class KTSCompareDsc
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim iX As DateTime, iY As DateTime
        iX = DateTime.Parse(x.ToString)
        iY = DateTime.Parse(y.ToString)
        ' Arguments are swapped, so later dates come first.
        Return iY.CompareTo(iX)
    End Function
End Class
