Imports System.Drawing
Imports ZXing

''' <summary>
''' Reads the barcode in a picture of an identity document (the PDF417 on the back of a Colombian
''' cédula, or a plain 1D/2D code holding the number) and answers the document number in
''' RESPUESTA/CONTENIDO/CC. The decoding is ZXing.Net's.
''' </summary>
Public Class BareReader

    ' Where the cédula's PDF417 holds the document number (10 digits, zero-padded).
    Private Const POS_CEDULA As Integer = 48
    Private Const LARGO_CEDULA As Integer = 10

    Public Function getInformacionCodigoBarras(ByRef sPath As String) As XmlDocument
        Dim xRta As New XmlDocument()
        Try
            Dim oResultado As Result
            ' Read through a stream: Mono maps the Windows path for File, not for GDI+.
            Using oArchivo As IO.Stream = IO.File.OpenRead(sPath), oImagen As New Bitmap(oArchivo)
                Dim oLector As New BarcodeReader()
                oLector.Options.TryHarder = True
                oLector.AutoRotate = True
                oResultado = oLector.Decode(oImagen)
            End Using
            If oResultado Is Nothing OrElse String.IsNullOrEmpty(oResultado.Text) Then
                xRta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>No se encontró código de barras</DESCRIPCION></RESPUESTA>")
                Return xRta
            End If
            Dim sCC As String = numeroDocumento(oResultado)
            If sCC = "" Then
                xRta.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESCRIPCION>El código no trae número de documento</DESCRIPCION></RESPUESTA>")
                Return xRta
            End If
            xRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION><CONTENIDO><CC/></CONTENIDO></RESPUESTA>")
            xRta.SelectSingleNode("/RESPUESTA/CONTENIDO/CC").InnerText = sCC
        Catch ex As Exception
            xRta.LoadXml("<RESPUESTA><ERROR>99</ERROR><DESCRIPCION/></RESPUESTA>")
            xRta.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText = ex.Message
        End Try
        Return xRta
    End Function

    Private Function numeroDocumento(ByVal oResultado As Result) As String
        Dim sTexto As String = oResultado.Text
        If oResultado.BarcodeFormat = BarcodeFormat.PDF_417 AndAlso sTexto.Length >= POS_CEDULA + LARGO_CEDULA Then
            Dim sNumero As String = sTexto.Substring(POS_CEDULA, LARGO_CEDULA)
            If sNumero.All(AddressOf Char.IsDigit) Then Return sNumero.TrimStart("0"c)
        End If
        Dim sDigitos As String = New String(sTexto.Where(AddressOf Char.IsDigit).ToArray())
        Return sDigitos.TrimStart("0"c)
    End Function

End Class
