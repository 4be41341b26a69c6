' Reads associates, and the templates tied to them, for a group from SQL Server, using the
' identifier given at construction. Each property builds a stored-procedure command through GSQL
' and passes the group and the stored identifier as parameters. It fetches the result as an
' XmlDocument, closes the connection, and then turns each child element of the document root into
' a typed object with XmlSerializer. Both properties return Nothing when no command can be
' created.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports PrisaDex


Public Class NAsociado
    Private gsIdLorrinix As String
    ''' <summary>
    ''' Passed to a new GSQL on each property read, so every call works with its own GSQL instance
    ''' and closes it before returning.
    ''' </summary>
    Private gsConexion As String
    Private goGlobales As Globales

    Public Sub New(ByVal isConexion As String, ByVal isIdLorrinix As String)
        gsConexion = isConexion
        gsIdLorrinix = isIdLorrinix
    End Sub

    Public ReadOnly Property AsociadosxGrupo(ByVal sGrupo As String) As List(Of Asociados)
        Get
            Dim osql As New GSQL(gsConexion)
            Dim lError As Long
            Dim dError As String = Nothing
            Dim oCmdCmd As SqlCommand
            Dim oParam As New SqlParameter
            Dim oXMLDoc As XmlDocument
            Dim oLstAsociados As List(Of Asociados)
            oCmdCmd = osql.crearComando(lError, dError)
            ' The connection is closed even on this path before Nothing is returned.
            If oCmdCmd Is Nothing Then
                osql.closeConnection()
                Return Nothing
            Else
                oCmdCmd.CommandType = CommandType.StoredProcedure
                oCmdCmd.CommandText = "SP_GETAsociadosxGrupo"
                oParam = oCmdCmd.Parameters.Add("@TASOCIADO", SqlDbType.VarChar)
                oParam.Value = sGrupo
                oParam = oCmdCmd.Parameters.Add("@IDLorrinix", SqlDbType.VarChar)
                oParam.Value = gsIdLorrinix

                ' ejecutar el comando
                oXMLDoc = New XmlDocument
                oXMLDoc = osql.sql_SeleccionRegistrosXMLExplicit(oCmdCmd, lError, dError, False)
                ' Closing here is fine because the rows are already held in oXMLDoc, so the loop
                ' below needs no database access.
                osql.closeConnection()
                oLstAsociados = New List(Of PrisaDex.Asociados)
                Dim objAsociado As Asociados
                For Each oXNodoConfig As XmlNode In oXMLDoc.DocumentElement.ChildNodes
                    objAsociado = New Asociados
                    ' Each child's OuterXml is deserialized on its own as a complete Asociados
                    ' document, so the element must have the shape XmlSerializer expects for that
                    ' type, or Deserialize throws.
                    Dim serializer As New System.Xml.Serialization.XmlSerializer(objAsociado.GetType)
                    Dim stread As New System.IO.StringReader(oXNodoConfig.OuterXml)
                    Dim treader As New XmlTextReader(stread)
                    objAsociado = DirectCast(serializer.Deserialize(treader), Asociados)
                    oLstAsociados.Add(objAsociado)
                Next
                Return oLstAsociados
            End If
        End Get
    End Property

    Public ReadOnly Property PlantillasXAsociado(ByVal sGrupo As String) As List(Of PlantillaxAsociado)
        Get
            Dim osql As New GSQL(gsConexion)
            Dim lError As Long
            Dim dError As String = Nothing
            Dim oCmdCmd As SqlCommand
            Dim oParam As New SqlParameter
            Dim oXMLDoc As XmlDocument
            Dim oLstPlantillasxAsociado As List(Of PlantillaxAsociado)
            oCmdCmd = osql.crearComando(lError, dError)
            If oCmdCmd Is Nothing Then
                osql.closeConnection()
                Return Nothing
            Else
                oCmdCmd.CommandType = CommandType.StoredProcedure
                oCmdCmd.CommandText = "SP_GETPlantillaXAsociado"
                oParam = oCmdCmd.Parameters.Add("@TASOCIADO", SqlDbType.VarChar)
                oParam.Value = sGrupo
                oParam = oCmdCmd.Parameters.Add("@IDLorrinix", SqlDbType.VarChar)
                oParam.Value = gsIdLorrinix

                ' ejecutar el comando
                oXMLDoc = New XmlDocument
                oXMLDoc = osql.sql_SeleccionRegistrosXMLExplicit(oCmdCmd, lError, dError, False)
                osql.closeConnection()
                oLstPlantillasxAsociado = New List(Of PrisaDex.PlantillaxAsociado)
                Dim objPlantillaxAsociado As PlantillaxAsociado
                ' Items keep document order; for example, a root with three child elements yields
                ' a three-item list in that order.
                For Each oXNodoConfig As XmlNode In oXMLDoc.DocumentElement.ChildNodes
                    objPlantillaxAsociado = New PlantillaxAsociado
                    Dim serializer As New System.Xml.Serialization.XmlSerializer(objPlantillaxAsociado.GetType)
                    Dim stread As New System.IO.StringReader(oXNodoConfig.OuterXml)
                    Dim treader As New XmlTextReader(stread)
                    objPlantillaxAsociado = DirectCast(serializer.Deserialize(treader), PlantillaxAsociado)
                    oLstPlantillasxAsociado.Add(objPlantillaxAsociado)
                Next
                Return oLstPlantillasxAsociado
            End If
        End Get
    End Property
End Class
