Imports System.IO

Namespace CsvFile

    ''' <summary>
    ''' Writes rows to a CSV file, one line a row, with the delimiter and quote of CsvFileCommon. A
    ''' value holding a special character, or leading or trailing spaces, is quoted, and the quotes
    ''' inside it are doubled.
    ''' </summary>
    Public Class CsvFileWriter
        Inherits CsvFileCommon
        Implements IDisposable

        Private Writer As StreamWriter

        Public Sub New(ByVal path As String)
            Writer = New StreamWriter(path)
        End Sub

        Public Sub WriteRow(ByVal columns As List(Of String))
            For i As Integer = 0 To columns.Count - 1
                If i > 0 Then Writer.Write(Delimiter)
                Writer.Write(Encode(If(columns(i), String.Empty)))
            Next
            Writer.WriteLine()
        End Sub

        Private Function Encode(ByVal value As String) As String
            If value.IndexOfAny(SpecialChars) = -1 AndAlso value.Trim() = value Then Return value
            Return Quote & value.Replace(Quote, Quote & Quote) & Quote
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Writer.Dispose()
        End Sub

    End Class

End Namespace
