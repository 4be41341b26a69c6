Imports PrisaDex
Public Class Predefinida

    Private gsIdKatios As String
    Private gsConexion As String

    Public Sub New(ByVal isConexion As String, ByVal isIdKatios As String)
        gsConexion = isConexion
        gsIdKatios = isIdKatios
    End Sub

    ''' <summary>
    ''' Lists every Predefinidas row for the IdKatios passed in, ignoring gsIdKatios; quotes are
    ''' doubled and FOR XML AUTO returns the rows as XML elements.
    ''' </summary>
    Function Lista(ByVal isIdkatios As String) As System.Xml.XmlDocument
        Dim liRes As Long = 0
        Dim lsDesc As String
        Dim osGsql As New GSQL(gsConexion)
        Dim lsSql As String
        lsSql = "SELECT * FROM Predefinidas WHERE IDKATIOS ='" & Replace(isIdkatios, "'", "''") & "' " & "  FOR XML AUTO"
        Dim loDatos As System.Xml.XmlDocument
        loDatos = osGsql.sql_SeleccionRegistros(lsSql, liRes, lsDesc)
        Return loDatos
    End Function

End Class
