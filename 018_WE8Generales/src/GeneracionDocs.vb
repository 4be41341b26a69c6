Imports System.IO
Imports RenveRex

''' <summary>
''' Generacion de documentos de una empresa (la de su FRNLorrinix): generarPDFdesdeArchivo escribe
''' el HTML dado como PDF en la ruta pedida, creando su carpeta, y devuelve esa ruta, o "Error" si
''' no pudo (como guardar_pdf_adjunto), para que la notificacion adjunte el archivo.
''' </summary>
Public Class GeneracionDocs

    Private ReadOnly goFrnLorrinix As FRNLorrinix

    Public Sub New(ByVal oFrnLorrinix As FRNLorrinix)
        goFrnLorrinix = oFrnLorrinix
    End Sub

    Public Function generarPDFdesdeArchivo(ByVal sHtml As String, ByVal sPathPdf As String) As String
        Try
            Dim sCarpeta As String = Path.GetDirectoryName(Path.GetFullPath(sPathPdf))
            If Not Directory.Exists(sCarpeta) Then Directory.CreateDirectory(sCarpeta)
            Dim oPdfConverter As New Winnovative.PdfConverter
            oPdfConverter.SavePdfFromHtmlStringToFile(sHtml, sPathPdf)
            Return sPathPdf
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(0, "generarPDFdesdeArchivo", "Error: " & ex.Message)
            Return "Error"
        End Try
    End Function

End Class
