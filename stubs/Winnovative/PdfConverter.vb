' Stand-in for Winnovative's HTML-to-PDF converter (Winnovative.PdfConverter), which no registry
' serves. Only the members the code calls; the PDF is written by Debian's wkhtmltopdf.
Imports System.Diagnostics
Imports System.IO

Namespace Winnovative

    Public Enum PdfPageSize
        A4
        Letter
    End Enum

    Public Enum PdfCompressionLevel
        Normal
    End Enum

    Public Class PdfDocumentOptions
        Public Property PdfPageSize As PdfPageSize = PdfPageSize.A4
        Public Property PdfCompressionLevel As PdfCompressionLevel = PdfCompressionLevel.Normal
        Public Property ShowHeader As Boolean
        Public Property ShowFooter As Boolean
        Public Property AutoSizePdfPage As Boolean = True
        Public Property JpegCompressionEnabled As Boolean = True
        Public Property EmbedFonts As Boolean
        Public Property GenerateSelectablePdf As Boolean = True
        ''' <summary>Margins in points.</summary>
        Public Property TopMargin As Single
        Public Property RightMargin As Single
        Public Property LeftMargin As Single
        Public Property BottomMargin As Single
    End Class

    Public Class PdfConverter
        Public Property LicenseKey As String
        Public ReadOnly Property PdfDocumentOptions As New PdfDocumentOptions

        Public Sub SavePdfFromHtmlStringToFile(ByVal htmlString As String, ByVal outFile As String)
            SavePdfFromHtmlStringToFile(htmlString, outFile, Nothing)
        End Sub

        ''' <summary>Writes the HTML as a PDF file; a base URL resolves the page's relative links.</summary>
        Public Sub SavePdfFromHtmlStringToFile(ByVal htmlString As String, ByVal outFile As String, ByVal baseURL As String)
            Dim sHtml As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".html")
            ' The code writes Windows paths; MONO_IOMAP maps them for Mono, not for wkhtmltopdf.
            If Path.DirectorySeparatorChar = "/"c Then outFile = outFile.Replace("\"c, "/"c)
            If Not String.IsNullOrEmpty(baseURL) Then htmlString = "<base href=""" & baseURL & """/>" & htmlString
            File.WriteAllText(sHtml, htmlString, Text.Encoding.UTF8)
            Try
                Dim o As PdfDocumentOptions = PdfDocumentOptions
                Dim mm = Function(pt As Single) (pt * 25.4 / 72).ToString("0.##", Globalization.CultureInfo.InvariantCulture) & "mm"
                Dim args As String = "--quiet --encoding utf-8 --enable-local-file-access -s " & o.PdfPageSize.ToString() &
                    " -T " & mm(o.TopMargin) & " -B " & mm(o.BottomMargin) & " -L " & mm(o.LeftMargin) & " -R " & mm(o.RightMargin)
                If Not o.AutoSizePdfPage Then args &= " --disable-smart-shrinking"
                args &= " """ & sHtml & """ """ & outFile & """"
                Dim psi As New ProcessStartInfo("wkhtmltopdf", args) With {.UseShellExecute = False, .RedirectStandardError = True, .CreateNoWindow = True}
                psi.EnvironmentVariables("QT_QPA_PLATFORM") = "offscreen"
                Using p As Process = Process.Start(psi)
                    Dim sErr As String = p.StandardError.ReadToEnd()
                    p.WaitForExit()
                    If p.ExitCode <> 0 OrElse Not File.Exists(outFile) Then
                        Throw New Exception("wkhtmltopdf: " & sErr)
                    End If
                End Using
            Finally
                File.Delete(sHtml)
            End Try
        End Sub
    End Class

End Namespace
