' Calls the GET_DEVOLUCIONUTILIDADxFondeador stored procedure for this instance's Idkatios and the
' given document, type and optional date range. It returns the rows as the XmlDocument built by
' the GSQL helper.
Imports System.Data.SqlClient
Imports System.Xml
Imports PrisaDex
Imports ElraZo

Partial Public Class FRNKatios
    'Codigo de conexión a la BD
#Region "Devoluciones"

    Public ReadOnly Property DevolucionesTotal(ByVal tdoc As String, ByVal ndoc As String, ByVal tipo As String, Optional ByVal ctivo As String = "", Optional ByVal fechaF As Date = Nothing, Optional ByVal fechaI As Date = Nothing) As XmlDocument
        Get
            Dim numError As Long
            Dim gSQL As New GSQL(gsConexion)
            Dim cmGeneric As SqlCommand
            Dim prmGeneric As New SqlParameter
            Dim msgError As String = Nothing
            cmGeneric = gSQL.crearComando(numError, msgError)
            ' If the command cannot be created, the connection is closed and Nothing is returned,
            ' so callers must handle Nothing; numError and msgError are not passed back.
            If cmGeneric Is Nothing Then
                gSQL.closeConnection()
                Return Nothing
            End If

            cmGeneric.CommandType = CommandType.StoredProcedure
            cmGeneric.CommandText = "GET_DEVOLUCIONUTILIDADxFondeador"

            prmGeneric = cmGeneric.Parameters.Add("@IDKatios", SqlDbType.VarChar)
            prmGeneric.Value = Idkatios

            prmGeneric = cmGeneric.Parameters.Add("@Tdoc", SqlDbType.VarChar)
            prmGeneric.Value = tdoc
            prmGeneric = cmGeneric.Parameters.Add("@NDoc", SqlDbType.VarChar)
            prmGeneric.Value = ndoc
            prmGeneric = cmGeneric.Parameters.Add("@TIPO", SqlDbType.VarChar)
            prmGeneric.Value = tipo
            prmGeneric = cmGeneric.Parameters.Add("@Ctivo", SqlDbType.VarChar)
            prmGeneric.Value = ctivo
            ' A Date left at Nothing is 0001-01-01, so @FECHAF is added only when the caller gives
            ' a later date; otherwise it is left out of the call.
            If fechaF > Nothing Then
                prmGeneric = cmGeneric.Parameters.Add("@FECHAF", SqlDbType.Date)
                prmGeneric.Value = Format(fechaF, "yyyy/MM/dd")
            End If

            ' Unlike @FECHAF, this is always sent, so an omitted fechaI goes as 0001/01/01.
            prmGeneric = cmGeneric.Parameters.Add("@FECHAI", SqlDbType.Date)
            prmGeneric.Value = Format(fechaI, "yyyy/MM/dd")


            Dim XMLGeneric As New XmlDocument()
            ' The helper's result replaces the empty document created above.
            XMLGeneric = gSQL.sql_SeleccionRegistrosXMLExplicit(cmGeneric, numError, msgError, False)
            Return XMLGeneric
        End Get
    End Property

#End Region


End Class
