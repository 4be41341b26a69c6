''' <summary>
''' Writes an amount in Spanish words, as the payment certificates print it under NLETRAS: the
''' whole part followed by the unit and, when there is one, "con" and the fraction followed by the
''' fraction unit. For example 1062500 with "peso" and "centavo" gives
''' "UN MILLON SESENTA Y DOS MIL QUINIENTOS PESOS".
''' </summary>
Public Class clsNumerosALetras

    Public Enum eSexo
        Masculino
        Femenino
    End Enum

    Private Shared ReadOnly Unidades As String() = {"", "uno", "dos", "tres", "cuatro", "cinco", "seis", "siete", "ocho", "nueve",
        "diez", "once", "doce", "trece", "catorce", "quince", "dieciseis", "diecisiete", "dieciocho", "diecinueve",
        "veinte", "veintiuno", "veintidos", "veintitres", "veinticuatro", "veinticinco", "veintiseis", "veintisiete", "veintiocho", "veintinueve"}
    Private Shared ReadOnly Decenas As String() = {"", "", "", "treinta", "cuarenta", "cincuenta", "sesenta", "setenta", "ochenta", "noventa"}
    Private Shared ReadOnly Centenas As String() = {"", "ciento", "doscient", "trescient", "cuatrocient", "quinient", "seiscient", "setecient", "ochocient", "novecient"}

    ''' <summary>
    ''' iCaso 0 gives capitals, any other value small letters. iDecimales is the number of digits of
    ''' the fraction (2 for centavos); the fraction is rounded to them.
    ''' </summary>
    Public Function Numero2Letra(ByVal dNumero As Double, ByVal iCaso As Integer, ByVal iDecimales As Integer,
                                 ByVal sUnidad As String, ByVal sFraccion As String,
                                 ByVal eSexoUnidad As eSexo, ByVal eSexoFraccion As eSexo) As String
        Dim dValor As Decimal = Math.Round(Math.Abs(CDec(dNumero)), iDecimales)
        Dim lEntero As Long = CLng(Math.Truncate(dValor))
        Dim lFraccion As Long = CLng((dValor - lEntero) * CDec(10 ^ iDecimales))
        Dim sTexto As String = Cantidad(lEntero, eSexoUnidad, sUnidad)
        If lFraccion > 0 Then sTexto &= " con " & Cantidad(lFraccion, eSexoFraccion, sFraccion)
        If dNumero < 0 Then sTexto = "menos " & sTexto
        If iCaso = 0 Then Return sTexto.ToUpper()
        Return sTexto
    End Function

    ' The number in words before its unit: "un peso", "veintiun pesos", "un millon de pesos".
    Private Function Cantidad(ByVal lNumero As Long, ByVal eSexoUnidad As eSexo, ByVal sUnidad As String) As String
        Dim sTexto As String = Letras(lNumero, eSexoUnidad = eSexo.Femenino)
        If sUnidad = "" Then Return sTexto
        If lNumero >= 1000000 AndAlso lNumero Mod 1000000 = 0 Then sTexto &= " de"
        If lNumero <> 1 Then sUnidad = Plural(sUnidad)
        Return sTexto & " " & sUnidad
    End Function

    Private Function Letras(ByVal lNumero As Long, ByVal bFemenino As Boolean) As String
        If lNumero = 0 Then Return "cero"
        Dim lMillones As Long = lNumero \ 1000000
        Dim iMiles As Integer = CInt((lNumero Mod 1000000) \ 1000)
        Dim iResto As Integer = CInt(lNumero Mod 1000)
        Dim lPartes As New List(Of String)
        If lMillones = 1 Then
            lPartes.Add("un millon")
        ElseIf lMillones > 1 Then
            lPartes.Add(Letras(lMillones, False) & " millones")
        End If
        If iMiles = 1 Then
            lPartes.Add("mil")
        ElseIf iMiles > 1 Then
            lPartes.Add(HastaMil(iMiles, bFemenino) & " mil")
        End If
        If iResto > 0 Then lPartes.Add(HastaMil(iResto, bFemenino))
        Return String.Join(" ", lPartes)
    End Function

    ' 1 to 999, with "un"/"una" where the number stands before a noun.
    Private Function HastaMil(ByVal iNumero As Integer, ByVal bFemenino As Boolean) As String
        Dim iCentena As Integer = iNumero \ 100
        Dim iDecena As Integer = iNumero Mod 100
        Dim sTexto As String = ""
        If iNumero = 100 Then Return "cien"
        If iCentena > 0 Then sTexto = Centenas(iCentena) & If(iCentena = 1, "", If(bFemenino, "as", "os"))
        If iDecena > 0 Then
            Dim sDecena As String
            If iDecena < 30 Then
                sDecena = Unidades(iDecena)
            Else
                sDecena = Decenas(iDecena \ 10)
                If iDecena Mod 10 > 0 Then sDecena &= " y " & Unidades(iDecena Mod 10)
            End If
            If iDecena Mod 10 = 1 AndAlso iDecena <> 11 Then
                sDecena = sDecena.Substring(0, sDecena.Length - 1) & If(bFemenino, "a", "")
            End If
            sTexto = (sTexto & " " & sDecena).Trim()
        End If
        Return sTexto
    End Function

    Private Function Plural(ByVal sPalabra As String) As String
        If "aeiou".IndexOf(Char.ToLower(sPalabra(sPalabra.Length - 1))) >= 0 Then Return sPalabra & "s"
        Return sPalabra & "es"
    End Function

End Class
