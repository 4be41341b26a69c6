' Queries processes and a process transition matrix for the IDLorrinix value fixed at
' construction, and forwards state changes to RenveRex.RNProceso. The constructor settles the
' connection string once, and each query method builds its own GSQL on it and closes that
' connection after the query. Failures come back as return values rather than exceptions: an XML
' RESPUESTA document carrying an error code, Nothing, or the string "Error". The two state-change
' methods build a new RNProceso on each call, passing the stored document type and number.
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports PrisaDex

''' <summary>
''' Reads process data for one IDLorrinix value and passes state changes on to
''' RenveRex.RNProceso, using the active document type and number given at construction.
''' </summary>
Public Class RNProcesos
    ''' <summary>
    ''' Used as the IDLorrinix filter in every query and passed as the first argument to each
    ''' RNProceso call.
    ''' </summary>
    Private gsIDLorrinix As String
    ''' <summary>
    ''' Connection string shared by all GSQL instances this class creates.
    ''' </summary>
    Private gsConexion As String
    Private goConectBD As WE8Persistencia.conectBD
    ''' <summary>
    ''' These two values reach only the RNProceso constructor and are never used in the queries
    ''' here.
    ''' </summary>
    Private gsTdocActivo As String
    Private gsNdocActivo As String

    Public Sub New(ByVal sIdkatios As String, ByVal isTdocActivo As String, ByVal isNdocActivo As String, Optional ByVal sConexion As String = "")
        gsIDLorrinix = sIdkatios
        gsTdocActivo = isTdocActivo
        gsNdocActivo = isNdocActivo
        goConectBD = New WE8Persistencia.conectBD(gsIDLorrinix)
        ' An omitted connection string defaults to "", so the company database lookup on
        ' goConectBD supplies the connection.
        If sConexion = "" Then
            gsConexion = goConectBD.getEmpresaBDat()
        Else

            gsConexion = sConexion
        End If
    End Sub

    Public Function empresa_ProcesosV2(ByVal tipo As String) As XmlDocument
        Dim iRes As XmlDocument = New XmlDocument
        Dim Salida As XmlDocument = New XmlDocument

        Dim oSQL As WE8Persistencia.GSQL = New WE8Persistencia.GSQL(gsConexion)
        Dim iRetorno As Long
        Dim sMensaje As String
        Dim oParam As SqlParameter = New SqlParameter
        Dim goGlobales As RenveRex.Globales

        goGlobales = RenveRex.Globales.GetInstance


        ' crearComando fills iRetorno and sMensaje by reference; on Nothing the method returns
        ' Nothing, not an error document, so callers must check for both.
        Dim oCMDJob = oSQL.crearComando(iRetorno, sMensaje)


        If oCMDJob Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If

        oCMDJob.CommandType = CommandType.StoredProcedure
        oCMDJob.CommandText = "SP_GETProcesosEmpresa"
        ' Both parameters are plain VarChar with no size, and their values are bound to the stored
        ' procedure.
        oParam = oCMDJob.Parameters.Add("@IdLorrinix ", SqlDbType.VarChar)

        oParam.Value = gsIDLorrinix
        oParam = oCMDJob.Parameters.Add("@Tipo ", SqlDbType.VarChar)

        oParam.Value = tipo
        Dim XMLProcesos As XmlDocument = New XmlDocument

        ' The stored procedure's result is read as XML (EXPLICIT form), and iRetorno reports its
        ' outcome.
        XMLProcesos = oSQL.sql_SeleccionRegistrosXMLExplicit(oCMDJob, iRetorno, sMensaje, False, False)

        oSQL.closeConnection()

        ' Zero means success; any other value produces error 10003, with the description built
        ' from the code followed by the message. Escaping keeps LoadXml from failing: iRetorno 5
        ' and sMensaje "a<b" give "5a&lt;b".
        If iRetorno = 0 Then
            Return XMLProcesos
        Else
            iRes.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(iRetorno & sMensaje) & "</DESCRIPCION></RESPUESTA>")
            Return iRes
        End If

    End Function

    ''' <summary>
    ''' Returns the Accion value for one transition from an origin state and substate to a
    ''' destination state and substate. Each value has its quotes doubled so it stays inside its SQL
    ''' literal, e.g. O'Neil becomes 'O''Neil'.
    ''' </summary>
    Public Function getAccionByTMatrizProc(ByVal sTMIdProceso As String, ByVal sEstOrigen As String, ByVal sSubEstOri As String, ByVal sEstDes As String, ByVal sSubEstDes As String) As String
        Try
            Dim iRetorno As Long
            Dim sMensaje As String
            Dim oSQL As WE8Persistencia.GSQL = New WE8Persistencia.GSQL(gsConexion)
            Dim sConsulta = "SELECT Accion FROM TMatrizProceso WITH(NOLOCK) WHERE IDLorrinix ='" & Replace(gsIDLorrinix, "'", "''") & "' AND IDProceso ='" & Replace(sTMIdProceso, "'", "''") & "' AND EstOrigen ='" & Replace(sEstOrigen, "'", "''") & "' AND SubEstadoOri ='" & Replace(sSubEstOri, "'", "''") & "' " &
                            " AND EstDestino ='" & Replace(sEstDes, "'", "''") & "' AND SubEstadoDes ='" & Replace(sSubEstDes, "'", "''") & "' "
            ' iRetorno is not inspected, so the result is whatever sql_SeleccionValor returns.
            getAccionByTMatrizProc = oSQL.sql_SeleccionValor(sConsulta, iRetorno, sMensaje)
            oSQL.closeConnection()
        Catch ex As Exception
            ' Any exception gives the literal "Error" in place of an action, and the connection is
            ' not closed on this path.
            Return "Error"
        End Try
    End Function

    ''' <summary>
    ''' Uses the same filter as getAccionByTMatrizProc, but returns every column as XML.
    ''' </summary>
    Public Function getTMatrizProc(ByVal sTMIdProceso As String, ByVal sEstOrigen As String, ByVal sSubEstOri As String, ByVal sEstDes As String, ByVal sSubEstDes As String) As XmlDocument
        Try
            Dim iRetorno As Long
            Dim sMensaje As String
            Dim oSQL As WE8Persistencia.GSQL = New WE8Persistencia.GSQL(gsConexion)
            ' FOR XML AUTO, TYPE returns each matching row as an element named after
            ' TMatrizProceso, so the result loads directly as an XmlDocument.
            Dim sConsulta = "SELECT * FROM TMatrizProceso WITH(NOLOCK) WHERE IDLorrinix ='" & Replace(gsIDLorrinix, "'", "''") & "' AND IDProceso ='" & Replace(sTMIdProceso, "'", "''") & "' AND EstOrigen ='" & Replace(sEstOrigen, "'", "''") & "' AND SubEstadoOri ='" & Replace(sSubEstOri, "'", "''") & "' " &
                            " AND EstDestino ='" & Replace(sEstDes, "'", "''") & "' AND SubEstadoDes ='" & Replace(sSubEstDes, "'", "''") & "' FOR XML AUTO, TYPE "
            getTMatrizProc = oSQL.sql_SeleccionRegistrosXML(sConsulta, iRetorno, sMensaje)
            oSQL.closeConnection()
        Catch ex As Exception
            ' Any exception yields error 9999 with a fixed description that carries no exception
            ' detail.
            getTMatrizProc = New XmlDocument
            getTMatrizProc.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO getTMatrizProc</DESCRIPCION></RESPUESTA>")
        End Try
    End Function

    ''' <summary>
    ''' Returns the integer from RNProceso.cambiarEstado. The stored IDLorrinix is inserted ahead of
    ''' the caller's arguments, and the arguments are then passed on in order.
    ''' </summary>
    Public Function cambiarEstado(ByVal IdProceso As String, ByVal NumeroProceso As String, ByVal Estado As String, ByVal SubEstado As String, ByVal EstadoAnt As String,
                                  ByVal SubEstadoAnt As String, ByVal sEstadoGeneral As String, Optional ByVal TDoc As String = "", Optional ByVal NDoc As String = "",
                                  Optional ByVal IdDiario As String = "", Optional ByVal Reasignar As Boolean = False, Optional ByVal CEstado As Boolean = False,
                                  Optional ByVal bTrace As Boolean = False, Optional ByVal sAplicacion As String = "", Optional ByVal sEstadoGenralAnt As String = "",
                                  Optional ByVal oCmdEjecutar As SqlCommand = Nothing, Optional ByVal sOutputMensajeAEnviar As String = "",
                                  Optional ByVal sTDocUsuActivo As String = "", Optional ByVal sNDocUsuActivo As String = "", Optional iTiempoEstimado As Integer = -1,
                                  Optional ByVal sTEUnidad As String = "H", Optional ByVal loSQL As WE8Persistencia.GSQL = Nothing) As Integer
        Dim oRNProceso As RenveRex.RNProceso
        ' A new RNProceso is built for every call, so no RNProceso state carries over between
        ' state changes.
        oRNProceso = New RenveRex.RNProceso(gsIDLorrinix, gsTdocActivo, gsNdocActivo)

        Return oRNProceso.cambiarEstado(gsIDLorrinix, IdProceso, NumeroProceso, Estado, SubEstado, EstadoAnt, SubEstadoAnt, sEstadoGeneral, TDoc, NDoc, IdDiario, Reasignar, CEstado,
                                        bTrace, sAplicacion, sEstadoGenralAnt, oCmdEjecutar, sOutputMensajeAEnviar)
    End Function

    ''' <summary>
    ''' Returns RNProceso's integer result, not an action string like the one getAccionByTMatrizProc
    ''' returns.
    ''' </summary>
    Public Function GetAccionByProceso(ByVal IdProceso As String, ByVal NumeroProceso As String, ByVal Estado As String, ByVal SubEstado As String, ByVal EstadoAnt As String,
                                       ByVal SubEstadoAnt As String, ByVal sEstadoGeneral As String, Optional ByVal TDoc As String = "", Optional ByVal NDoc As String = "",
                                       Optional ByVal IdDiario As String = "", Optional ByVal Reasignar As Boolean = False, Optional ByVal CEstado As Boolean = False,
                                       Optional ByVal bTrace As Boolean = False, Optional ByVal sAplicacion As String = "", Optional ByVal sEstadoGenralAnt As String = "",
                                       Optional ByVal oCmdEjecutar As SqlCommand = Nothing, Optional ByVal sOutputMensajeAEnviar As String = "",
                                       Optional ByVal sTDocUsuActivo As String = "", Optional ByVal sNDocUsuActivo As String = "", Optional iTiempoEstimado As Integer = -1,
                                       Optional ByVal sTEUnidad As String = "H") As Integer
        Dim oRNProceso As RenveRex.RNProceso
        oRNProceso = New RenveRex.RNProceso(gsIDLorrinix, gsTdocActivo, gsNdocActivo)

        ' Despite its name, this makes the same state change as cambiarEstado.
        Return oRNProceso.cambiarEstado(gsIDLorrinix, IdProceso, NumeroProceso, Estado, SubEstado, EstadoAnt, SubEstadoAnt, sEstadoGeneral, TDoc, NDoc, IdDiario, Reasignar, CEstado,
                                        bTrace, sAplicacion, sEstadoGenralAnt, oCmdEjecutar, sOutputMensajeAEnviar)
    End Function
End Class
