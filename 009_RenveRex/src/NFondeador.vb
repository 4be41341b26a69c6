' Loads Fondeador records for the Katios id given at construction by running stored procedures
' through GSQL, which return XML, then turning each child element of the returned document into a
' Fondeador with XmlSerializer. The lookups keyed by document split the document string on "-"
' into a type part and an id part. Most members create their own command from GSQL and close the
' connection before returning. The Trx variant instead runs on a command the caller supplies and
' leaves that connection open.
Imports PrisaDex
Imports ElraZo
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml

Public Class NFondeador
    Private gsIdKatios As String
    Private gsConexion As String
    Private goGlobales As Globales

    Public Sub New(isConexion As String, isIdKatios As String)
        gsConexion = isConexion
        gsIdKatios = isIdKatios
    End Sub

	''' <summary>
	''' Same query as FondeadoreXDocumento, but it runs on the caller's command, so it can share an
	''' open connection or transaction. The connection is only closed when no command is passed.
	''' </summary>
	Public ReadOnly Property FondeadoreXDocumentoTrx(isDocumento As String, oCmdEjecutar As SqlCommand) As Fondeador
        Get
            Dim osql As New GSQL(gsConexion)
            Dim xmlDoc As XmlDocument
            Dim pa As New SqlParameter, pr As Long, ms As String
            If oCmdEjecutar Is Nothing Then
                osql.closeConnection()
                Return Nothing
            End If
            ' The command may carry parameters from an earlier use, and adding the same names
            ' again would clash, so they are cleared first.
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandType = CommandType.StoredProcedure
            oCmdEjecutar.CommandText = "SP_GETFondeadores"
            pa = oCmdEjecutar.Parameters.Add("@IDKatios", SqlDbType.VarChar)
            pa.Value = gsIdKatios
            pa = oCmdEjecutar.Parameters.Add("@IDDocumento", SqlDbType.VarChar)
            ' For "FA-123", @IDDocumento gets "123" and @TDDocumento gets "FA". A string with no
            ' "-" has no index 1, so GetValue throws before any query runs.
            pa.Value = isDocumento.Split("-").GetValue(1)
            pa = oCmdEjecutar.Parameters.Add("@TDDocumento", SqlDbType.VarChar)
            pa.Value = isDocumento.Split("-").GetValue(0)
            xmlDoc = New XmlDocument()
            xmlDoc = osql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, pr, ms, False)
            Dim ofondeador As New Fondeador
            ' Each pass overwrites ofondeador, so the result is the last returned element. With no
            ' rows, the loop never runs and a fresh, empty Fondeador is returned rather than
            ' Nothing.
            For Each oNodo As XmlNode In xmlDoc.DocumentElement.ChildNodes
                Dim serializer As New Xml.Serialization.XmlSerializer(ofondeador.GetType)
                Dim reader As New XmlTextReader(New StringReader(oNodo.OuterXml))
                ofondeador = serializer.Deserialize(reader)
            Next
            Return ofondeador
        End Get
    End Property

	''' <summary>
	''' Uses the same document split as the Fondeador lookups, but returns the template XML as it
	''' comes back, without deserializing it.
	''' </summary>
	Public Function getPlantillasFondeador(isDocumento As String) As XmlDocument
        Dim osql As New GSQL(gsConexion)
        Dim xmlDoc As XmlDocument
        Dim Cmd As SqlCommand
        Dim pa As New SqlParameter, pr As Long, ms As String
        Cmd = osql.crearComando(pr, ms)
        ' If the command cannot be created, the connection is closed and Nothing is returned, so
        ' callers must check for Nothing.
        If Cmd Is Nothing Then
            osql.closeConnection()
            Return Nothing
        End If
        Cmd.CommandType = CommandType.StoredProcedure
        Cmd.CommandText = "SP_GETPlantillasFondeadores"
        pa = Cmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        pa.Value = gsIdKatios
		pa = Cmd.Parameters.Add("@IDDocumento", SqlDbType.VarChar)
        pa.Value = isDocumento.Split("-").GetValue(1)
        pa = Cmd.Parameters.Add("@TDDocumento", SqlDbType.VarChar)
        pa.Value = isDocumento.Split("-").GetValue(0)
        xmlDoc = New XmlDocument()
        xmlDoc = osql.sql_SeleccionRegistrosXMLExplicit(Cmd, pr, ms, False)
        osql.closeConnection()
        Return xmlDoc
    End Function

	Public ReadOnly Property FondeadoreXDocumento(isDocumento As String) As Fondeador
        Get
            Dim osql As New GSQL(gsConexion)
            Dim xmlDoc As XmlDocument
            Dim Cmd As SqlCommand
            Dim pa As New SqlParameter, pr As Long, ms As String
            Cmd = osql.crearComando(pr, ms)
            If Cmd Is Nothing Then
                osql.closeConnection()
                Return Nothing
            End If
            Cmd.CommandType = CommandType.StoredProcedure
            Cmd.CommandText = "SP_GETFondeadores"
            pa = Cmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
            pa.Value = gsIdKatios
			pa = Cmd.Parameters.Add("@IDDocumento", SqlDbType.VarChar)
            pa.Value = isDocumento.Split("-").GetValue(1)
            pa = Cmd.Parameters.Add("@TDDocumento", SqlDbType.VarChar)
            pa.Value = isDocumento.Split("-").GetValue(0)
            xmlDoc = New XmlDocument()
            xmlDoc = osql.sql_SeleccionRegistrosXMLExplicit(Cmd, pr, ms, False)
            Dim ofondeador As New Fondeador
            ' If several rows match, only the last element survives; the connection is closed only
            ' after the loop finishes.
            For Each oNodo As XmlNode In xmlDoc.DocumentElement.ChildNodes
                Dim serializer As New Xml.Serialization.XmlSerializer(ofondeador.GetType)
                Dim reader As New XmlTextReader(New StringReader(oNodo.OuterXml))
                ofondeador = serializer.Deserialize(reader)
            Next
            osql.closeConnection()
            Return ofondeador
        End Get
    End Property


    Public ReadOnly Property Fondeadores() As List(Of Fondeador)
        Get
            Dim osql As New GSQL(gsConexion)
            Dim xmlDoc As XmlDocument
            Dim Cmd As SqlCommand
            Dim pa As New SqlParameter, pr As Long, ms As String
            Cmd = osql.crearComando(pr, ms)
            If Cmd Is Nothing Then
                osql.closeConnection()
                Return Nothing
            End If
            Cmd.CommandType = CommandType.StoredProcedure
            Cmd.CommandText = "SP_GETFondeadores"
            pa = Cmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
            pa.Value = gsIdKatios
            xmlDoc = New XmlDocument()
            xmlDoc = osql.sql_SeleccionRegistrosXMLExplicit(Cmd, pr, ms, False)
            Dim lfondeadores As New List(Of Fondeador)
            For Each oNodo As XmlNode In xmlDoc.DocumentElement.ChildNodes
                ' A new instance per node keeps each list entry separate.
                Dim ofondeador As New Fondeador
                Dim serializer As New Xml.Serialization.XmlSerializer(ofondeador.GetType)
                Dim reader As New XmlTextReader(New StringReader(oNodo.OuterXml))
                ofondeador = serializer.Deserialize(reader)
                lfondeadores.Add(ofondeador)
            Next
            osql.closeConnection()
            Return lfondeadores
        End Get
    End Property
End Class
