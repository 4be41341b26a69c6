' Stand-in for IDAutomation's linear barcode control (IDAutomation.Windows.Forms.LinearBarCode),
' which no registry serves. Only the members the code calls; the image is drawn by ZXing.Net.
Imports System.Drawing
Imports System.Drawing.Imaging

Namespace IDAutomation.Windows.Forms.LinearBarCode

    Public Enum Symbologies
        Code128a
    End Enum

    Public Enum Resolutions
        Screen
        Custom
    End Enum

    Public Class Barcode
        Public Property SymbologyID As Symbologies = Symbologies.Code128a
        Public Property DataToEncode As String = ""
        Public Property Resolution As Resolutions = Resolutions.Screen
        Public Property ResolutionCustomDPI As Integer = 96
        Private oImagen As Bitmap

        ''' <summary>Draws the barcode image for DataToEncode at the chosen resolution.</summary>
        Public Sub RefreshImage()
            Dim iDPI As Integer = If(Resolution = Resolutions.Custom, ResolutionCustomDPI, 96)
            Dim oWriter As New ZXing.BarcodeWriter() With {
                .Format = ZXing.BarcodeFormat.CODE_128,
                .Options = New ZXing.Common.EncodingOptions() With {.Height = iDPI, .Margin = 10, .PureBarcode = False}}
            oImagen = oWriter.Write(DataToEncode)
            oImagen.SetResolution(iDPI, iDPI)
        End Sub

        Public Sub SaveImageAs(ByVal fileName As String, ByVal imageFormat As ImageFormat)
            If oImagen Is Nothing Then RefreshImage()
            oImagen.Save(fileName, imageFormat)
        End Sub
    End Class

End Namespace
