''' <summary>
''' Wraps one RenveRex.RNProceso, built for a single id, and exposes it through query methods that
''' return a DataSet, an XmlDocument or a string. Two further methods set or clear a process's
''' in-use mark inside a database transaction. Each opens the transaction on the wrapped object's
''' connection and calls updProceso. It commits on success, or rolls back on an exception, and
''' reports the outcome as a Boolean.
''' </summary>
Public Class FachadaSr
    Private gsIdLorrinix As String
    ''' <summary>
    ''' Built once in the constructor and shared by every method; its Conexion backs each
    ''' transaction.
    ''' </summary>
    Private gRNProceso As RenveRex.RNProceso

    Public Sub New(ByVal sIdLorrinix As String)
        gsIdLorrinix = sIdLorrinix
        gRNProceso = New RenveRex.RNProceso(gsIdLorrinix, "", "")
    End Sub

    Public Function EjecutaQuery(ByVal Query As String) As DataSet
        ' The query text is passed through unchanged.
        Return gRNProceso.Ejecutar(Query)
    End Function
    Public Function EjecutaQueryXML(ByVal Query As String) As Xml.XmlDocument
        Return gRNProceso.EjecutarXML(Query)
    End Function
    Public Function EjecutaQueryString(ByVal Query As String) As String
        Return gRNProceso.EjecutarString(Query)
    End Function

    Public Function activaEnUsoProc(ByVal piTipoProc As String, ByVal piNumProc As String) As Boolean
        Dim lError As Long
        Dim pcmd As SqlClient.SqlCommand

        Dim oGSQL As New RenveRex.GSQL(gRNProceso.Conexion)
        Dim Error1 As String = ""
        ' The returned command carries the transaction that updProceso joins and that is later
        ' committed or rolled back.
        pcmd = oGSQL.crearTransaccion(lError, Error1)
        Try

            Trace.we7Trace.GetInstance.escribir(0, "activaProceso", "Entro OK")
            ' ActivaEnUso marks the process as in use and InactivaEnUso clears it; the empty
            ' strings fill fields this change leaves alone.
            gRNProceso.updProceso(pcmd, RenveRex.RNProceso.ActivaEnUso, gsIdLorrinix, piTipoProc, piNumProc, "", "", "", "", "PROCESO")
            Trace.we7Trace.GetInstance.escribir(0, "activaProceso", "Salio OK")
            ' Reached only when updProceso raises no exception. Otherwise the Catch rolls back and
            ' returns False, so callers see failure as False rather than an exception.
            pcmd.Transaction.Commit()
            Return True
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(0, "activaProceso", "Salio ERROR " & ex.Message)
            pcmd.Transaction.Rollback()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same steps as activaEnUsoProc, differing only in the InactivaEnUso flag and the
    ''' trace labels.
    ''' </summary>
    Public Function inactivaEnUsoProc(ByVal piTipoProc As String, ByVal piNumProc As String) As Boolean
        Dim lError As Long
        Dim pcmd As SqlClient.SqlCommand

        Dim oGSQL As New RenveRex.GSQL(gRNProceso.Conexion)
        Dim Error1 As String = ""
        pcmd = oGSQL.crearTransaccion(lError, Error1)
        Try

            Trace.we7Trace.GetInstance.escribir(0, "inactivaProceso", "Entro OK")
            gRNProceso.updProceso(pcmd, RenveRex.RNProceso.InactivaEnUso, gsIdLorrinix, piTipoProc, piNumProc, "", "", "", "", "PROCESO")
            Trace.we7Trace.GetInstance.escribir(0, "inactivaProceso", "Salio OK")
            pcmd.Transaction.Commit()
            Return True
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(0, "inactivaProceso", "Salio ERROR " & ex.Message)
            pcmd.Transaction.Rollback()
            Return False
        End Try
    End Function

End Class
