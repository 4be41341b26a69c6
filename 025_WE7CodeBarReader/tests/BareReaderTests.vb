Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports WE7CodeBarReader
Imports Xunit
Imports ZXing

Public Class BareReaderTests

    Private Function imagenCon(ByVal eFormato As BarcodeFormat, ByVal sTexto As String) As String
        Dim oEscritor As New BarcodeWriter() With {.Format = eFormato}
        oEscritor.Options.Width = 600
        oEscritor.Options.Height = 300
        oEscritor.Options.Margin = 10
        Dim sPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".png")
        Using oImagen As Bitmap = oEscritor.Write(sTexto)
            oImagen.Save(sPath, ImageFormat.Png)
        End Using
        Return sPath
    End Function

    <Fact>
    Public Sub LeeElNumeroDeLaCedulaEnElPdf417()
        ' The cédula's PDF417 holds the 10-digit number, zero-padded, from position 48.
        Dim sContenido As String = New String("X"c, 48) & "0012345678" & "PEREZ                  GOMEZ                  "
        Dim sPath As String = imagenCon(BarcodeFormat.PDF_417, sContenido)
        Try
            Dim xRta As XmlDocument = New BareReader().getInformacionCodigoBarras(sPath)
            Assert.Equal("0", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
            Assert.Equal("12345678", xRta.SelectSingleNode("/RESPUESTA/CONTENIDO/CC").InnerText)
        Finally
            File.Delete(sPath)
        End Try
    End Sub

    <Fact>
    Public Sub SinCodigoDaError()
        Dim sPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".png")
        Using oImagen As New Bitmap(200, 100)
            Using g As Graphics = Graphics.FromImage(oImagen)
                g.Clear(Color.White)
            End Using
            oImagen.Save(sPath, ImageFormat.Png)
        End Using
        Try
            Assert.Equal("1", New BareReader().getInformacionCodigoBarras(sPath).SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Finally
            File.Delete(sPath)
        End Try
    End Sub

End Class
