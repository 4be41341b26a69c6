Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Turns a password or code into the one-way form that is stored and compared (PERCLVENC,
''' authorisation codes) or used as a key: the SHA-256 of its UTF-8 text, in upper-case hex.
''' </summary>
Public Class EncClv

    Public Function EncripcionClave(ByVal isClave As String) As String
        Using oSha As SHA256 = SHA256.Create()
            Dim aHash As Byte() = oSha.ComputeHash(Encoding.UTF8.GetBytes(If(isClave, "")))
            Return BitConverter.ToString(aHash).Replace("-", "")
        End Using
    End Function

End Class
