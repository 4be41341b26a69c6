Imports Fachada
Imports WE7EncCLV
Imports wnvhtmltopdf
Imports ElraZo
Imports Trace
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Drawing.Color
Imports System.Web

Namespace CsvFile

    ''' <summary>
    ''' Delimiter and Quote read and write slots 0 and 1 of SpecialChars, so changing either
    ''' property also changes that shared array. CR and LF stay fixed in slots 2 and 3.
    ''' </summary>
    Public MustInherit Class CsvFileCommon

        ''' <summary>
        ''' New Char(3) declares an upper bound of 3, giving four slots, all filled here.
        ''' </summary>
        Protected SpecialChars As Char() = New Char(3) {","c, """"c, ControlChars.Cr, ControlChars.Lf}

        Private Const DelimiterIndex As Integer = 0   '// 0 = Comma (Excel format)
        Private Const QuoteIndex As Integer = 1       '// 1 = Double-quote

        '// Delimiter character (Default ",")
        Public Property Delimiter As Char
            Get
                Return SpecialChars(DelimiterIndex)
            End Get
            Set(ByVal value As Char)
                SpecialChars(DelimiterIndex) = value
            End Set
        End Property

        '// Quote character (Default """)
        Public Property Quote As Char
            Get
                Return SpecialChars(QuoteIndex)
            End Get
            Set(ByVal value As Char)
                SpecialChars(QuoteIndex) = value
            End Set
        End Property

    End Class

End Namespace
