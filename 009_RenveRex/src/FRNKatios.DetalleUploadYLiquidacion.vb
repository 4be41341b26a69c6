' Writes upload-document detail rows and records loan settlements (liquidaciones) through SQL
' Server stored procedures, reporting each outcome as an XML document of the form
' RESPUESTA/ERROR[/DESCRIPCION], where ERROR 0 means success. The two UPDDetalleUploadDocumentos
' overloads and procesarLiquidacion open their own transaction through GSQL.crearTransaccion, then
' commit or roll it back themselves. procesarLiquidacion creates the journal entry, applies the
' settlement to the loan, then inserts the settlement header and its detail rows, all on one
' command and transaction. The remaining helpers run on a command the caller passes in and never
' commit, roll back or close it, so the caller owns that transaction.
Imports PrisaDex
Imports ElraZo
Imports System.Data.SqlClient
Imports System.Xml

Partial Public Class FRNKatios
#Region "Desembolso"

#Region "DetalleUploadDoc"

    ''' <summary>
    ''' Updates one upload-document detail row by calling SP_UPDDetUploadDoc inside a transaction of
    ''' its own, scoped to the current gsIdKatios. It commits on success and rolls back on failure.
    ''' </summary>
    Public Function UPDDetalleUploadDocumentos(sEntidad As String,
                                                    sCodPrincipal As String,
                                                    sIdDiario As String,
                                                    sReferencia1 As String,
                                                    sReferencia2 As String) As XmlDocument
        Dim oRta As New XmlDocument
        Dim sRespuesta As String
        Dim bError As Boolean
        Dim CmdSQL As SqlCommand = Nothing
        Try
            Dim oRtaPro As New XmlDocument
            Dim oGsql As New GSQL(Me.gsConexion)
            Dim oGlobales As Globales
            Dim msjError As String
            Dim lError As Long
            oGlobales = Globales.GetInstance
            Dim oParameter As New SqlParameter
            bError = False

            ' crearTransaccion returns a command already bound to an open connection and
            ' transaction, or Nothing when that setup fails; lError and msjError receive the
            ' failure details.
            CmdSQL = oGsql.crearTransaccion(lError, msjError)
            If CmdSQL Is Nothing Then
                oGsql.closeConnection()
                ' The caller gets Nothing here rather than an XML response, so callers must test
                ' for Nothing before reading the RESPUESTA nodes.
                Return Nothing
            Else
                CmdSQL.CommandType = CommandType.StoredProcedure
                CmdSQL.CommandText = "SP_UPDDetUploadDoc"
                ' Clearing the collection guarantees that only the six parameters added below are
                ' sent, whatever the command carried before.
                CmdSQL.Parameters.Clear()

                oParameter = CmdSQL.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                oParameter.Value = Me.gsIdKatios

                oParameter = CmdSQL.Parameters.Add("@Entidad", SqlDbType.VarChar)
                oParameter.Value = sEntidad

                oParameter = CmdSQL.Parameters.Add("@CodPrincipal", SqlDbType.VarChar)
                oParameter.Value = sCodPrincipal

                oParameter = CmdSQL.Parameters.Add("@IdDiario", SqlDbType.VarChar)
                oParameter.Value = sIdDiario

                oParameter = CmdSQL.Parameters.Add("@Referencia1", SqlDbType.VarChar)
                oParameter.Value = sReferencia1

                oParameter = CmdSQL.Parameters.Add("@Referencia2", SqlDbType.VarChar)
                oParameter.Value = sReferencia2

                ' A database failure comes back through lError and msjError instead of being
                ' thrown. The returned text in sRespuesta is not used to decide the outcome.
                sRespuesta = oGsql.sql_EjecutarProcedimientoXTransaccion(CmdSQL, lError, msjError)
                bError = (lError <> 0)
                If bError = True Then
                    ' The rollback has to run while the connection is still open, which is why it
                    ' comes before Close on both the error and the commit paths.
                    CmdSQL.Transaction.Rollback()
                    CmdSQL.Connection.Close()
                    ' The stored procedure's own error code and message are passed through to the
                    ' caller unchanged.
                    oRta.LoadXml("<RESPUESTA><ERROR>" & lError & "</ERROR><DESCRIPCION>" & msjError & "</DESCRIPCION></RESPUESTA>")
                    Return oRta
                Else
                    CmdSQL.Transaction.Commit()
                    CmdSQL.Connection.Close()
                    oRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                    Return oRta
                End If
            End If
        Catch ex As Exception
            ' An exception may be thrown before crearTransaccion has returned a command, or after
            ' the transaction has ended, so both references are checked before any rollback or
            ' close.
            If Not CmdSQL Is Nothing Then
                If Not CmdSQL.Transaction Is Nothing Then
                    CmdSQL.Transaction.Rollback()
                End If
                CmdSQL.Connection.Close()
            End If
            oRta = New XmlDocument
            ' Code 999 marks an unexpected exception, as opposed to an error reported by the
            ' stored procedure.
            oRta.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>Error Inesperado: " & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return oRta
        End Try
    End Function

    ''' <summary>
    ''' Batch form of the update above. It runs SP_UPDDetUploadDoc once for each list item on a
    ''' single transaction, so either every row is applied or none is.
    ''' </summary>
    Public Function UPDDetalleUploadDocumentos(oListDetalleUD As List(Of DetalleUploadDoc)) As XmlDocument
        Dim oRta As New XmlDocument
        Dim sRespuesta As String
        Dim bError As Boolean
        Dim CmdSQL As SqlCommand = Nothing
        Try
            Dim oRtaPro As New XmlDocument
            Dim oGsql As New GSQL(Me.gsConexion)
            Dim oGlobales As Globales
            Dim msjError As String
            Dim lError As Long
            oGlobales = Globales.GetInstance
            Dim oParameter As New SqlParameter
            bError = False

            CmdSQL = oGsql.crearTransaccion(lError, msjError)
            If CmdSQL Is Nothing Then
                oGsql.closeConnection()
                Return Nothing
            Else
                CmdSQL.CommandType = CommandType.StoredProcedure
                CmdSQL.CommandText = "SP_UPDDetUploadDoc"
                ' The same command and transaction are reused for each item, so the parameters are
                ' cleared and added again on every pass.
                For Each oDet In oListDetalleUD
                    CmdSQL.Parameters.Clear()

                    oParameter = CmdSQL.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                    oParameter.Value = Me.gsIdKatios

                    oParameter = CmdSQL.Parameters.Add("@Entidad", SqlDbType.VarChar)
                    oParameter.Value = oDet.Entidad

                    oParameter = CmdSQL.Parameters.Add("@CodPrincipal", SqlDbType.VarChar)
                    oParameter.Value = oDet.CodPrincipal

                    oParameter = CmdSQL.Parameters.Add("@IdDiario", SqlDbType.VarChar)
                    oParameter.Value = oDet.IdDiario

                    oParameter = CmdSQL.Parameters.Add("@Referencia1", SqlDbType.VarChar)
                    oParameter.Value = oDet.Referencia1

                    oParameter = CmdSQL.Parameters.Add("@Referencia2", SqlDbType.VarChar)
                    oParameter.Value = oDet.Referencia2


                    sRespuesta = oGsql.sql_EjecutarProcedimientoXTransaccion(CmdSQL, lError, msjError)
                    If lError = 0 Then
                        bError = False
                    Else
                        bError = True
                        ' The loop stops at the first failing row. The rollback below then also
                        ' undoes the rows that had already succeeded. For example, if the third of
                        ' five rows fails, rows one and two are rolled back and rows four and five
                        ' never run.
                        Exit For
                    End If
                Next
                ' bError reflects only the last row that ran. This is enough because the loop
                ' exits as soon as any row fails.
                If bError = True Then
                    CmdSQL.Transaction.Rollback()
                    CmdSQL.Connection.Close()
                    oRta.LoadXml("<RESPUESTA><ERROR>" & lError & "</ERROR><DESCRIPCION>" & msjError & "</DESCRIPCION></RESPUESTA>")
                    Return oRta
                Else
                    ' With an empty list the loop never runs and bError keeps its initial False
                    ' value, so an empty transaction is committed and ERROR 0 is returned.
                    CmdSQL.Transaction.Commit()
                    CmdSQL.Connection.Close()
                    oRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                    Return oRta
                End If
            End If
        Catch ex As Exception
            If Not CmdSQL Is Nothing Then
                If Not CmdSQL.Transaction Is Nothing Then
                    CmdSQL.Transaction.Rollback()
                End If
                CmdSQL.Connection.Close()
            End If
            oRta = New XmlDocument
            oRta.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>Error Inesperado: " & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return oRta
        End Try
    End Function

#End Region

#Region "Liquidacion prestamo"

    ''' <summary>
    ''' Returns 1 when the product's payment configuration holds an account whose TPPAL and NOMBRE
    ''' together equal sConcepto and which is not marked AFECTASF="0". Otherwise, and on any
    ''' exception, it returns 0.
    ''' </summary>
    Public Function getAplicaSFxConcepto(sProducto As String, sConcepto As String) As Integer
        Try
            Dim oRtaFdo As New XmlDocument
            Dim oRtaPro As New XmlDocument
            Dim sTPPAL, sNOMBRE As String
            Dim oNodoFdo As XmlNode

            sTPPAL = String.Empty
            sNOMBRE = String.Empty

            Dim oResult As Boolean = True
            ' The product-by-fund response carries, in the PagoCuota attribute of its first row, a
            ' second XML document that holds the account list. That document is parsed on its own
            ' here.
            oRtaFdo = empresa_DProductosxFondo(sProducto)

            Dim oNodoFdoP As XmlNode = oRtaFdo.SelectSingleNode("/RESPUESTA/row")
            oRtaPro.LoadXml(oNodoFdoP.Attributes("PagoCuota").Value)

            'PRODUCTO
            For Each oNodoFdo In oRtaPro.SelectNodes("/PGCUOTA/CXCXCP/CUENTA")
                ' Accounts that lack TPPAL or NOMBRE cannot be matched and are skipped.
                If Not oNodoFdo Is Nothing AndAlso
                    Not oNodoFdo.Attributes("TPPAL") Is Nothing AndAlso
                    Not oNodoFdo.Attributes("NOMBRE") Is Nothing Then
                    ' The match key is the plain concatenation of the two attributes. For example,
                    ' TPPAL "A" with NOMBRE "B" matches sConcepto "AB".
                    sTPPAL = oNodoFdo.Attributes("TPPAL").Value
                    sNOMBRE = oNodoFdo.Attributes("NOMBRE").Value
                    'obtenemmos codigo contaCo del concepto
                    If sTPPAL & sNOMBRE = sConcepto Then
                        'buscamos si tiene swith que dice que no afecta.
                        If Not oNodoFdo.Attributes("AFECTASF") Is Nothing AndAlso oNodoFdo.Attributes("AFECTASF").Value = "0" Then
                            ' Only an explicit AFECTASF value of "0" turns a match into 0. A
                            ' missing attribute, or any other value, returns 1.
                            Return 0
                        End If
                        ' The search ends at the first matching account, so any later accounts
                        ' with the same key are never examined.
                        Return 1

                    End If

                End If
            Next
            ' No matching account returns the same 0 as an excluded one, so callers cannot tell
            ' the two cases apart.
            Return 0

        Catch ex As Exception
            ' Errors such as a missing row or unparseable PagoCuota text are swallowed and
            ' reported as 0.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Settles a loan in one transaction. Steps run in this order: create the journal entry, apply
    ''' the settlement to the loan, insert the settlement header, then insert its detail rows. Any
    ''' failure rolls everything back and returns a RESPUESTA error. The function has no declared
    ''' return type and returns the XML documents built below.
    ''' </summary>
    Public Function procesarLiquidacion(ByVal sTDocUsuarioActivo As String,
                                        ByVal sNDocUsuarioActivo As String,
                                        ByVal sParametros As String,
                                        ByVal sXMLPrestamo As String,
                                        ByVal sXMLLiquidacion As String)
        Dim oRta As New XmlDocument
        Dim lError As Long
        Dim ocmdEjecutar As SqlCommand = Nothing

        Try
            Dim RTADIARIO As New XmlDocument
            Dim sMsjError As String
            Dim ogsql As GSQL
            Dim oPrestamo As PRSTSM
            Dim osDominio As String
            ' The connection here comes from getEmpresaBDat(), unlike the other methods in this
            ' file, which use gsConexion.
            osDominio = getEmpresaBDat()
            ogsql = New GSQL(osDominio)

            Dim oLiquidacion As PrisaDex.PrstmsLiquidacion
            Dim oParam As XmlDocument
            Dim sFechaEfectiva, sMemo As String

            Dim sConcepto As String = "LIQUIDACION"

            oParam = New XmlDocument
            sMemo = String.Empty
            sFechaEfectiva = String.Empty
            ocmdEjecutar = ogsql.crearTransaccion(lError, sMsjError)

            If ocmdEjecutar Is Nothing Then
                ogsql.closeConnection()
                ' Exit Function returns Nothing rather than an error XML when no transaction could
                ' be opened.
                Exit Function
            End If

            ' sParametros must be well-formed XML, or LoadXml throws and the Catch returns code
            ' 999. MEMO and FECHAEFECTIVA are optional and default to empty strings.
            oParam.LoadXml(sParametros)

            If Not oParam.SelectSingleNode("/RESPUESTA/PARAMETROS/MEMO") Is Nothing Then
                sMemo = oParam.SelectSingleNode("/RESPUESTA/PARAMETROS/MEMO").InnerText
            End If

            If Not oParam.SelectSingleNode("/RESPUESTA/PARAMETROS/FECHAEFECTIVA") Is Nothing Then
                sFechaEfectiva = oParam.SelectSingleNode("/RESPUESTA/PARAMETROS/FECHAEFECTIVA").InnerText
            End If

            ' sXMLLiquidacion is turned into a PrstmsLiquidacion object. Its Valor feeds the
            ' journal entry, and the object later supplies the header and detail inserts.
            oLiquidacion = serializarClase(sXMLLiquidacion, "PrstmsLiquidacion")
            If oLiquidacion Is Nothing Then
                ocmdEjecutar.Transaction.Rollback()
                ocmdEjecutar.Connection.Close()
                oRta = New XmlDocument
                oRta.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>ERROR AL RETOMAR LAS LIQUIDACIONES.</DESCRIPCION></RESPUESTA>")
                Return oRta
            End If
            oPrestamo = New PRSTSM(Me.gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, "", sXMLPrestamo, False, True, "", "", "", Nothing, False, "")

            'Crear el diario para poder usar el impuesto con el idDiario
            RTADIARIO = armarTXRDIario(oPrestamo, sConcepto, oLiquidacion.Valor, ocmdEjecutar, "P", "0", "", sMemo, sFechaEfectiva)
            'diario normal
            If RTADIARIO.SelectSingleNode("/RESPUESTA/DIARIO") Is Nothing Then
                ' The journal entry must exist before the loan is settled, because liquidacion
                ' needs the new journal id read from /RESPUESTA/DIARIO. A response without that
                ' node aborts the whole operation.
                ocmdEjecutar.Transaction.Rollback()
                ocmdEjecutar.Connection.Close()
                oRta = New XmlDocument
                oRta.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>ERROR AL CREAR TRANSACCION EN EL DIARIO.</DESCRIPCION></RESPUESTA>")
                Return oRta
            End If

            ' liquidacion runs on the same command and transaction and signals failure only
            ' through lError, so lError is checked right after the call.
            oPrestamo.liquidacion(RTADIARIO.SelectSingleNode("/RESPUESTA/DIARIO").InnerText, sFechaEfectiva, ocmdEjecutar, lError, oLiquidacion)
            If lError <> 0 Then
                ocmdEjecutar.Transaction.Rollback()
                ocmdEjecutar.Connection.Close()
                oRta = New XmlDocument
                oRta.LoadXml("<RESPUESTA><ERROR>" & lError & "</ERROR><DESCRIPCION>ERROR AL LIQUIDAR EL PRESTAMO.</DESCRIPCION></RESPUESTA>")
                Return oRta
            End If

            'guardar la liquidacion
            oRta = PrstmsLiquidaciones_add(oLiquidacion, ocmdEjecutar)
            ' The insert helpers never roll back themselves. This method inspects their ERROR node
            ' and does the rollback and close, returning the helper's response unchanged.
            If oRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText <> "0" Then
                ocmdEjecutar.Transaction.Rollback()
                ocmdEjecutar.Connection.Close()
                Return oRta
            End If


            oRta = New XmlDocument
            ' Detail rows are inserted only after the header has been stored successfully.
            oRta = PrstmsLiquidacionesDetalle_add(oLiquidacion, ocmdEjecutar)
            If oRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText <> "0" Then
                ocmdEjecutar.Transaction.Rollback()
                ocmdEjecutar.Connection.Close()
                Return oRta
            End If

            ocmdEjecutar.Transaction.Commit()
            ocmdEjecutar.Connection.Close()
            ' On success the returned document is the ERROR 0 response from
            ' PrstmsLiquidacionesDetalle_add.
            Return oRta
        Catch ex As Exception
            ' The rollback is guarded because the exception may come from before crearTransaccion,
            ' when ocmdEjecutar is still Nothing.
            If Not ocmdEjecutar Is Nothing Then
                If Not ocmdEjecutar.Transaction Is Nothing Then
                    ocmdEjecutar.Transaction.Rollback()
                End If
                ocmdEjecutar.Connection.Close()
            End If
            oRta = New XmlDocument
            oRta.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>EXCEIPCION NO CONTROLADA EN NEGOCIO.</DESCRIPCION></RESPUESTA>")
            Return oRta
        End Try
    End Function

    ''' <summary>
    ''' Inserts a settlement header through SP_ADDLIQUIDACION on the caller's command and
    ''' transaction. It leaves commit, rollback and closing to the caller.
    ''' </summary>
    Public Function PrstmsLiquidaciones_add(ByVal oPrstmsLiquidacion As PrisaDex.PrstmsLiquidacion, oCmdEjecutar As System.Data.SqlClient.SqlCommand) As XmlDocument
        Dim oRtaFdo As New XmlDocument
        Dim sRespuesta As String
        Dim lError As Long
        Try
            Dim oRta As New XmlDocument
            Dim ogsql As New GSQL(Me.gsConexion)
            Dim oGlobales As Globales
            Dim msjError As String
            oGlobales = Globales.GetInstance
            Dim oParameter As New SqlParameter

            ' The command arrives still holding whatever parameters the caller's previous step
            ' used, so they are cleared before this procedure's parameters are added.
            oCmdEjecutar.Parameters.Clear()
            'Agregar registro
            oCmdEjecutar.CommandType = CommandType.StoredProcedure
            oCmdEjecutar.CommandText = "SP_ADDLIQUIDACION"

            oParameter = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            oParameter.Value = Me.gsIdKatios

            oParameter = oCmdEjecutar.Parameters.Add("@IdLiquidacion", SqlDbType.VarChar)
            oParameter.Value = oPrstmsLiquidacion.Liquidacion

            oParameter = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.VarChar)
            oParameter.Value = oPrstmsLiquidacion.IdPrestamo

            ' The start and end dates are sent as SQL Date values, while the amount and
            ' forgiveness values are sent as VarChar.
            oParameter = oCmdEjecutar.Parameters.Add("@Fecha", SqlDbType.Date)
            oParameter.Value = oPrstmsLiquidacion.FechaInicio

            oParameter = oCmdEjecutar.Parameters.Add("@Tipo", SqlDbType.VarChar)
            oParameter.Value = oPrstmsLiquidacion.Tipo

            oParameter = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar)
            oParameter.Value = oPrstmsLiquidacion.Valor

            oParameter = oCmdEjecutar.Parameters.Add("@Condonacion", SqlDbType.VarChar)
            oParameter.Value = oPrstmsLiquidacion.Condonacion

            oParameter = oCmdEjecutar.Parameters.Add("@Referencia", SqlDbType.VarChar)
            oParameter.Value = oPrstmsLiquidacion.Referencia

            oParameter = oCmdEjecutar.Parameters.Add("@FechaFin", SqlDbType.Date)
            oParameter.Value = oPrstmsLiquidacion.FechaFin

            ' The GSQL instance only executes the caller's command, so the insert joins the
            ' caller's transaction rather than the connection named by gsConexion.
            sRespuesta = ogsql.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, msjError)
            If lError = 0 Then
                oRtaFdo.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                oRtaFdo.LoadXml("<RESPUESTA><ERROR>" & lError & "</ERROR><DESCRIPCION>" & msjError & "</DESCRIPCION></RESPUESTA>")
            End If
            Return oRtaFdo
        Catch ex As Exception
            ' The exception message is not included in this response; only the fixed text and code
            ' 999 reach the caller.
            oRtaFdo = New XmlDocument
            oRtaFdo.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>Error: Excepcion no controlada, al agregar la liquidacion</DESCRIPCION></RESPUESTA>")
            Return oRtaFdo
        End Try
    End Function

    ''' <summary>
    ''' Inserts each entry of LiquidacionDetalle through SP_ADDLIQUIDACIONDETALLE on the caller's
    ''' command and transaction. Each row carries its own IdLiquidacion value.
    ''' </summary>
    Public Function PrstmsLiquidacionesDetalle_add(ByVal oPrstmsLiquidacion As PrisaDex.PrstmsLiquidacion, oCmdEjecutar As System.Data.SqlClient.SqlCommand) As XmlDocument
        Dim oRtaFdo As New XmlDocument
        Dim sRespuesta As String
        Dim lError As Long
        Try
            Dim oRta As New XmlDocument
            Dim ogsql As New GSQL(Me.gsConexion)
            Dim oGlobales As Globales
            Dim msjError As String
            oGlobales = Globales.GetInstance
            Dim oParameter As New SqlParameter

            ' Parameters are rebuilt for every detail entry, because the single shared command is
            ' executed once for each entry.
            For Each oliqdet In oPrstmsLiquidacion.LiquidacionDetalle

                oCmdEjecutar.Parameters.Clear()
                'Agregar registro
                oCmdEjecutar.CommandType = CommandType.StoredProcedure
                oCmdEjecutar.CommandText = "SP_ADDLIQUIDACIONDETALLE"

                oParameter = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                oParameter.Value = Me.gsIdKatios

                oParameter = oCmdEjecutar.Parameters.Add("@IdLiquidacion", SqlDbType.VarChar)
                oParameter.Value = oliqdet.IdLiquidacion


                oParameter = oCmdEjecutar.Parameters.Add("@Concepto", SqlDbType.VarChar)
                oParameter.Value = oliqdet.Concepto


                oParameter = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar)
                oParameter.Value = oliqdet.Valor

                oParameter = oCmdEjecutar.Parameters.Add("@Condonacion", SqlDbType.VarChar)
                oParameter.Value = oliqdet.Condonacion

                oParameter = oCmdEjecutar.Parameters.Add("@Tipo", SqlDbType.VarChar)
                oParameter.Value = oliqdet.Tipo

                sRespuesta = ogsql.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, msjError)
                If lError <> 0 Then

                    ' The method returns on the first failing row. Rows inserted before it stay in
                    ' the caller's transaction until the caller rolls it back.
                    oRtaFdo.LoadXml("<RESPUESTA><ERROR>" & lError & "</ERROR><DESCRIPCION>" & msjError & "</DESCRIPCION></RESPUESTA>")
                    Return oRtaFdo
                End If

            Next
            ' If LiquidacionDetalle is empty, lError keeps its default of 0 and the method reports
            ' success.
            If lError = 0 Then
                oRtaFdo.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                oRtaFdo.LoadXml("<RESPUESTA><ERROR>" & lError & "</ERROR><DESCRIPCION>" & msjError & "</DESCRIPCION></RESPUESTA>")
            End If
            Return oRtaFdo
        Catch ex As Exception
            oRtaFdo = New XmlDocument
            oRtaFdo.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>Error: Excepcion no controlada, al agregar la liquidacion</DESCRIPCION></RESPUESTA>")
            Return oRtaFdo
        End Try
    End Function

    ''' <summary>
    ''' Runs SP_ACTPROCLIQUIDACION on the caller's command and transaction to process a settlement
    ''' payment. The database error code is returned through the ByRef lError, and any failure is
    ''' mapped to response code 10003.
    ''' </summary>
    Public Function procesarPagoLiquidacion(oCmdEjecutar As SqlCommand, ByRef lError As Long, sIDLiquidacion As String, sTipoLiquidacion As String, sIDPrestamo As String) As XmlDocument
        Dim oGlobales As Globales = Globales.GetInstance
        Dim sRespuesta, msjError As String
        Try
            Dim xRta As New XmlDocument
            Dim ogsql As New GSQL(Me.gsConexion)
            oGlobales = Globales.GetInstance
            Dim oParameter As New SqlParameter

            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandType = CommandType.StoredProcedure
            oCmdEjecutar.CommandText = "SP_ACTPROCLIQUIDACION"
            oParameter = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            oParameter.Value = Me.gsIdKatios

            ' The ids arrive as strings but are typed Decimal. The conversion happens when the
            ' command executes, so a non-numeric id ends in the Catch with code 10003.
            oParameter = oCmdEjecutar.Parameters.Add("@Idprestamo", SqlDbType.Decimal)
            oParameter.Value = sIDPrestamo

            oParameter = oCmdEjecutar.Parameters.Add("@IdLiquidacion", SqlDbType.Decimal)
            oParameter.Value = sIDLiquidacion

            oParameter = oCmdEjecutar.Parameters.Add("@TipoLiquidacion", SqlDbType.VarChar)
            oParameter.Value = sTipoLiquidacion

            ' The caller reads lError to decide whether to roll back, because this method never
            ' touches the transaction.
            sRespuesta = ogsql.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, msjError)
            If lError = 0 Then
                Return oGlobales.ArmarRtaError("0", "")
            Else
                Return oGlobales.ArmarRtaError("10003", msjError)
            End If
        Catch ex As Exception
            ' lError is not changed on an exception, so callers should also check the returned
            ' code.
            Return oGlobales.ArmarRtaError("10003", ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Marks the TRXFechas rows of the current gsIdKatios and journal id as 'Reversado', using a
    ''' parameterized UPDATE on the caller's command and transaction.
    ''' </summary>
    Public Function reversarFechaConfirmacion(oCmdEjecutar As SqlCommand, ByRef lError As Long, sIdiario As String) As XmlDocument
        Dim oGlobales As Globales = Globales.GetInstance
        Dim sRespuesta, msjError As String
        Try
            Dim xRta As New XmlDocument
            Dim ogsql As New GSQL(Me.gsConexion)
            oGlobales = Globales.GetInstance
            Dim oParameter As New SqlParameter

            oCmdEjecutar.Parameters.Clear()
            ' This is plain SQL text rather than a stored procedure, and it is run through the
            ' same execution helper as the stored procedures.
            oCmdEjecutar.CommandType = CommandType.Text
            oCmdEjecutar.CommandText = "UPDATE TRXFechas SET Estado = 'Reversado' WHERE IdKatios = @IdKatios AND  IdDiario = @IdDiario "
            oParameter = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            ' If() substitutes an empty string for Nothing, so each parameter always has a value.
            ' With an empty id the UPDATE simply matches rows whose id is empty.
            oParameter.Value = If(Me.gsIdKatios, String.Empty)

            oParameter = oCmdEjecutar.Parameters.Add("@IdDiario", SqlDbType.VarChar)
            oParameter.Value = If(sIdiario, String.Empty)

            ' The result does not depend on how many rows are updated. Zero matching rows still
            ' yields lError 0 and a "0" response.
            sRespuesta = ogsql.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, msjError)
            If lError = 0 Then
                Return oGlobales.ArmarRtaError("0", "")
            Else
                Return oGlobales.ArmarRtaError("10003", msjError)
            End If
        Catch ex As Exception
            Return oGlobales.ArmarRtaError("10003", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reverses a settlement payment through SP_REVPROCLIQUIDACION on the caller's command and
    ''' transaction. It follows the same lError and code 10003 conventions as
    ''' procesarPagoLiquidacion.
    ''' </summary>
    Public Function reversarPagoLiquidacion(oCmdEjecutar As SqlCommand, ByRef lError As Long, sIDLiquidacion As String, sIDPrestamo As String) As XmlDocument
        Dim oGlobales As Globales = Globales.GetInstance
        Dim sRespuesta, msjError As String
        Try
            Dim xRta As New XmlDocument
            Dim ogsql As New GSQL(Me.gsConexion)
            oGlobales = Globales.GetInstance
            Dim oParameter As New SqlParameter

            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandType = CommandType.StoredProcedure
            ' Unlike the payment step, the reversal sends no settlement type, only the gsIdKatios,
            ' loan and settlement ids.
            oCmdEjecutar.CommandText = "SP_REVPROCLIQUIDACION"
            oParameter = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            oParameter.Value = Me.gsIdKatios

            oParameter = oCmdEjecutar.Parameters.Add("@Idprestamo", SqlDbType.Decimal)
            oParameter.Value = sIDPrestamo

            oParameter = oCmdEjecutar.Parameters.Add("@IdLiquidacion", SqlDbType.Decimal)
            oParameter.Value = sIDLiquidacion

            sRespuesta = ogsql.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, msjError)
            If lError = 0 Then
                Return oGlobales.ArmarRtaError("0", "")
            Else
                Return oGlobales.ArmarRtaError("10003", msjError)
            End If
        Catch ex As Exception
            Return oGlobales.ArmarRtaError("10003", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reverses the generation of a settlement through SP_REVGENLIQUIDACION. It uses the caller's
    ''' transaction and the same ByRef lError and 10003 conventions as the other reversal helpers.
    ''' </summary>
    Public Function reversarGeneracionLiquidacion(oCmdEjecutar As SqlCommand, ByRef lError As Long, sIDLiquidacion As String, sIDPrestamo As String) As XmlDocument
        Dim oGlobales As Globales = Globales.GetInstance
        Dim sRespuesta, msjError As String
        Try
            Dim xRta As New XmlDocument
            Dim ogsql As New GSQL(Me.gsConexion)
            oGlobales = Globales.GetInstance
            Dim oParameter As New SqlParameter

            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandType = CommandType.StoredProcedure
            oCmdEjecutar.CommandText = "SP_REVGENLIQUIDACION"
            oParameter = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            oParameter.Value = Me.gsIdKatios

            oParameter = oCmdEjecutar.Parameters.Add("@Idprestamo", SqlDbType.Decimal)
            oParameter.Value = sIDPrestamo

            oParameter = oCmdEjecutar.Parameters.Add("@IdLiquidacion", SqlDbType.Decimal)
            oParameter.Value = sIDLiquidacion

            ' Both ids are bound as Decimal from strings, so a non-numeric id raises an exception
            ' during execution and is reported as code 10003 with the exception message.
            sRespuesta = ogsql.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, msjError)
            If lError = 0 Then
                Return oGlobales.ArmarRtaError("0", "")
            Else
                Return oGlobales.ArmarRtaError("10003", msjError)
            End If
        Catch ex As Exception
            Return oGlobales.ArmarRtaError("10003", ex.Message)
        End Try
    End Function
#End Region


#End Region

End Class
