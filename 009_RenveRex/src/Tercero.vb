Imports PrisaDex
Imports System.Xml.XPath
Imports System.Web
Imports System.Xml
Imports System.Web.OutputCacheModule
Imports wnvhtmltopdf
Imports System.Xml.Serialization
Imports wnvpdfmerge
Imports System.Security.Cryptography.X509Certificates
''' <summary>
''' Reads the records linked to one IdKatios, on a connection string the caller supplies.
''' </summary>
Public Class Tercero
    Private gsConexion As String
    Private gsIdKatios As String
    Public Sub New(ByVal isConexion As String, ByVal isIdKatios As String)
        gsConexion = isConexion
        gsIdKatios = isIdKatios
    End Sub
    ''' <summary>
    ''' Returns every TercerosxFondo row for the id, left-joined to its addresses, so a record with
    ''' no address still appears. FOR XML AUTO nests the direcciones elements inside each
    ''' TercerosxFondo element.
    ''' </summary>
    Public Function Lista() As XmlDocument
        Dim lsSQL As String
        Dim lnResp As Int64
        Dim loSQL As GSQL
        Dim loDoc As XmlDocument
        Dim lsError As String
        loSQL = New GSQL(Me.gsConexion)
        lsSQL = "SELECT * FROM TercerosxFondo left join direcciones on  TercerosxFondo.IdTercero = direcciones.idusuario WHERE TercerosxFondo.IDKATIOS ='" & Replace(Me.gsIdKatios, "'", "''") & "' " & _
                " FOR XML AUTO"
        loDoc = loSQL.sql_SeleccionRegistros(lsSQL, lnResp, lsError)
        Return loDoc
    End Function
End Class
