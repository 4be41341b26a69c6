' Stand-in for mXparser's Expression (org.mariuszgromada.math.mxparser), which no registry here
' serves. Only the members the code calls: an arithmetic expression of numbers, + - * / ^ and
' parentheses is evaluated; a malformed one gives NaN, as mXparser does.
Imports System.Globalization

Namespace org.mariuszgromada.math.mxparser

    Public Class Expression
        Private ReadOnly sTexto As String
        Private iPos As Integer

        Public Sub New(ByVal expressionString As String)
            sTexto = If(expressionString, "").Replace(" ", "")
        End Sub

        Public Function calculate() As Double
            Try
                iPos = 0
                Dim dValor As Double = suma()
                If iPos <> sTexto.Length Then Return Double.NaN
                Return dValor
            Catch ex As FormatException
                Return Double.NaN
            End Try
        End Function

        Private Function suma() As Double
            Dim d As Double = producto()
            While iPos < sTexto.Length AndAlso (sTexto(iPos) = "+"c OrElse sTexto(iPos) = "-"c)
                Dim c As Char = sTexto(iPos)
                iPos += 1
                If c = "+"c Then d += producto() Else d -= producto()
            End While
            Return d
        End Function

        Private Function producto() As Double
            Dim d As Double = potencia()
            While iPos < sTexto.Length AndAlso (sTexto(iPos) = "*"c OrElse sTexto(iPos) = "/"c)
                Dim c As Char = sTexto(iPos)
                iPos += 1
                If c = "*"c Then d *= potencia() Else d /= potencia()
            End While
            Return d
        End Function

        Private Function potencia() As Double
            Dim d As Double = unario()
            If iPos < sTexto.Length AndAlso sTexto(iPos) = "^"c Then
                iPos += 1
                d = System.Math.Pow(d, potencia())
            End If
            Return d
        End Function

        Private Function unario() As Double
            If iPos >= sTexto.Length Then Throw New FormatException()
            If sTexto(iPos) = "-"c Then iPos += 1 : Return -unario()
            If sTexto(iPos) = "+"c Then iPos += 1 : Return unario()
            If sTexto(iPos) = "("c Then
                iPos += 1
                Dim d As Double = suma()
                If iPos >= sTexto.Length OrElse sTexto(iPos) <> ")"c Then Throw New FormatException()
                iPos += 1
                Return d
            End If
            Dim iInicio As Integer = iPos
            While iPos < sTexto.Length AndAlso (Char.IsDigit(sTexto(iPos)) OrElse sTexto(iPos) = "."c)
                iPos += 1
            End While
            Return Double.Parse(sTexto.Substring(iInicio, iPos - iInicio), NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
