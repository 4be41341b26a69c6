Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' Connection strings of one company (IdKatios). The master database (setting SQLSTR) holds the
''' Katios table; its BaseDatos column replaces %BDAT% in the SQLSTRK setting.
''' </summary>
Public Class conectBD

    Dim gsIdKatios As String

    Sub New(ByVal isIdKatios As String)
        gsIdKatios = isIdKatios
    End Sub

    ''' <summary>
    ''' Connection string to the company's database.
    ''' </summary>
    Public Function getEmpresaBDat() As String
        Dim lError As Long
        Dim sError As String = ""
        Dim loGSQL As New GSQL(ConfigurationManager.AppSettings("SQLSTR"))
        Dim oComando As SqlCommand = loGSQL.crearComando(lError, sError)
        If oComando Is Nothing Then
            Throw New Exception("Error conectando a la base maestra: " & sError)
        End If
        oComando.Parameters.Add("@IdKatios", SqlDbType.VarChar, 50).Value = gsIdKatios
        Dim sBaseDatos As String = loGSQL.sql_SeleccionValor("SELECT BaseDatos FROM Katios WHERE IdKatios=@IdKatios", oComando, lError, sError)
        loGSQL.closeConnection()

        Return ConfigurationManager.AppSettings("SQLSTRK").Replace("%BDAT%", sBaseDatos.Trim())
    End Function

    ''' <summary>
    ''' Connection string to the orchestrating (master) database that holds every company.
    ''' </summary>
    Public Function getOrquestadora() As String
        Return ConfigurationManager.AppSettings("SQLSTR")
    End Function

    ''' <summary>
    ''' Address of the CouchDB server.
    ''' </summary>
    Public Function getSTRCouchDB() As String
        Return ConfigurationManager.AppSettings("STRCOUCH")
    End Function

End Class
