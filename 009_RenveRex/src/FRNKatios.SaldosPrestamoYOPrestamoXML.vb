' Reads and updates loan records in SQL Server through the GSQL helper and returns every result as
' an XmlDocument. Most methods follow the same path: open a command (crearComando) or a
' transaction (crearTransaccion), set a stored procedure and its parameters, run it, and on a
' nonzero return code replace the result with a RESPUESTA/ERROR document. The class fields
' gsConexion and gsIdKatios are shared by every method; gsIdKatios is passed as the first filter
' of most queries. get_OPrestamoXML builds a PRSTSM from SP_GETPRESTAMO rows, enriches it with
' payments, sale values and additionals, then returns its plan XML. get_OPrestamoPagoTrxCompWeb
' runs get_OPrestamoXML and get_OPrestamoPagoTrx for each listed loan under one transaction,
' writes the collected comparisons to a daily text file, and then commits or rolls back.
Imports PrisaDex
Imports ElraZo
Imports System.Data.SqlTypes
Imports System.IO
Imports System.Xml


Partial Public Class FRNKatios

    ''' <summary>
    ''' Writes the balance fields of prestamo through SP_UPDPRESTAMOSSALDOS inside its own
    ''' transaction. It returns an ERROR 0 response on success and an ERROR 10004 response with the
    ''' return code and message on failure. It returns Nothing when the transaction cannot be
    ''' opened, so callers must handle both Nothing and the error document.
    ''' </summary>
    Public Function prestamos_updSaldosP(prestamo As PRSTSM) As Xml.XmlDocument

        Dim oRtaError As New Xml.XmlDocument
        Dim oRtaDoc As New Xml.XmlDocument
        Dim Grabo As String
        Dim giReturn, goReturn As Long
        Dim oCmd As SqlClient.SqlCommand
        Dim oGSQL As New GSQL(gsConexion)
        Dim g As Globales = Globales.GetInstance
        Dim oParam As New SqlClient.SqlParameter
        Dim sErrorMsg As String

        ' crearTransaccion reports failure by returning Nothing, with the code in giReturn. The
        ' connection is still closed before leaving.
        oCmd = oGSQL.crearTransaccion(giReturn, sErrorMsg)
        If oCmd Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If

        ' The command comes from crearTransaccion, so any parameters it carries are cleared before
        ' this procedure's own set is added.
        oCmd.Parameters.Clear()
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_UPDPRESTAMOSSALDOS"

        oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        oParam = oCmd.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
        oParam.Value = prestamo.IdPrestamo

        oParam = oCmd.Parameters.Add("@Ctivo", SqlDbType.Decimal)
        oParam.Value = prestamo.Ctivo

        oParam = oCmd.Parameters.Add("@Ccausadas", SqlDbType.Int)
        ' PRSTMSSALDOS may be absent. The three counters then go as 0, while the date and amount
        ' parameters below go as Nothing.
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oParam.Value = prestamo.PRSTMSSALDOS.Ccausadas
        Else
            oParam.Value = 0
        End If


        oParam = oCmd.Parameters.Add("@Cpagadas", SqlDbType.Int)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oParam.Value = prestamo.PRSTMSSALDOS.Cpagadas
        Else
            oParam.Value = 0
        End If


        oParam = oCmd.Parameters.Add("@Cvencidas", SqlDbType.Int)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oParam.Value = prestamo.PRSTMSSALDOS.Cvencidas
        Else
            oParam.Value = 0
        End If

        ' An ADO.NET parameter whose Value is Nothing is not sent at all, so the procedure's
        ' default for it applies. This differs from DBNull.Value, which sends an explicit SQL
        ' NULL.
        oParam = oCmd.Parameters.Add("@FechaUltimoPago", SqlDbType.Date)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oParam.Value = prestamo.PRSTMSSALDOS.FechaUltimoPago
        Else
            oParam.Value = Nothing
        End If

        oParam = oCmd.Parameters.Add("@CapitalVencido", SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oParam.Value = prestamo.PRSTMSSALDOS.CapitalVencido
        Else
            oParam.Value = Nothing
        End If

        oParam = oCmd.Parameters.Add("@SaldoAFavor", SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oParam.Value = prestamo.PRSTMSSALDOS.SaldoAFavor
        Else
            oParam.Value = Nothing
        End If

        oParam = oCmd.Parameters.Add("@SCActual", SqlDbType.Decimal)
        ' SCActual is tested on its own because it can be Nothing even when PRSTMSSALDOS exists.
        ' In both cases it is sent as an explicit NULL, unlike the other amounts.
        If Not prestamo.PRSTMSSALDOS Is Nothing AndAlso Not prestamo.PRSTMSSALDOS.SCActual Is Nothing Then
            oParam.Value = prestamo.PRSTMSSALDOS.SCActual
        Else
            oParam.Value = DBNull.Value
        End If

        oParam = oCmd.Parameters.Add("@InteresesCapital", SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oParam.Value = prestamo.PRSTMSSALDOS.InteresesCapital
        Else
            oParam.Value = Nothing
        End If

        oParam = oCmd.Parameters.Add("@SaldoCapital", SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oParam.Value = prestamo.PRSTMSSALDOS.SaldoCapital
        Else
            oParam.Value = Nothing
        End If

        oParam = oCmd.Parameters.Add("@SCAK", SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oParam.Value = prestamo.PRSTMSSALDOS.SCAK
        Else
            oParam.Value = Nothing
        End If

        oParam = oCmd.Parameters.Add("@SCAI", SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oParam.Value = prestamo.PRSTMSSALDOS.SCAI
        Else
            oParam.Value = Nothing
        End If

        oParam = oCmd.Parameters.Add("@IMTOTAL", SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oParam.Value = prestamo.PRSTMSSALDOS.IMTOTAL
        Else
            oParam.Value = Nothing
        End If

        oParam = oCmd.Parameters.Add("@KPAGADO", SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oParam.Value = prestamo.PRSTMSSALDOS.KPAGADO
        Else
            oParam.Value = Nothing
        End If

        oParam = oCmd.Parameters.Add("@IPAGADO", SqlDbType.Decimal)
        If Not prestamo.PRSTMSSALDOS Is Nothing Then
            oParam.Value = prestamo.PRSTMSSALDOS.IPAGADO
        Else
            oParam.Value = Nothing
        End If

        ' giReturn and sErrorMsg are overwritten by this call, and giReturn alone decides between
        ' commit and rollback below.
        Grabo = oGSQL.sql_EjecutarProcedimientoXTransaccion(oCmd, giReturn, sErrorMsg)

        ' Commit or rollback always comes before closeConnection, because the transaction lives on
        ' that connection.
        If giReturn = 0 Then
            oCmd.Transaction.Commit()
            oGSQL.closeConnection()
            oRtaError.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oCmd.Transaction.Rollback()
            oGSQL.closeConnection()
            ' The description joins the code and the message with no separator. For example, code
            ' 5 and message "fallo" give "5fallo".
            oRtaError.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & giReturn & sErrorMsg & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oRtaError

    End Function

    ''' <summary>
    ''' Lists the PrestamosCargos rows of one loan as XML. With FOR XML RAW, TYPE, each row becomes
    ''' a row element whose columns are attributes.
    ''' </summary>
    Public Function getPagos(sIdprestamo As String) As Xml.XmlDocument
        Dim lgiReturn As Int64
        Dim oRtaXML As New Xml.XmlDocument

        Dim sConsulta, sErrorMsg As String
        Dim XPrestamo, xRta As Xml.XmlDocument
        Dim InstKatios As New GSQL(gsConexion)

        sConsulta = " select * from PrestamosCargos WITH (NOLOCK) "

        ' Single quotes in sIdprestamo are doubled, so the value stays inside its SQL string
        ' literal.
        sConsulta &= " where IdKatios='" & gsIdKatios & "' and IdPrestamo='" & Replace(sIdprestamo, "'", "''") & _
          "' for xml raw,type "

        XPrestamo = InstKatios.sql_SeleccionRegistrosXML(sConsulta, lgiReturn, sErrorMsg)

        ' On a nonzero code, the document returned by the helper is reused and reloaded with an
        ' ERROR 10003 response.
        If lgiReturn = 0 Then
            Return XPrestamo
        Else
            XPrestamo.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lgiReturn & sErrorMsg & "</DESCRIPCION></RESPUESTA>")
            Return XPrestamo
        End If
    End Function

    ''' <summary>
    ''' Runs SP_GetTableroOperativo for today and for the same day one and two months back.
    ''' SqlDbType.Date keeps only the date part of Now.
    ''' </summary>
    Public Function get_TableroOperaciones() As Xml.XmlDocument
        Dim lgiReturn As Int64
        Dim sErrorMsg As String

        Dim InstKatios As New GSQL(gsConexion)
        Dim oCmd As SqlClient.SqlCommand
        Dim oParam As New SqlClient.SqlParameter
        Dim xTablero As New Xml.XmlDocument
        Dim xRta As Xml.XmlDocument

        oCmd = InstKatios.crearComando(lgiReturn, sErrorMsg)
        If oCmd Is Nothing Then
            InstKatios.closeConnection()
            Return Nothing
        End If


        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_GetTableroOperativo"

        oParam = oCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        oParam = oCmd.Parameters.Add("@Fecha", SqlDbType.Date)
        oParam.Value = Now()

        oParam = oCmd.Parameters.Add("@Fecha1", SqlDbType.Date)
        ' AddMonths clamps to the last valid day. Run on the 31st of a month that follows a 30-day
        ' month, Fecha1 falls on the 30th.
        oParam.Value = Now().AddMonths(-1)

        oParam = oCmd.Parameters.Add("@Fecha2", SqlDbType.Date)
        oParam.Value = Now().AddMonths(-2)

        '''RecordSet
        xRta = New Xml.XmlDocument
        xRta = InstKatios.sql_SeleccionRegistrosXMLExplicit(oCmd, lgiReturn, sErrorMsg, False)

        If lgiReturn <> 0 Then
            xRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lgiReturn & sErrorMsg & "</DESCRIPCION></RESPUESTA>")
        End If


        Return xRta
    End Function

    ''' <summary>
    ''' Runs SP_GETLIQUIDACION on the caller's command, so it executes on the caller's connection
    ''' and any transaction it holds. The InstKatios instance only parses the result.
    ''' </summary>
    Public Function getPrstmsLiquidacionxDiario(sIDDiario As String, ByVal oCmdEjecutar As SqlClient.SqlCommand) As Xml.XmlDocument

        Dim lgiReturn As Int64
        Dim sErrorMsg As String

        Try
            Dim dtbArchivos As XmlDocument
            Dim dtbArchivos1 As XmlDocument
            Dim xRtaPlanPagos As New Xml.XmlDocument
            Dim InstKatios As New GSQL(gsConexion)
            Dim oCmd As SqlClient.SqlCommand
            Dim oParam As New SqlClient.SqlParameter
            Dim xRta As Xml.XmlDocument

            dtbArchivos1 = New XmlDocument

            ' Clearing the parameters removes anything the caller left on oCmdEjecutar, so the
            ' caller must set them again before reusing the command.
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandType = CommandType.StoredProcedure
            oCmdEjecutar.CommandText = "SP_GETLIQUIDACION"

            oParam = oCmdEjecutar.Parameters.Add("@IDKatios", SqlDbType.VarChar)
            oParam.Value = gsIdKatios

            oParam = oCmdEjecutar.Parameters.Add("@IDDIARIO", SqlDbType.Decimal)
            ' The string is converted to Decimal only when the command runs. A non-numeric value
            ' throws there, and the Catch turns that into a Nothing result.
            oParam.Value = sIDDiario

            Dim dtbArchivosxmlstr As New XmlDocument

            dtbArchivosxmlstr = InstKatios.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lgiReturn, sErrorMsg, False)
            ' The root is renamed by plain text replacement on OuterXml. Every opening and closing
            ' tag whose name begins with RESPUESTA is therefore renamed to LIQUIDACION.
            dtbArchivos1.LoadXml(dtbArchivosxmlstr.OuterXml.Replace("<RESPUESTA", "<LIQUIDACION").Replace("</RESPUESTA", "</LIQUIDACION"))

            Return dtbArchivos1

        Catch ex As Exception
            ' Any exception, from the database call or from LoadXml, makes the method return
            ' Nothing rather than an error document.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the sale record of one loan through SP_GETVtaFondoAct. A nonzero code yields the ERROR
    ''' 10003 response.
    ''' </summary>
    Public Function get_VentaFondoAct(isIdPrestamo As String) As Xml.XmlDocument
        Dim lgiReturn As Int64
        Dim sErrorMsg As String
        Dim InstKatios As New GSQL(gsConexion)
        Dim oCmd As SqlClient.SqlCommand
        Dim oParam As New SqlClient.SqlParameter
        Dim xPrestamo As New Xml.XmlDocument
        Dim xRta As Xml.XmlDocument

        oCmd = InstKatios.crearComando(lgiReturn, sErrorMsg)
        If oCmd Is Nothing Then
            InstKatios.closeConnection()
            Return Nothing
        End If

        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_GETVtaFondoAct"

        oParam = oCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        oParam = oCmd.Parameters.Add("@IdPrestamo ", SqlDbType.Int)
        oParam.Value = isIdPrestamo

        '''RecordSet
        xRta = New Xml.XmlDocument
        xRta = InstKatios.sql_SeleccionRegistrosXMLExplicit(oCmd, lgiReturn, sErrorMsg, False)

        If lgiReturn <> 0 Then
            xRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lgiReturn & sErrorMsg & "</DESCRIPCION></RESPUESTA>")
        End If

        Return xRta
    End Function

    ''' <summary>
    ''' Sends the quota document for one loan to SP_UPDVtaFondoAct. It uses a plain command from
    ''' crearComando, so this method has no commit or rollback step of its own.
    ''' </summary>
    Public Function act_VentaFondoAct(isIdPrestamo As String, xCuotas As XmlDocument) As Xml.XmlDocument
        Dim lgiReturn As Int64
        Dim sErrorMsg As String


        Dim InstKatios As New GSQL(gsConexion)
        Dim oCmd As SqlClient.SqlCommand
        Dim oParam As New SqlClient.SqlParameter
        Dim xPrestamo As New Xml.XmlDocument
        Dim xRta As Xml.XmlDocument

        oCmd = InstKatios.crearComando(lgiReturn, sErrorMsg)
        If oCmd Is Nothing Then
            InstKatios.closeConnection()
            Return Nothing
        End If

        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_UPDVtaFondoAct"

        oParam = oCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        oParam = oCmd.Parameters.Add("@IdPrestamo ", SqlDbType.Int)
        oParam.Value = isIdPrestamo


        oParam = oCmd.Parameters.Add("@idProyecto", SqlDbType.Int)
        ' Precondition: xCuotas must have a CUOTAS root with a PROYECTO attribute. Otherwise
        ' SelectSingleNode or Attributes yields Nothing, and the exception propagates to the
        ' caller.
        oParam.Value = xCuotas.SelectSingleNode("CUOTAS").Attributes("PROYECTO").Value

        oParam = oCmd.Parameters.Add("@xCuotas ", SqlDbType.Xml)
        ' The whole document, root included, is passed as a single xml-typed parameter.
        oParam.Value = xCuotas.OuterXml

        '''RecordSet
        xRta = New Xml.XmlDocument
        xRta = InstKatios.sql_SeleccionRegistrosXMLExplicit(oCmd, lgiReturn, sErrorMsg, False)

        If lgiReturn <> 0 Then
            ' Failures of this update are reported with code 10004, while the read methods here
            ' use 10003.
            xRta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lgiReturn & sErrorMsg & "</DESCRIPCION></RESPUESTA>")
        End If

        Return xRta
  
    End Function

#Region "Infroacion Cuotas"
    ''' <summary>
    ''' Executes the query text exactly as the caller passes it. CommandType keeps its Text default,
    ''' and no gsIdKatios filter is added, so the caller owns the full statement.
    ''' </summary>
    Public Function getInformacionMovDatacredito(ByVal query As String) As Xml.XmlDocument
        Dim lgiReturn As Int64
        Dim sErrorMsg As String

        Dim InstKatios As New GSQL(gsConexion)
        Dim oCmd As SqlClient.SqlCommand
        Dim oParam As New SqlClient.SqlParameter

        Dim xRta As Xml.XmlDocument

        oCmd = InstKatios.crearComando(lgiReturn, sErrorMsg)
        If oCmd Is Nothing Then
            InstKatios.closeConnection()
            Return Nothing
        End If

        oCmd.CommandText = query

        '''RecordSet
        xRta = New Xml.XmlDocument
        ' This is the only read here that passes True as the last argument, together with
        ' getInformacionArchivosLocal.
        xRta = InstKatios.sql_SeleccionRegistrosXMLExplicit(oCmd, lgiReturn, sErrorMsg, True)

        If lgiReturn <> 0 Then
            xRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lgiReturn & sErrorMsg & "</DESCRIPCION></RESPUESTA>")
        End If

        Return xRta
    End Function

#End Region

#Region "Lecturas Carpetas"
    ''' <summary>
    ''' Passes a path description document to SP_GetInfoFileSystem and returns its rows as XML, or
    ''' ERROR 10003 on a nonzero code.
    ''' </summary>
    Public Function getInformacionArchivosLocal(ByVal xmlRuta As XmlDocument) As Xml.XmlDocument
        Dim lgiReturn As Int64
        Dim sErrorMsg As String

        Dim InstKatios As New GSQL(gsConexion)
        Dim oCmd As SqlClient.SqlCommand
        Dim oParam As New SqlClient.SqlParameter

        Dim xRta As Xml.XmlDocument

        oCmd = InstKatios.crearComando(lgiReturn, sErrorMsg)
        If oCmd Is Nothing Then
            InstKatios.closeConnection()
            Return Nothing
        End If

        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_GetInfoFileSystem"

        oParam = oCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        oParam = oCmd.Parameters.Add("@xmlRuta ", SqlDbType.Xml)
        oParam.Value = xmlRuta.OuterXml

        '''RecordSet
        xRta = New Xml.XmlDocument
        xRta = InstKatios.sql_SeleccionRegistrosXMLExplicit(oCmd, lgiReturn, sErrorMsg, True)

        If lgiReturn <> 0 Then
            xRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lgiReturn & sErrorMsg & "</DESCRIPCION></RESPUESTA>")
        End If

        Return xRta
    End Function
#End Region

    ''' <summary>
    ''' Loads one loan as a PRSTSM and returns TraerPlanXML(bTraerCuotas). It returns Nothing when
    ''' the command cannot be created, when the result has no root, or when the root has no
    ''' children. tipo is passed to the procedure unchanged. bValoresVenta and sIdProYVentaIn
    ''' control the sale-value overlay.
    ''' </summary>
    Public Function get_OPrestamoXML(ByVal isCtivo As String, ByVal sUrlStorage As String, Optional ByVal tipo As String = "1", Optional ByVal bValoresVenta As Boolean = False, Optional ByVal sIdProYVentaIn As String = "", Optional bTraerCuotas As Boolean = True) As Xml.XmlDocument
        Dim lgiReturn As Int64
        Dim sErrorMsg As String
        Dim InstKatios As New GSQL(gsConexion)
        Dim oCmd As SqlClient.SqlCommand
        Dim oParam As New SqlClient.SqlParameter
        Dim XPrestamo As New Xml.XmlDocument

        oCmd = InstKatios.crearComando(lgiReturn, sErrorMsg)
        If oCmd Is Nothing Then
            InstKatios.closeConnection()
            Return Nothing
        End If

        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_GETPRESTAMO"

        oParam = oCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        ' isCtivo is sent as @IdPrestamo. The same value is used later for getPagos.
        oParam = oCmd.Parameters.Add("@IdPrestamo ", SqlDbType.Decimal)
        oParam.Value = isCtivo

        oParam = oCmd.Parameters.Add("@Tipo", SqlDbType.VarChar)
        oParam.Value = tipo

        '''RecordSet
        XPrestamo = New Xml.XmlDocument
        XPrestamo = InstKatios.sql_SeleccionRegistrosXMLExplicit(oCmd, lgiReturn, sErrorMsg, False)

        ' A result without a root element closes the connection and returns Nothing.
        If Not XPrestamo.DocumentElement Is Nothing Then
            '''Mappeo de las propiedades.
            Dim objPRSTSM As New PRSTSM
            Dim oRowNode As Xml.XmlNode
            ' Each child is tried as a PRSTSM. Every success replaces objPRSTSM, so the last
            ' deserializable child wins. Children that do not deserialize are skipped silently. If
            ' none succeed, objPRSTSM stays a fresh PRSTSM.
            For Each oRowNode In XPrestamo.DocumentElement.ChildNodes
                Try
                    Dim serializer As New Xml.Serialization.XmlSerializer(objPRSTSM.GetType())
                    Dim rowsReader As New IO.StringReader(oRowNode.OuterXml)
                    Dim textRead As New Xml.XmlTextReader(rowsReader)
                    objPRSTSM = CType(serializer.Deserialize(textRead), PRSTSM)
                Catch ex As Exception
                End Try
            Next

            'valores a la venta 
            If bValoresVenta Then


                Dim ox As New XmlDocument


                ' A non-blank sIdProYVentaIn overrides both project fields before the sale lookup,
                ' so get_VentaPrestamo queries that project instead of the stored one.
                If Not sIdProYVentaIn.Trim.Equals(String.Empty) Then
                    objPRSTSM.IdProyectoVenta = sIdProYVentaIn.Trim
                    objPRSTSM.sProyectoProyectoVentaActivo = sIdProYVentaIn.Trim
                End If

                ' The sale lookup runs before the child-count check below, so it also runs when
                ' the root has no children.
                ox = get_VentaPrestamo(objPRSTSM.IdPrestamo, objPRSTSM.IdProyectoVenta)

                With ox


                    ' Only the first VXF node anywhere in the result is used. Each attribute is
                    ' copied only if present; absent ones keep the values taken from
                    ' SP_GETPRESTAMO.
                    If Not .SelectSingleNode("//VXF") Is Nothing Then

                        If Not .SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalInicial") Is Nothing Then objPRSTSM.CapitalInicial = .SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalInicial").Value

                        If Not .SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalSolicitado") Is Nothing Then objPRSTSM.CapitalSolicitado = .SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalSolicitado").Value

                        If Not .SelectSingleNode("//VXF").Attributes.GetNamedItem("Plazo") Is Nothing Then objPRSTSM.Plazo = .SelectSingleNode("//VXF").Attributes.GetNamedItem("Plazo").Value
                        If Not .SelectSingleNode("//VXF").Attributes.GetNamedItem("ValorCuotaCorriente") Is Nothing Then objPRSTSM.ValorCuotaCorriente = .SelectSingleNode("//VXF").Attributes.GetNamedItem("ValorCuotaCorriente").Value

                        ' ValorCuotaTotal uses ValorCuotaCorriente after the possible overwrite
                        ' above. For example, 150000 plus OtrosCargos 2500 gives 152500. CDbl
                        ' parses with the current culture's decimal separator.
                        If Not .SelectSingleNode("//VXF").Attributes.GetNamedItem("OtrosCargos") Is Nothing Then objPRSTSM.ValorCuotaTotal = CDbl(objPRSTSM.ValorCuotaCorriente) + CDbl(.SelectSingleNode("//VXF").Attributes.GetNamedItem("OtrosCargos").Value)

                        If Not .SelectSingleNode("//VXF").Attributes.GetNamedItem("Interes") Is Nothing Then objPRSTSM.Interes = .SelectSingleNode("//VXF").Attributes.GetNamedItem("Interes").Value


                    End If

                End With

            End If

            If XPrestamo.DocumentElement.ChildNodes.Count > 0 Then
                ' All enrichment shares one Try. If one step throws, for example getPagos, the
                ' later steps such as cargarAdministrativos and UrlStorage are skipped silently,
                ' and the loan is still returned.
                Try
                    objPRSTSM.Pagos = getPagos(isCtivo)
                    objPRSTSM.cargarAdministrativos()
                    ' This runs after cargarAdministrativos, so PrestamosCargos takes whatever
                    ' that call left in PrestamosCargosA.
                    objPRSTSM.PrestamosCargos = objPRSTSM.PrestamosCargosA
                    objPRSTSM.Adicionales = get_AdicionalesPrestamo(objPRSTSM.IdPrestamo)
                    objPRSTSM.UrlStorage = sUrlStorage
                Catch ex As Exception
                End Try

                Try
                    ' The connection is closed before cargarPRSTMSCC and TraerPlanXML, which work
                    ' from the in-memory XPrestamo and objPRSTSM. Errors while closing are
                    ' ignored.
                    InstKatios.closeConnection()
                    InstKatios = Nothing
                Catch ex As Exception
                End Try

                cargarPRSTMSCC(objPRSTSM, XPrestamo)

                Return (objPRSTSM.TraerPlanXML(bTraerCuotas))
            Else
                Try
                    InstKatios.closeConnection()
                    InstKatios = Nothing
                Catch ex As Exception
                End Try
                Return Nothing
            End If
        Else

            Try
                InstKatios.closeConnection()
                InstKatios = Nothing
            Catch ex As Exception
            End Try

            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Fills oPrestamo.PRSTMSCC with one PrstmsCC per /RESPUESTA/PRESTAMOS/row node of the loan
    ''' result. With no matching rows, an empty list is assigned.
    ''' </summary>
    Public Sub cargarPRSTMSCC(ByRef oPrestamo As PRSTSM, xPrestamo As XmlDocument)

        Try

            Dim _PRSTMSCC As List(Of PrisaDex.PrstmsCC)
            _PRSTMSCC = New List(Of PrisaDex.PrstmsCC)

            For Each oNode As XmlNode In xPrestamo.SelectNodes("/RESPUESTA/PRESTAMOS/row")
                Dim objPRSTMSCC As New PrisaDex.PrstmsCC()
                objPRSTMSCC = serializarClase(oNode.OuterXml, "PRSTMSCC")
                _PRSTMSCC.Add(objPRSTMSCC)
            Next
            ' The list is assigned only after every row converts. Any exception leaves
            ' oPrestamo.PRSTMSCC as it was before the call.
            oPrestamo.PRSTMSCC = _PRSTMSCC

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Runs a comparison for every loan returned by getPrestamosConsulta under one transaction. It
    ''' appends the SALDOSCORTE values to a daily CSV-style text file, then commits and returns the
    ''' COMAPARACIONES document when the summed return codes are 0. Otherwise it rolls back and
    ''' returns an error.
    ''' </summary>
    Public Function get_OPrestamoPagoTrxCompWeb(sTDocUsuarioActivo As String, sNDocUsuarioActivo As String, sUrlStorage As String, sParametros As String) As Xml.XmlDocument
        Dim g As Globales
        Dim xComparaciones As New Xml.XmlDocument
        Dim lgiReturn, goReturn As Long
        Dim sErrorMsg, a As String
        Dim oStreamWriter As StreamWriter
        Dim oCmd As SqlClient.SqlCommand
        Dim oResultado As New Xml.XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        Dim otmp As New XmlDocument
        g = Globales.GetInstance

        'Transaccion COMIT ROLLBACK 12072023 

        oCmd = oGSQL.crearTransaccion(goReturn, sErrorMsg)
        ' A failed crearTransaccion returns Nothing, not an error document.
        If oCmd Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If

        'Comparacion
        Dim comparacion As String
        Dim oResultadoA As String

        Dim oResultadoAOC As String
        Dim arhivoComp As String
        otmp = getPrestamosConsulta()


        comparacion = "<COMAPARACIONES>"
        Dim PRSTMSCOMP As XmlNode
        ' The path is relative to the document node, so it selects Prestamos elements directly
        ' under a RESPUESTA root. Names and the idprestamo attribute are matched case-sensitively.
        For Each PRSTMSCOMP In otmp.SelectNodes("RESPUESTA/Prestamos")
            oResultadoAOC = "Comparacion "
            ' get_OPrestamoXML opens its own connection, so loan loading is outside this
            ' transaction. Only get_OPrestamoPagoTrx receives oCmd.
            Dim xPrstComp As Xml.XmlDocument = get_OPrestamoXML(PRSTMSCOMP.Attributes("idprestamo").InnerText, sUrlStorage)
            ' One loan that cannot be loaded aborts the whole batch. The transaction is rolled
            ' back and the error carries that loan id.
            If xPrstComp Is Nothing Then
                oCmd.Transaction.Rollback()
                oGSQL.closeConnection()
                Return g.ArmarRtaError("10003", PRSTMSCOMP.Attributes("idprestamo").InnerText)
            End If
            ' oResultadoAOC starts as "Comparacion " on each pass and, after the call, is appended
            ' as is to the comparison text. The appended pieces must keep the whole string
            ' well-formed for LoadXml below.
            a = a & get_OPrestamoPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xPrstComp.OuterXml, sParametros, oCmd, goReturn, oResultadoAOC, Nothing, False).OuterXml
            comparacion = comparacion & oResultadoAOC
            ' The codes are summed, so any nonzero total rolls the batch back. For example,
            ' returns 0, 0 and 3 total 3.
            lgiReturn = lgiReturn + goReturn
        Next
        comparacion = comparacion & "</COMAPARACIONES>"
        xComparaciones.LoadXml(comparacion)
        ' One file per day under aoStorage.PathBase, named Comparacion plus year, month and day
        ' digits, so runs on the same day append to the same file.
        arhivoComp = aoStorage.PathBase & "/Comparacion" & Format(Now, "yyyyMMdd") & ".txt"


        If Not File.Exists(arhivoComp) Then
            oStreamWriter = New StreamWriter(arhivoComp)
            oStreamWriter.Close()
        End If

        ' The header line is appended on every run, so a file written by several runs that day
        ' holds several headers. The doubled comma after Subtotal leaves an empty column, and the
        ' rows below follow the same layout.
        oStreamWriter = File.AppendText(arhivoComp)
        Dim oRowComp As XmlNode
        oResultadoA = ""
        oResultadoA = "Libranza"
        oResultadoA = oResultadoA & ","
        oResultadoA = oResultadoA & "SaldoCapital"
        oResultadoA = oResultadoA & ","
        oResultadoA = oResultadoA & "CXC"
        oResultadoA = oResultadoA & ","
        oResultadoA = oResultadoA & "CuotaMes"
        oResultadoA = oResultadoA & ","
        oResultadoA = oResultadoA & "SaldoMora"
        oResultadoA = oResultadoA & ","
        oResultadoA = oResultadoA & "IntFinales"
        oResultadoA = oResultadoA & ","
        oResultadoA = oResultadoA & "SegFinales"
        oResultadoA = oResultadoA & ","
        oResultadoA = oResultadoA & "SaldoFavor"
        oResultadoA = oResultadoA & ","
        oResultadoA = oResultadoA & "Subtotal"
        oResultadoA = oResultadoA & ","
        oResultadoA = oResultadoA & ","
        oResultadoA = oResultadoA & "SaldoCorriente"
        oResultadoA = oResultadoA & ","
        oResultadoA = oResultadoA & "SaldoMora"
        oResultadoA = oResultadoA & ","
        oResultadoA = oResultadoA & "ValorTotal"
        oResultadoA = oResultadoA & ","
        oResultadoA = oResultadoA & "FechaVencimiento"
        oResultadoA = oResultadoA & ","
        oResultadoA = oResultadoA & "SaldoFavor"
        oResultadoA = oResultadoA & ","
        oResultadoA = oResultadoA & "IntAnticipados"
        oStreamWriter.WriteLine(oResultadoA)
        oStreamWriter.Close()
        ' Every attribute read here must exist on each SALDOSCORTE node. A missing one throws
        ' before the commit or rollback below is reached.
        For Each oRowComp In xComparaciones.SelectNodes("/COMAPARACIONES/SALDOSCORTE")
            ' The file is reopened for each row and closed after its line is written.
            oStreamWriter = File.AppendText(arhivoComp)
            oResultadoA = ""
            oResultadoA = oRowComp.Attributes("Libranza").Value
            oResultadoA = oResultadoA & ","
            oResultadoA = oResultadoA & oRowComp.Attributes("SaldoCapital").Value
            oResultadoA = oResultadoA & ","
            oResultadoA = oResultadoA & oRowComp.Attributes("CXC").Value
            oResultadoA = oResultadoA & ","
            oResultadoA = oResultadoA & oRowComp.Attributes("CuotaMes").Value
            oResultadoA = oResultadoA & ","
            oResultadoA = oResultadoA & oRowComp.Attributes("SaldoMora").Value
            oResultadoA = oResultadoA & ","
            oResultadoA = oResultadoA & oRowComp.Attributes("IntFinales").Value
            oResultadoA = oResultadoA & ","
            oResultadoA = oResultadoA & oRowComp.Attributes("SegFinales").Value
            oResultadoA = oResultadoA & ","
            oResultadoA = oResultadoA & oRowComp.Attributes("SaldoFavor").Value
            oResultadoA = oResultadoA & ","
            oResultadoA = oResultadoA & oRowComp.Attributes("Subtotal").Value
            oResultadoA = oResultadoA & ","
            oResultadoA = oResultadoA & ","
            oResultadoA = oResultadoA & oRowComp.Attributes("SaldoCorriente").Value
            oResultadoA = oResultadoA & ","
            oResultadoA = oResultadoA & oRowComp.Attributes("SaldoMora").Value
            oResultadoA = oResultadoA & ","
            oResultadoA = oResultadoA & oRowComp.Attributes("ValorTotal").Value
            oResultadoA = oResultadoA & ","
            oResultadoA = oResultadoA & oRowComp.Attributes("FechaVencimiento").Value
            oResultadoA = oResultadoA & ","
            oResultadoA = oResultadoA & oRowComp.Attributes("SaldoFavor").Value
            oResultadoA = oResultadoA & ","
            oResultadoA = oResultadoA & oRowComp.Attributes("IntAnticipados").Value
            oStreamWriter.WriteLine(oResultadoA)
            oStreamWriter.Close()
        Next

        ' The file has already been written when this decision is made, so its lines stay even
        ' after a rollback. The error text uses goReturn from the last loan only, not the summed
        ' lgiReturn.
        If (lgiReturn <> 0) Then
            oCmd.Transaction.Rollback()
            oGSQL.closeConnection()
            Return g.ArmarRtaError("10003", goReturn & sErrorMsg)
        Else
            oCmd.Transaction.Commit()
            oGSQL.closeConnection()
            Return xComparaciones
        End If

    End Function

End Class
