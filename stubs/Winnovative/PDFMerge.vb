' Stand-in for Winnovative's PDF merge library (Winnovative.PDFMerge.PDFMerge), which no registry
' serves. Only the members the code calls; the merging is done by PDFsharp.
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace Winnovative.PDFMerge

    Public Class PDFMerge
        Public Property LicenseKey As String
        Private ReadOnly aArchivos As New List(Of String)

        Public Sub AppendPDFFile(ByVal pdfFilePath As String)
            aArchivos.Add(pdfFilePath)
        End Sub

        ''' <summary>Writes every appended PDF's pages, in the order appended, into one file.</summary>
        Public Sub SaveMergedPDFToFile(ByVal outFile As String)
            Using oSalida As New PdfDocument()
                For Each sArchivo As String In aArchivos
                    Using oEntrada As PdfDocument = PdfReader.Open(sArchivo, PdfDocumentOpenMode.Import)
                        For Each oPagina As PdfPage In oEntrada.Pages
                            oSalida.AddPage(oPagina)
                        Next
                    End Using
                Next
                oSalida.Save(outFile)
            End Using
        End Sub
    End Class

End Namespace
