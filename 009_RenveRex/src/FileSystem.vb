' Runs a lookup on the FileSystem table and returns the matching rows as XML from the database.
' Set Tipo, XPath and Producto first, then call Lista. The connection string and IdKatios come
' from the constructor.
Imports System.Web
Imports System.Xml

Public Class FileSystem

    Private gsConexion As String
    Private gsIdKatios As String

    #Region "Propiedades"
    Private asTipo As String
    Public Property Tipo As String
        Get
            Return asTipo
        End Get
        Set(ByVal Value As String)
            asTipo = Value
        End Set
    End Property

    Private asXpath As String
    Public Property XPath As String
        Get
            Return asXpath
        End Get
        Set(ByVal Value As String)
            asXpath = Value
        End Set
    End Property

    Dim asProducto As String
    Public Property Producto As String
        Get
            Return asProducto
        End Get
        Set(ByVal Value As String)
            asProducto = Value
        End Set
    End Property

    #End Region
    Public Sub New(ByVal isConexion As String, ByVal isIdKatios As String)
        gsConexion = isConexion
        gsIdKatios = isIdKatios
    End Sub

    Public Function Lista() As XmlDocument
        Dim oGsql As GSQL = New GSQL(gsConexion)
        Dim sqlstr As String

        ' The "PERSONAL" type matches XPath against IDUsuario and ignores Producto. Any other Tipo
        ' filters by IDKATIOS and Producto, and matches XPath against ctivo.
        If asTipo = "PERSONAL" Then
            ' Each value has its single quotes doubled before it goes into a quoted SQL literal,
            ' so O'Neil becomes O''Neil.
            sqlstr = "SELECT * FROM FileSystem  WHERE acceso ='" & Replace(asTipo, "'", "''") & "' and IDUsuario ='" & Replace(asXpath, "'", "''") & "'  FOR XML AUTO"
        Else
            sqlstr = "SELECT * FROM FileSystem  WHERE acceso ='" & Replace(asTipo, "'", "''") & "' and  IDKATIOS ='" & Replace(gsIdKatios, "'", "''") & "' and NProducto='" & Replace(asProducto, "'", "''") & "' and ctivo ='" & Replace(asXpath, "'", "''") & "'  FOR XML AUTO"
        End If

        Return oGsql.sql_SeleccionRegistros(sqlstr, 0, "")
    End Function

End Class
