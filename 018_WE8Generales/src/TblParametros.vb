' Reads TBLParametros rows for this instance's id or for a fixed literal id, either as FOR XML
' output from SQL text or as JSON from the TFM_GETPARAMETROS stored procedure. The constructor
' resolves the connection string once through conectBD; getParametros resolves it again on each
' call, while getParametrosV2 uses the stored one. Both methods catch exceptions raised in their
' main block and report them in the returned document, as an ERROR element or an Error key.
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports WE8Persistencia
Imports Trace

Public Class TblParametros
    Private gsIDLorrinix As String
    Private goConectBD As conectBD
    Private gsConexion As String

    Public Sub New(sIdkatios As String)
        gsIDLorrinix = sIdkatios
        goConectBD = New conectBD(gsIDLorrinix)
        gsIDLorrinix = sIdkatios
        gsConexion = goConectBD.getEmpresaBDat()
    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value fits inside a quoted SQL literal; Nothing comes back as
    ''' Nothing, which concatenates as empty.
    ''' </summary>
    Private Shared Function EscaparSQL(sValor As String) As String
        If sValor Is Nothing Then Return sValor
        Return sValor.Replace("'", "''")
    End Function

    Public Function getParametros(grupo As String, bAplicacion As Boolean, bOrden As Boolean) As Xml.XmlDocument
        Dim oXMLDoc As Xml.XmlDocument = New Xml.XmlDocument
        Dim sConexion As String
        Dim oGSQL As GSQL
        Dim nError As Long
        Dim sTablaError As String
        Try
            we7Trace.GetInstance().escribir(1, "getParametros ", "Entro")
            sConexion = goConectBD.getEmpresaBDat()
            oGSQL = New GSQL(sConexion)
            Dim SQLF As String = "SELECT * FROM TBLParametros with(nolock)"
            ' In Visual Basic, Nothing equals "", so a missing group drops only the group filter.
            ' The company filter is still applied.
            If grupo <> "" Then
                SQLF += "WHERE grupo = '" & EscaparSQL(grupo) & "' "
                ' bAplicacion filters on the fixed literal id in place of this instance's id.
                If bAplicacion = True Then
                    SQLF += "And IDLorrinix = 'TECFINANZAS' "
                Else
                    SQLF += "And IDLorrinix = '" & EscaparSQL(gsIDLorrinix) & "' "
                End If
            Else
                If bAplicacion = True Then
                    SQLF += " WHERE IDLorrinix = 'TECFINANZAS' "
                Else
                    SQLF += " WHERE IDLorrinix = '" & EscaparSQL(gsIDLorrinix) & "' "
                End If
            End If
            ' With bOrden the rows sort by Descripcion; otherwise they sort by Grupo and then
            ' Nivel.
            If bOrden = True Then
                SQLF += " ORDER BY Descripcion FOR XML AUTO, TYPE"
            Else
                SQLF += " ORDER BY Grupo,Nivel FOR XML AUTO, TYPE"
            End If

            ' nError and sTablaError are not inspected, so a database error comes back as whatever
            ' document sql_SeleccionRegistrosXML produced.
            oXMLDoc = oGSQL.sql_SeleccionRegistrosXML(SQLF, nError, sTablaError)

            we7Trace.GetInstance().escribir(1, "getParametros ", "Salio")
        Catch objErr As Exception
            oXMLDoc = New Xml.XmlDocument
            ' Only exceptions reach this fixed code-999 document, and the exception message goes
            ' only to the trace.
            oXMLDoc.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>ERROR NO CONTROLADO, VERIFICAR TRACE.</DESCRIPCION></RESPUESTA>")
            we7Trace.GetInstance().escribir(1, "getParametros ", "Salio error: " & objErr.Message)
        End Try
        Return oXMLDoc
    End Function

    Public Function getParametrosV2(ByVal grupo As String, bAplicacion As Boolean, bOrden As Boolean) As JObject
        Dim oJson As JObject = New JObject
        Dim nerror As Long = 0
        Dim sError As String = ""
        Dim oGSQL As GSQL = New GSQL(gsConexion)
        Dim xcmdgetFirstrow As SqlCommand = New SqlCommand
        Dim ord As SqlDataReader = Nothing
        Try
            xcmdgetFirstrow = oGSQL.crearTransaccion(nerror, sError)
            Dim xprmAux As SqlParameter = New SqlParameter
            Dim sAplicacion As String
            If bAplicacion Then
                sAplicacion = "TECFINANZAS"
            Else
                sAplicacion = gsIDLorrinix
            End If
            xcmdgetFirstrow.Parameters.Clear()

            xcmdgetFirstrow.CommandType = CommandType.StoredProcedure
            xcmdgetFirstrow.CommandText = "TFM_GETPARAMETROS"
            xprmAux = xcmdgetFirstrow.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            xprmAux.Value = gsIDLorrinix
            xprmAux = xcmdgetFirstrow.Parameters.Add("@GRUPO", SqlDbType.VarChar)
            xprmAux.Value = grupo
            xprmAux = xcmdgetFirstrow.Parameters.Add("@APLICACION", SqlDbType.VarChar)
            xprmAux.Value = sAplicacion

            oGSQL.sql_EjecutaSPQuery(xcmdgetFirstrow, nerror, sError)
            ord = xcmdgetFirstrow.ExecuteReader()
            If nerror <> 0 Then
                Throw New Exception("Error en comando: " & sError)
            Else
                If ord.HasRows Then
                    Dim sjson As String = ""
                    ' The first column of every row is appended before parsing, so JSON text split
                    ' across rows parses as one value. For example, rows holding [{"a": and 1}]
                    ' combine into [{"a":1}]. With no rows, no data key is added and the object
                    ' stays empty.
                    While (ord.Read)
                        sjson &= ord.GetString(0)
                    End While
                    ' JToken.Parse throws on malformed text, and the catch turns that into an
                    ' Error entry.
                    oJson.Item("data") = JToken.Parse(sjson)

                End If
            End If
            ord.Close()
        Catch objErr As Exception
            we7Trace.GetInstance().escribir(0, "getPrestamos", "Error no controlado: " & objErr.Message)
            If ord IsNot Nothing AndAlso Not ord.IsClosed Then
                ord.Close()
            End If
            If Not IsNothing(xcmdgetFirstrow) Then
                xcmdgetFirstrow.Transaction.Rollback()
                xcmdgetFirstrow.Connection.Close()
            End If
            oGSQL.closeConnection()
            ' On failure the JObject carries an Error string and no data key.
            oJson.Item("Error") = "Error: " & objErr.Message
        End Try
        ' Runs after both paths; a commit is attempted whenever the command still reports a
        ' transaction.
        If Not IsNothing(xcmdgetFirstrow) AndAlso Not IsNothing(xcmdgetFirstrow.Transaction) Then
            xcmdgetFirstrow.Transaction.Commit()
            xcmdgetFirstrow.Connection.Close()
        End If
        we7Trace.GetInstance().escribir(0, "getPrestamo", "Salió")
        oGSQL.closeConnection()
        Return oJson
    End Function

End Class
