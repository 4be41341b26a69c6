' Writes and removes project detail rows by calling stored procedures through the GSQL helper.
' Each method opens a transaction with crearTransaccion, or joins one the caller passes in, fills
' the command's parameters, and runs the procedure. It commits or rolls back depending on whether
' lError is zero, and reports the outcome as a small RESPUESTA XML document. Every procedure
' receives the class-level gsIdKatios as its first parameter. A method that owns its transaction
' closes the connection before it returns. Callers must check for Nothing, which comes back when
' no transaction could be opened, before reading the ERROR element.
Imports System.Data.SqlClient
Imports System.Xml
Imports PrisaDex

Partial Public Class FRNKatios

#Region "Atributos"
#End Region

#Region "Metodos"


#Region "Delete"

    ''' <summary>
    ''' Deletes the Causar detail identified by gsIdKatios, the project's Proyecto and the loan id.
    ''' ioProyecto is passed ByRef, but it is only read here. Returns ERROR 0 on success, ERROR
    ''' 10004 with a description on failure, or Nothing when no transaction can be started.
    ''' </summary>
    Public Function deleteProyCausarDetalle(ByRef ioProyecto As ProyCausar, ByVal sIdPrestamo As String) As XmlDocument

        Dim lError As Long
        Dim sError As String
        Dim gConst As Globales
        Dim oCmd As SqlCommand
        Dim oRet As XmlDocument = New XmlDocument()
        Dim oXmlSql As XmlDocument = New XmlDocument()
        Dim poGSQL As New GSQL(gsConexion)
        gConst = Globales.GetInstance()

        Dim oParameter As New SqlParameter
        Dim sCampo As String

        ' crearTransaccion is expected to return a command already bound to an open connection and
        ' a new transaction. On failure it returns Nothing and leaves its status in lError and
        ' sCampo.
        oCmd = poGSQL.crearTransaccion(lError, sCampo)

        ' When the transaction cannot be created, the method closes whatever the helper opened and
        ' returns Nothing instead of an error document, so the lError and sCampo details from this
        ' step never reach the caller.
        If oCmd Is Nothing Then
            poGSQL.closeConnection()
            Return Nothing
        End If

        ' Clearing first guarantees the command carries only the parameters added below, in this
        ' order.
        oCmd.Parameters.Clear()
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_DeleteProYCausarDetalle"

        oParameter = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = gsIdKatios

        oParameter = oCmd.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.Proyecto

        ' The string sIdPrestamo is bound to a Decimal parameter, so SqlClient converts it when
        ' the command runs. The caller must pass text that converts to a number, such as "12345".
        oParameter = oCmd.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oParameter.Value = sIdPrestamo

        ' Success is judged only by lError after the call. The string returned here is not used to
        ' decide the outcome.
        sError = poGSQL.sql_EjecutarProcedimientoXTransaccion(oCmd, lError, sCampo)

        ' Commit or Rollback must run before closeConnection, because ending the transaction needs
        ' the connection still open.
        If (lError = 0) Then
            oCmd.Transaction.Commit()
            poGSQL.closeConnection()
            oRet.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return oRet
        Else
            oCmd.Transaction.Rollback()
            poGSQL.closeConnection()
            ' lError and the escaped sCampo are joined with no separator. For example, lError 547
            ' with sCampo "a<b" gives the description "547a&lt;b", and SecurityElement.Escape
            ' keeps the markup loadable.
            oRet.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sCampo) & "</DESCRIPCION></RESPUESTA>")
            Return oRet
        End If

    End Function

    ''' <summary>
    ''' Deletes a Compra detail through SP_DeleteProYCompraDetalle. The row is keyed by gsIdKatios,
    ''' Ctivo, CodCtivo and the loan id; unlike the Causar delete, Proyecto is not sent. It follows
    ''' the same open, execute, then commit or rollback and close sequence, with the same three
    ''' possible results.
    ''' </summary>
    Public Function deleteProyCompraDetalle(ByRef ioProyecto As ProyCompra, ByVal sIdPrestamo As String) As XmlDocument

        Dim lError As Long
        Dim sError As String
        Dim gConst As Globales
        Dim oCmd As SqlCommand
        Dim oRet As XmlDocument = New XmlDocument()
        Dim oXmlSql As XmlDocument = New XmlDocument()
        Dim poGSQL As New GSQL(gsConexion)
        gConst = Globales.GetInstance()

        Dim oParameter As New SqlParameter
        Dim sCampo As String

        oCmd = poGSQL.crearTransaccion(lError, sCampo)

        If oCmd Is Nothing Then
            poGSQL.closeConnection()
            Return Nothing
        End If

        oCmd.Parameters.Clear()
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_DeleteProYCompraDetalle"

        oParameter = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = gsIdKatios

        oParameter = oCmd.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.Ctivo

        ' CodCtivo is sent as Decimal, while Ctivo above is VarChar.
        oParameter = oCmd.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.CodCtivo

        ' As in the other deletes, the loan id arrives as a string and must convert to a decimal.
        oParameter = oCmd.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oParameter.Value = sIdPrestamo

        sError = poGSQL.sql_EjecutarProcedimientoXTransaccion(oCmd, lError, sCampo)

        If (lError = 0) Then
            oCmd.Transaction.Commit()
            poGSQL.closeConnection()
            oRet.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return oRet
        Else
            oCmd.Transaction.Rollback()
            poGSQL.closeConnection()
            oRet.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sCampo) & "</DESCRIPCION></RESPUESTA>")
            Return oRet
        End If

    End Function

    ''' <summary>
    ''' Deletes a Novedad detail with the same key set as the Compra delete: gsIdKatios, Ctivo,
    ''' CodCtivo and loan id. It calls SP_DeleteProYNovedadDetalle and uses the identical
    ''' transaction and response handling.
    ''' </summary>
    Public Function deleteProyNovedadDetalle(ByRef ioProyecto As ProyNovedadV2, ByVal sIdPrestamo As String) As XmlDocument

        Dim lError As Long
        Dim sError As String
        Dim gConst As Globales
        Dim oCmd As SqlCommand
        Dim oRet As XmlDocument = New XmlDocument()
        Dim oXmlSql As XmlDocument = New XmlDocument()
        Dim poGSQL As New GSQL(gsConexion)
        gConst = Globales.GetInstance()

        Dim oParameter As New SqlParameter
        Dim sCampo As String

        oCmd = poGSQL.crearTransaccion(lError, sCampo)

        If oCmd Is Nothing Then
            poGSQL.closeConnection()
            Return Nothing
        End If

        oCmd.Parameters.Clear()
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_DeleteProYNovedadDetalle"

        oParameter = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = gsIdKatios

        oParameter = oCmd.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.Ctivo

        oParameter = oCmd.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.CodCtivo

        oParameter = oCmd.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oParameter.Value = sIdPrestamo

        ' The decision below depends on lError. sError receives the helper's return value but is
        ' not part of the response.
        sError = poGSQL.sql_EjecutarProcedimientoXTransaccion(oCmd, lError, sCampo)

        If (lError = 0) Then
            oCmd.Transaction.Commit()
            poGSQL.closeConnection()
            oRet.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return oRet
        Else
            oCmd.Transaction.Rollback()
            poGSQL.closeConnection()
            oRet.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sCampo) & "</DESCRIPCION></RESPUESTA>")
            Return oRet
        End If

    End Function
#End Region

#Region "Add"

    ''' <summary>
    ''' Funcion que se encarga de almacenar en la base de datos, la informacion de ajuste
    ''' de cuotas
    ''' </summary>
    ''' <remarks>
    ''' Fecha Creación: 24/11/2016
    ''' </remarks>
    Public Function addProyAjusteDetalle(ByVal ioProyecto As ProyAjustesDetalle,
                                          Optional ByVal oCmdEjecutar As SqlClient.SqlCommand = Nothing) As XmlDocument

        ' This method can run inside a caller's transaction: when oCmdEjecutar is supplied, it
        ' reuses that command and never commits, rolls back or closes. That lets a caller record
        ' several details atomically and decide the outcome itself.
        Dim nuevoCmd As Boolean
        Dim novXmlSql As String
        Dim lError As Long
        Dim sError As String
        Dim gConst As Globales
        Dim oRet As XmlDocument = New XmlDocument()
        Dim oXmlSql As XmlDocument = New XmlDocument()
        Dim poGSQL As New GSQL(gsConexion)
        gConst = Globales.GetInstance()

        Dim oParameter As New SqlParameter

        ' nuevoCmd records ownership. It becomes True only when this method created the
        ' transaction, and it gates every Commit, Rollback and closeConnection below.
        nuevoCmd = False

        If oCmdEjecutar Is Nothing Then
            nuevoCmd = True
            ' Here the helper's failure text goes into sError, not sCampo. The same variable later
            ' fills the DESCRIPCION element.
            oCmdEjecutar = poGSQL.crearTransaccion(lError, sError)
            If oCmdEjecutar Is Nothing Then
                poGSQL.closeConnection()
                Return Nothing
            End If
        End If

        ' Clearing matters most for a borrowed command, which may still hold the parameters of the
        ' caller's previous procedure.
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDProyAjusteDetalle"

        oParameter = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = gsIdKatios

        oParameter = oCmdEjecutar.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.Ctivo

        oParameter = oCmdEjecutar.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.CodCtivo

        oParameter = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.IdPrestamo

        ' ID and IdDiarioTRX are passed straight from ioProyecto with no null substitution, unlike
        ' the SubEstado handling in other methods.
        oParameter = oCmdEjecutar.Parameters.Add("@ID", SqlDbType.Int)
        oParameter.Value = ioProyecto.ID

        oParameter = oCmdEjecutar.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.Proyecto

        oParameter = oCmdEjecutar.Parameters.Add("@IdDiarioTRX", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.IdDiarioTRX

        ' Errors from the procedure are reported through lError and sError.
        novXmlSql = poGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sError)

        If (lError = 0) Then
            ' In joined mode a success leaves the transaction open. The caller's later Commit
            ' makes this row permanent.
            If nuevoCmd Then
                oCmdEjecutar.Transaction.Commit()
                poGSQL.closeConnection()
            End If

            oRet.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return oRet
        Else
            ' In joined mode no rollback happens here. The caller must read ERROR 10004 from the
            ' returned document and roll back its own transaction, or the failed step stays inside
            ' it.
            If nuevoCmd Then
                oCmdEjecutar.Transaction.Rollback()
                poGSQL.closeConnection()
            End If

            oRet.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
            Return oRet
        End If
    End Function

    ''' <summary>
    ''' Adds a payment detail through SP_ADDProyPagosDetalle. Like the Ajuste method, it can join a
    ''' caller's transaction through oCmdEjecutar. Unlike the other adds, it reads a result set back
    ''' so it can pick up an ID produced by the procedure.
    ''' </summary>
    Public Function addProyPagoDetalle(ByVal ioProyecto As ProYPagoDetalle, Optional ByVal oCmdEjecutar As SqlClient.SqlCommand = Nothing) As XmlDocument

        Dim nuevoCmd As Boolean
        Dim novXmlSql As String
        Dim lError As Long
        Dim sError As String
        Dim gConst As Globales
        Dim oRet As XmlDocument = New XmlDocument()
        Dim oXmlSql As XmlDocument = New XmlDocument()
        Dim poGSQL As New GSQL(gsConexion)
        gConst = Globales.GetInstance()

        Dim oParameter As New SqlParameter

        nuevoCmd = False

        If oCmdEjecutar Is Nothing Then
            nuevoCmd = True
            oCmdEjecutar = poGSQL.crearTransaccion(lError, sError)
            If oCmdEjecutar Is Nothing Then
                poGSQL.closeConnection()
                Return Nothing
            End If
        End If

        ' Holds the XML result of the procedure, which is inspected after the transaction
        ' decision.
        Dim oRetXmlSql As New XmlDocument

        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDProyPagosDetalle"


        oParameter = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = gsIdKatios

        oParameter = oCmdEjecutar.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.Ctivo

        oParameter = oCmdEjecutar.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.CodCtivo

        oParameter = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.IdPrestamo

        oParameter = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.Valor

        oParameter = oCmdEjecutar.Parameters.Add("@XmlTrx", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.XMLTrx

        oParameter = oCmdEjecutar.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.Proyecto

        oParameter = oCmdEjecutar.Parameters.Add("@CantidadTitulos", SqlDbType.Int)
        oParameter.Value = ioProyecto.CantidadTitulos

        ' FPago is bound as DateTime and ValorPago as Decimal, so both values must convert to
        ' those SQL types when the command runs.
        oParameter = oCmdEjecutar.Parameters.Add("@FPago", SqlDbType.DateTime)
        oParameter.Value = ioProyecto.FPago

        oParameter = oCmdEjecutar.Parameters.Add("@ValorPago", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.ValorPago

        oParameter = oCmdEjecutar.Parameters.Add("@Memo", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.Memo

        oParameter = oCmdEjecutar.Parameters.Add("@AplicaMora", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.AplicaMora

        oParameter = oCmdEjecutar.Parameters.Add("@ID", SqlDbType.Int)
        oParameter.Value = ioProyecto.ID

        oParameter = oCmdEjecutar.Parameters.Add("@REFERENCIA", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.Referencia

        ' The procedure runs through sql_SeleccionRegistrosXMLExplicit rather than the plain
        ' execute, so the rows it returns arrive as an XmlDocument. Errors still come back through
        ' lError and sError.
        oRetXmlSql = poGSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError, True)

        If (lError = 0) Then
            ' Commit and close happen before the returned XML is examined. This is possible
            ' because the result is already held in memory in oRetXmlSql.
            If nuevoCmd Then
                oCmdEjecutar.Transaction.Commit()
                poGSQL.closeConnection()
            End If

            ' The ID is copied only when the document exists, an AUD element appears anywhere in
            ' it, and that element has an ID attribute. In any other case ioProyecto.ID keeps the
            ' value that was sent.
            If (Not oRetXmlSql Is Nothing AndAlso Not oRetXmlSql.SelectSingleNode("//AUD") Is Nothing) Then
                If (Not oRetXmlSql.SelectSingleNode("//AUD").Attributes.GetNamedItem("ID") Is Nothing) Then
                    ' The attribute's text is assigned to ioProyecto.ID. In joined mode this ID
                    ' belongs to a row that the caller has not committed yet.
                    ioProyecto.ID = oRetXmlSql.SelectSingleNode("//AUD").Attributes.GetNamedItem("ID").Value
                End If
            End If

            oRet.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return oRet
        Else
            ' As in the Ajuste method, a failure in joined mode leaves the rollback to the caller.
            If nuevoCmd Then
                oCmdEjecutar.Transaction.Rollback()
                poGSQL.closeConnection()
            End If

            oRet.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
            Return oRet
        End If
    End Function

    ''' <summary>
    ''' Records an Endoso detail through SP_AUPROYENDOSODETALLE, keyed only by gsIdKatios, Ctivo and
    ''' loan id. This method always opens and finishes its own transaction and has no option to join
    ''' one.
    ''' </summary>
    Public Function addProyEndosoDetalle(ByVal ioProyecto As ProyEndosoDetalle) As XmlDocument

        Dim lError As Long
        Dim sError As String
        Dim gConst As Globales
        Dim oCmd As SqlCommand
        Dim oRet As XmlDocument = New XmlDocument()
        Dim oXmlSql As XmlDocument = New XmlDocument()
        Dim poGSQL As New GSQL(gsConexion)
        gConst = Globales.GetInstance()

        Dim oParameter As New SqlParameter
        Dim sCampo As String

        oCmd = poGSQL.crearTransaccion(lError, sCampo)

        If oCmd Is Nothing Then
            poGSQL.closeConnection()
            Return Nothing
        End If

        oCmd.Parameters.Clear()
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_AUPROYENDOSODETALLE"

        oParameter = oCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        oParameter.Value = gsIdKatios

        oParameter = oCmd.Parameters.Add("@CTIVO", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.Ctivo

        ' IdPrestamo is bound as Decimal, so the property value must convert to a number.
        oParameter = oCmd.Parameters.Add("@IDPRESTAMO", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.IdPrestamo

        sError = poGSQL.sql_EjecutarProcedimientoXTransaccion(oCmd, lError, sCampo)

        If (lError = 0) Then
            oCmd.Transaction.Commit()
            poGSQL.closeConnection()
            oRet.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return oRet
        Else
            oCmd.Transaction.Rollback()
            poGSQL.closeConnection()
            oRet.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sCampo) & "</DESCRIPCION></RESPUESTA>")
            Return oRet
        End If

    End Function

    ''' <summary>
    ''' Records a Custodio detail through SP_AUProYCustodioDetalle. It sends the key fields,
    ''' CantidadTitulos, SubEstado and Proyecto, and always commits or rolls back its own
    ''' transaction.
    ''' </summary>
    Public Function addProyCustodioDetalle(ByVal ioProyecto As ProYCustodioDetalle) As XmlDocument

        Dim lError As Long
        Dim sError As String
        Dim gConst As Globales
        Dim oCmd As SqlCommand
        Dim oRet As XmlDocument = New XmlDocument()
        Dim oXmlSql As XmlDocument = New XmlDocument()
        Dim poGSQL As New GSQL(gsConexion)
        gConst = Globales.GetInstance()

        Dim oParameter As New SqlParameter
        Dim sCampo As String

        oCmd = poGSQL.crearTransaccion(lError, sCampo)

        If oCmd Is Nothing Then
            poGSQL.closeConnection()
            Return Nothing
        End If

        oCmd.Parameters.Clear()
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_AUProYCustodioDetalle"

        oParameter = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = gsIdKatios

        oParameter = oCmd.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.Ctivo

        oParameter = oCmd.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.CodCtivo

        oParameter = oCmd.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.IdPrestamo

        oParameter = oCmd.Parameters.Add("@CantidadTitulos", SqlDbType.Int)
        oParameter.Value = ioProyecto.CantidadTitulos

        ' A Nothing SubEstado is replaced by an empty string. In SqlClient, a parameter whose
        ' Value is Nothing is not sent, so the procedure would fall back to its default or fail.
        oParameter = oCmd.Parameters.Add("@SubEstado", SqlDbType.VarChar)
        If Not ioProyecto.SubEstado Is Nothing Then
            oParameter.Value = ioProyecto.SubEstado
        Else
            oParameter.Value = ""
        End If

        oParameter = oCmd.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.Proyecto

        sError = poGSQL.sql_EjecutarProcedimientoXTransaccion(oCmd, lError, sCampo)

        If (lError = 0) Then
            oCmd.Transaction.Commit()
            poGSQL.closeConnection()
            oRet.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return oRet
        Else
            oCmd.Transaction.Rollback()
            poGSQL.closeConnection()
            oRet.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sCampo) & "</DESCRIPCION></RESPUESTA>")
            Return oRet
        End If

    End Function

    ''' <summary>
    ''' Stores one instalment of a Causar project through ADD_ProyCausarDetalle. It sends the
    ''' instalment amount split into capital and interest, the instalment number and an XML
    ''' description, all in its own transaction.
    ''' </summary>
    Public Function addProyCausarDetalle(ByVal ioProyecto As ProyCausarDetalle) As XmlDocument

        Dim lError As Long
        Dim sError As String
        Dim gConst As Globales
        Dim oCmd As SqlCommand
        Dim oRet As XmlDocument = New XmlDocument()
        Dim oXmlSql As XmlDocument = New XmlDocument()
        Dim poGSQL As New GSQL(gsConexion)
        gConst = Globales.GetInstance()

        Dim oParameter As New SqlParameter
        Dim sCampo As String

        oCmd = poGSQL.crearTransaccion(lError, sCampo)

        If oCmd Is Nothing Then
            poGSQL.closeConnection()
            Return Nothing
        End If

        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "ADD_ProyCausarDetalle"

        ' Clearing after setting CommandType and CommandText is still in time, because what
        ' matters is that the collection is empty before the first Add.
        oCmd.Parameters.Clear()
        oParameter = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = gsIdKatios

        oParameter = oCmd.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.IdPrestamo

        oParameter = oCmd.Parameters.Add("@ValorCuota", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.ValorCuota

        oParameter = oCmd.Parameters.Add("@ValorCapital", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.ValorCapital

        oParameter = oCmd.Parameters.Add("@ValorInteres", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.ValorInteres

        oParameter = oCmd.Parameters.Add("@NoCuota", SqlDbType.Int)
        oParameter.Value = ioProyecto.NoCuota

        ' XmlCuota is typed Xml, so SQL Server parses the value and rejects text that is not
        ' well-formed XML. That rejection surfaces through lError.
        oParameter = oCmd.Parameters.Add("@XmlCuota", SqlDbType.Xml)
        oParameter.Value = ioProyecto.XmlCuota

        oParameter = oCmd.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.Proyecto

        ' The helper's return value is discarded, and the outcome depends only on lError.
        poGSQL.sql_EjecutarProcedimientoXTransaccion(oCmd, lError, sCampo)

        If (lError = 0) Then
            oCmd.Transaction.Commit()
            poGSQL.closeConnection()
            oRet.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return oRet
        Else
            oCmd.Transaction.Rollback()
            poGSQL.closeConnection()
            oRet.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sCampo) & "</DESCRIPCION></RESPUESTA>")
            Return oRet
        End If

    End Function

    ''' <summary>
    ''' Records a Compra detail through SP_AUProYCompraDetalle. It carries the purchase value, flow
    ''' and transaction XML, title count, optional text fields and the project codes for this
    ''' purchase and its linked sale, all in its own transaction.
    ''' </summary>
    Public Function addProyCompraDetalle(ByVal ioProyecto As ProyCompraDetalle) As XmlDocument


        Dim lError As Long
        Dim sError As String
        Dim gConst As Globales
        Dim oCmd As SqlCommand
        Dim oRet As XmlDocument = New XmlDocument()
        Dim oXmlSql As XmlDocument = New XmlDocument()
        Dim poGSQL As New GSQL(gsConexion)
        gConst = Globales.GetInstance()

        Dim oParameter As New SqlParameter
        Dim sCampo As String

        oCmd = poGSQL.crearTransaccion(lError, sCampo)

        If oCmd Is Nothing Then
            poGSQL.closeConnection()
            Return Nothing
        End If

        oCmd.Parameters.Clear()
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_AUProYCompraDetalle"

        oParameter = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = gsIdKatios

        oParameter = oCmd.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.Ctivo

        oParameter = oCmd.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.CodCtivo

        oParameter = oCmd.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.IdPrestamo

        ' XMLFlujos and XMLTrx are sent as Text, not Xml, so SQL Server does not check their
        ' structure at this point.
        oParameter = oCmd.Parameters.Add("@XMLFlujos", SqlDbType.Text)
        oParameter.Value = ioProyecto.XMLFlujos

        ' The @ValorCompra parameter takes its value from the VCompra property.
        oParameter = oCmd.Parameters.Add("@ValorCompra", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.VCompra

        oParameter = oCmd.Parameters.Add("@XMLTrx", SqlDbType.Text)
        oParameter.Value = ioProyecto.XMLTrx

        oParameter = oCmd.Parameters.Add("@CantidadTitulos", SqlDbType.Int)
        oParameter.Value = ioProyecto.CantidadTitulos

        ' Observacion, SubEstado and SpreadRetenido each fall back to an empty string when
        ' Nothing. That way every optional field is always sent with a value.
        oParameter = oCmd.Parameters.Add("@Observacion", SqlDbType.Text)
        If Not ioProyecto.Observacion Is Nothing Then
            oParameter.Value = ioProyecto.Observacion
        Else
            oParameter.Value = ""
        End If

        oParameter = oCmd.Parameters.Add("@SubEstado", SqlDbType.VarChar)
        If Not ioProyecto.SubEstado Is Nothing Then
            oParameter.Value = ioProyecto.SubEstado
        Else
            oParameter.Value = ""
        End If

        oParameter = oCmd.Parameters.Add("@SpreadRetenido", SqlDbType.VarChar)
        If Not ioProyecto.SpreadRetenido Is Nothing Then
            oParameter.Value = ioProyecto.SpreadRetenido
        Else
            oParameter.Value = ""
        End If

        oParameter = oCmd.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.Proyecto

        ' @ProyectoV is filled from ProyVentaAsoc, while @Proyecto above takes the project's own
        ' code.
        oParameter = oCmd.Parameters.Add("@ProyectoV", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.ProyVentaAsoc

        sError = poGSQL.sql_EjecutarProcedimientoXTransaccion(oCmd, lError, sCampo)

        If (lError = 0) Then
            oCmd.Transaction.Commit()
            poGSQL.closeConnection()
            oRet.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return oRet
        Else
            oCmd.Transaction.Rollback()
            poGSQL.closeConnection()
            oRet.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sCampo) & "</DESCRIPCION></RESPUESTA>")
            Return oRet
        End If

    End Function

    ''' <summary>
    ''' Adds a PagosF detail through ADD_ProyPagosFDetalle in its own transaction. It sends the
    ''' instalment to pay and the amount from ioProyecto, and fixes interest, capital and state to
    ''' constants. It returns the same ERROR 0, ERROR 10004 or Nothing results as the other methods.
    ''' </summary>
    Public Function addProyPagoFDetalle(ioProyecto As ProyPagosFDetalle) As XmlDocument

        Dim lError As Long
        Dim sError As String
        Dim gConst As Globales
        Dim oCmd As SqlCommand
        Dim oRet As XmlDocument = New XmlDocument()
        Dim oXmlSql As XmlDocument = New XmlDocument()
        Dim poGSQL As New GSQL(gsConexion)
        gConst = Globales.GetInstance()

        Dim oParameter As New SqlParameter
        Dim sCampo As String

        oCmd = poGSQL.crearTransaccion(lError, sCampo)

        If oCmd Is Nothing Then
            poGSQL.closeConnection()
            Return Nothing
        End If

        oCmd.Parameters.Clear()

        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "ADD_ProyPagosFDetalle"

        oParameter = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = gsIdKatios

        oParameter = oCmd.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.IdPrestamo

        ' Here Ctivo and Proyecto are bound as Decimal, unlike the VarChar used in the other
        ' methods. The values in ioProyecto must therefore convert to numbers, for example "7".
        oParameter = oCmd.Parameters.Add("@Ctivo", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.Ctivo

        oParameter = oCmd.Parameters.Add("@Proyecto", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.Proyecto

        oParameter = oCmd.Parameters.Add("@CuotaPagar", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.CuotaPagar

        oParameter = oCmd.Parameters.Add("@ValorPagar", SqlDbType.Decimal)
        oParameter.Value = ioProyecto.ValorAPagar

        ' Interest and capital are not taken from ioProyecto. Every row is sent with 0 for both.
        oParameter = oCmd.Parameters.Add("@Interes", SqlDbType.Decimal)
        oParameter.Value = 0

        oParameter = oCmd.Parameters.Add("@Capital", SqlDbType.Decimal)
        oParameter.Value = 0

        ' The state is always sent as the literal ACTIVO.
        oParameter = oCmd.Parameters.Add("@Estado", SqlDbType.VarChar)
        oParameter.Value = "ACTIVO"

        oParameter = oCmd.Parameters.Add("@XmlTrx", SqlDbType.Text)
        oParameter.Value = ioProyecto.XmlTrx

        ' CodCtivo is VarChar in this method, whereas the others send it as Decimal.
        oParameter = oCmd.Parameters.Add("@CodCtivo", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.CodCtivo

        oParameter = oCmd.Parameters.Add("@ProyectoPF", SqlDbType.VarChar)
        oParameter.Value = ioProyecto.ProyectoPF

        ' The outcome again depends only on lError. sCampo supplies the failure text for the
        ' response below.
        sError = poGSQL.sql_EjecutarProcedimientoXTransaccion(oCmd, lError, sCampo)

        If (lError = 0) Then
            oCmd.Transaction.Commit()
            poGSQL.closeConnection()
            oRet.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return oRet
        Else
            oCmd.Transaction.Rollback()
            poGSQL.closeConnection()
            ' The description is lError immediately followed by the escaped sCampo, the same
            ' format used by every method in this class.
            oRet.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sCampo) & "</DESCRIPCION></RESPUESTA>")
            Return oRet
        End If


    End Function
#End Region

#End Region

End Class
