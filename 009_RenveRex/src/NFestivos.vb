' Loads the holiday list by running SP_GETFestivos on the constructor's connection and turning
' each child of the returned XML root into a Festivos object through XmlSerializer.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Xml
Imports PrisaDex

Public Class NFestivos
    Dim gsIdKatios As String
    Dim gsConexion As String
    Dim goGlobales As Globales

    Public Sub New(ByVal isConexion As String, ByVal isIdKatios As String)
        gsConexion = isConexion
        gsIdKatios = isIdKatios
    End Sub

    ''' <summary>
    ''' Returns Nothing when no command could be created; otherwise one Festivos per child of the
    ''' returned root, or an empty list for a root without children.
    ''' </summary>
    Public Function get_Festivos() As List(Of PrisaDex.Festivos)

        Dim piError As Long
        Dim loGSQL As GSQL = New GSQL(gsConexion)
        Dim lComand As SqlCommand
        Dim oparam As New SqlParameter
        Dim lsFiltro As String
        lComand = loGSQL.crearComando(piError, lsFiltro)
        Dim roXML As XmlDocument
        Dim oDato As PrisaDex.Festivos
        Dim oReader As XmlTextReader
        Dim oStrReader As System.IO.StringReader
        Dim oIList As List(Of PrisaDex.Festivos)
        Dim oElement As XmlNode

        If (lComand Is Nothing) Then
            loGSQL.closeConnection()
            Return Nothing
        End If

        lComand.CommandType = CommandType.StoredProcedure
        lComand.CommandText = "SP_GETFestivos"

        roXML = New XmlDocument
        ' Finally closes the connection even if the query throws; deserialization then works on
        ' the XML already held in memory.
        Try
            roXML = loGSQL.sql_SeleccionRegistrosXMLExplicit(lComand, piError, lsFiltro, False)
        Finally
            loGSQL.closeConnection()
        End Try

        oIList = New List(Of PrisaDex.Festivos)
        ' Each child's OuterXml is read on its own with a fresh XmlSerializer, so the element name
        ' must match the root that Festivos expects.
        For Each oElement In roXML.DocumentElement.ChildNodes
            oDato = New PrisaDex.Festivos()
            Dim oSerializer As New System.Xml.Serialization.XmlSerializer(oDato.GetType())
            oStrReader = New System.IO.StringReader(oElement.OuterXml)
            oReader = New XmlTextReader(oStrReader)
            oDato = oSerializer.Deserialize(oReader)
            oIList.Add(oDato)
        Next
        Return (oIList)

    End Function

End Class
