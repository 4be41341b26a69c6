Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' AES encryption of a text with a key text: the same text and key always give the same Base64
''' string, so stored values can be compared.
''' </summary>
Public Class Encripcion

    Public Shared Function Encrypt(ByVal sTexto As String, ByVal sClave As String) As String
        Using oAes As Aes = crearAes(sClave), oCifrador As ICryptoTransform = oAes.CreateEncryptor()
            Dim aTexto As Byte() = Encoding.UTF8.GetBytes(sTexto)
            Return Convert.ToBase64String(oCifrador.TransformFinalBlock(aTexto, 0, aTexto.Length))
        End Using
    End Function

    Public Shared Function Decrypt(ByVal sCifrado As String, ByVal sClave As String, ByRef sError As String) As String
        Try
            Using oAes As Aes = crearAes(sClave), oDescifrador As ICryptoTransform = oAes.CreateDecryptor()
                Dim aCifrado As Byte() = Convert.FromBase64String(sCifrado)
                Return Encoding.UTF8.GetString(oDescifrador.TransformFinalBlock(aCifrado, 0, aCifrado.Length))
            End Using
        Catch ex As Exception
            sError = ex.Message
            Return ""
        End Try
    End Function

    Private Shared Function crearAes(ByVal sClave As String) As Aes
        Dim oAes As Aes = Aes.Create()
        Dim aClave As Byte() = Encoding.UTF8.GetBytes(sClave)
        Using oSha As SHA256 = SHA256.Create(), oMd5 As MD5 = MD5.Create()
            oAes.Key = oSha.ComputeHash(aClave)
            oAes.IV = oMd5.ComputeHash(aClave)
        End Using
        Return oAes
    End Function

End Class
