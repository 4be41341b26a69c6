''' <summary>
''' PrisaDex's encryption (PrisaDex.Encripcion) under the name WE8Generales.Encripcion, reached
''' through an instance as the callers here and in the C# parts use it.
''' </summary>
Public Class Encripcion

    Public Function Encrypt(ByVal sTexto As String, ByVal sClave As String) As String
        Return PrisaDex.Encripcion.Encrypt(sTexto, sClave)
    End Function

    Public Function Decrypt(ByVal sCifrado As String, ByVal sClave As String, ByRef sError As String) As String
        Return PrisaDex.Encripcion.Decrypt(sCifrado, sClave, sError)
    End Function

End Class
