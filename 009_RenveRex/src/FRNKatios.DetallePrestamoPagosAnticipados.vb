' Reads and writes loan rows (PRSTMSENC, PrstmsDetalle), accounting rows (ContaENC, ContaDetalle)
' and journal rows (Diario) for the current gsIdKatios, mostly by building SQL text with single
' quotes doubled and running it through GSQL helpers. The readers that take an optional SqlCommand
' run on the caller's command and transaction and return either the FOR XML result or a RESPUESTA
' document with error 10003. delete_SaldosFecha and Solicitudes_TerminarProcesos open their own
' transaction with crearTransaccion, commit only when lError is 0, and then close the connection.
' AjustesXPagosAnt combines several of the others: it lists journal entries flagged with a prior
' payment, reloads and simulates each loan, compares the two copies and builds journal parameters.
Option Strict Off
Imports System.Xml
Imports System
Imports System.Web.HttpContext
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports RenveRex.TablasCliente.Fianza
Imports System.Runtime.InteropServices.Marshal
Imports System.Web.Services.WebService
Imports System.IO.File
Imports System.Runtime.InteropServices
Imports System.Math

Imports GenerarRecibos

Partial Public Class FRNKatios

	''' <summary>
	''' Reads the loan headers of one journal entry on the caller's command, ordered by Ctivo
	''' descending, one PRSTMSENC element per row. On success it returns the helper's XmlDocument
	''' unchanged; on failure it returns an error document.
	''' </summary>
	Public Function get_DetallePrestamoEncabezado(ByVal sIdDiario As String, ByVal Optional oCmdEjecutar As SqlClient.SqlCommand = Nothing) As Object

		Dim xmlRta As New XmlDocument
		Dim xmlDoc As New XmlDocument
		Dim SQL As New GSQL(gsConexion)
		Dim oParam As New SqlParameter, gl As Globales = Globales.GetInstance
		Dim sError As String, lError As Long, xmlTmp As XmlDocument

		' With no caller command nothing runs: the local GSQL is closed and Nothing is returned,
		' so callers must test for Nothing before reading XML.
		If oCmdEjecutar Is Nothing Then
			SQL.closeConnection()
			Return Nothing
		End If

		oCmdEjecutar.CommandType = CommandType.Text
		' The command is shared with the caller, so parameters left by earlier calls are cleared
		' before this plain-text statement runs.
		oCmdEjecutar.Parameters.Clear()

		' Each input is turned from Nothing into "" and has quotes doubled before it is embedded,
		' e.g. O'Neil becomes O''Neil. TYPE makes the server return an xml value for the XML
		' helper.
		oCmdEjecutar.CommandText = "SELECT pre.Ctivo, pre.CodCtivo, pre.IdTrx, pre.IdEncabezado, pre.Referencia, pre.Valor" & _
									" FROM PRSTMSENC pre WITH(NOLOCK) " & _
									"WHERE pre.IdKatios = '" & gsIdKatios & "' AND pre.IDDiario='" & If(sIdDiario, "").Replace("'", "''") & "'  ORDER BY  pre.Ctivo DESC FOR XML RAW('PRSTMSENC'), TYPE "
		xmlTmp = New XmlDocument
		xmlTmp = SQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError, False)
		If lError = 0 Then
			Return xmlTmp
		End If
		' The code and the message are joined with no separator, e.g. lError 5 and "timeout" give
		' DESCRIPCION "5timeout".
		xmlRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR>" & "<DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
		Return xmlRta

	End Function

	''' <summary>
	''' Inserts one FNZXCredito row into the database named by getBDXNombreFianza("TBL_ORG"), not
	''' gsConexion. It answers RESPUESTA with ERROR 0 on success, ArmarRtaError 10003 when the
	''' statement fails, and ERROR 1 on any exception.
	''' </summary>
	Public Function insertFNZXCredito(ByVal sCtivo As String, ByVal sValFianza As String, ByVal sCodPag As String, ByVal sDiasIncor As String) As Object

		Dim xmlRta As New XmlDocument
		Dim xmlDoc As New XmlDocument
		Dim sError As String, lError As Long, xmlTmp As XmlDocument
		Dim sSQL As String
		Dim bdXNom As String

		Try

			bdXNom = getBDXNombreFianza("TBL_ORG")
			Dim SQL As New GSQL(bdXNom)
			Dim oParam As New SqlParameter, gl As Globales = Globales.GetInstance

			' Periodos comes from sDiasIncor / 30. With Option Strict Off the string becomes a
			' number and / divides as floating point, so "90" gives 3 and "45" gives 1.5; a
			' non-numeric string throws and is reported as ERROR 1.
			sSQL = "INSERT INTO FNZXCredito " & _
				   "(Credito, ValFianza, CodigoPagaduria, DiasIncorporacion, Periodos) " & _
				   "VALUES('" & If(sCtivo, "").Replace("'", "''") & "','" & If(sValFianza, "").Replace("'", "''") & "','" & If(sCodPag, "").Replace("'", "''") & "'," & _
				   "'" & If(sDiasIncor, "").Replace("'", "''") & "','" & sDiasIncor / 30 & "') "

			' This overload is not given a command, so the insert is not tied to a caller's
			' transaction.
			If Not SQL.SQL_EjecutaSentencia(sSQL, lError, sError) Then
				Return gl.ArmarRtaError("10003", lError & sError)
			End If
			xmlRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

		Catch ex As Exception
			xmlRta.LoadXml("<RESPUESTA><ERROR>1</ERROR></RESPUESTA>")
		End Try

		Return xmlRta

	End Function

	''' <summary>
	''' Reads the detail rows of one loan header, joined on IdKatios, IdDiario and IdEncabezado and
	''' skipping rows with a null IdDetalle. The header's CUOTA is added to each row as NoCuota, and
	''' each row becomes a PrstmsDetalle element.
	''' </summary>
	Public Function get_DetallePrestamo(ByVal sIdDiario As String, ByVal sIdEncabezado As String, ByVal Optional oCmdEjecutar As SqlClient.SqlCommand = Nothing) As Object

		Dim xmlRta As New XmlDocument
		Dim xmlDoc As New XmlDocument
		Dim SQL As New GSQL(gsConexion)
		Dim oParam As New SqlParameter, gl As Globales = Globales.GetInstance
		Dim sError As String, lError As Long, xmlTmp As XmlDocument

		If oCmdEjecutar Is Nothing Then
			SQL.closeConnection()
			Return Nothing
		End If

		oCmdEjecutar.CommandType = CommandType.Text
		oCmdEjecutar.Parameters.Clear()

		oCmdEjecutar.CommandText = "SELECT prd.*, pre.CUOTA AS NoCuota FROM PRSTMSENC pre WITH(NOLOCK) " & _
									"INNER JOIN PrstmsDetalle prd with (NOLOCK) " & _
									"ON prd.Idkatios = pre.Idkatios " & _
									"AND prd.IdDiario = pre.IdDiario " & _
									"AND prd.IdEncabezado = pre.IdEncabezado AND prd.IdDetalle IS NOT NULL " & _
									"WHERE pre.Idkatios = '" & gsIdKatios & "' AND pre.IdEncabezado = '" & If(sIdEncabezado, "").Replace("'", "''") & "' AND pre.IDDiario='" & If(sIdDiario, "").Replace("'", "''") & "' " & _
									" ORDER BY  prd.IdEncabezado   desc " & _
									" FOR XML RAW('PrstmsDetalle'), TYPE "
		xmlTmp = New XmlDocument
		xmlTmp = SQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError, False)
		If lError = 0 Then
			Return xmlTmp
		End If
		xmlRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR>" & "<DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
		Return xmlRta

	End Function

	''' <summary>
	''' Reads the accounting headers of a journal entry, with Saldo, as ContaENC elements. There is
	''' no ORDER BY, so the server chooses the row order.
	''' </summary>
	Public Function get_DetalleEncabezadoContabilidad(ByVal sIdDiario As String, ByVal Optional oCmdEjecutar As SqlClient.SqlCommand = Nothing) As Object

		Dim xmlRta As New XmlDocument
		Dim xmlDoc As New XmlDocument
		Dim SQL As New GSQL(gsConexion)
		Dim oParam As New SqlParameter, gl As Globales = Globales.GetInstance
		Dim sError As String, lError As Long, xmlTmp As XmlDocument

		If oCmdEjecutar Is Nothing Then
			SQL.closeConnection()
			Return Nothing
		End If

		oCmdEjecutar.CommandType = CommandType.Text
		oCmdEjecutar.Parameters.Clear()

		oCmdEjecutar.CommandText = "SELECT cen.Ctivo, cen.CodCtivo, cen.IdTrx, cen.IdEncabezado, cen.Referencia, cen.Valor, cen.Saldo" & _
									" FROM ContaENC cen WITH(NOLOCK) " & _
									"WHERE cen.IdKatios = '" & gsIdKatios & "' AND cen.IDDiario='" & If(sIdDiario, "").Replace("'", "''") & "' FOR XML RAW('ContaENC'), TYPE "
		xmlTmp = New XmlDocument
		xmlTmp = SQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError, False)
		If lError = 0 Then
			Return xmlTmp
		End If
		xmlRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR>" & "<DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
		Return xmlRta

	End Function

	''' <summary>
	''' Reads the accounting lines under one header and renames NDocT to Tercero, TDocT to
	''' TDocTercero and IDPrestamo to IDProducto.
	''' </summary>
	Public Function get_DetalleContabilidad(ByVal sIdDiario As String, ByVal sIdEncabezado As String, ByVal Optional oCmdEjecutar As SqlClient.SqlCommand = Nothing) As Object

		Dim xmlRta As New XmlDocument
		Dim xmlDoc As New XmlDocument
		Dim SQL As New GSQL(gsConexion)
		Dim oParam As New SqlParameter, gl As Globales = Globales.GetInstance
		Dim sError As String, lError As Long, xmlTmp As XmlDocument

		If oCmdEjecutar Is Nothing Then
			SQL.closeConnection()
			Return Nothing
		End If

		oCmdEjecutar.CommandType = CommandType.Text
		oCmdEjecutar.Parameters.Clear()

		' DBCR is '1' for a negative Valor and '2' otherwise, e.g. -150 gives '1' while 0 and 200
		' give '2'.
		oCmdEjecutar.CommandText = "SELECT cde.IdCuenta, cde.Valor, cde.NDocT AS Tercero, cde.TDocT AS TDocTercero, cde.IDPrestamo AS IDProducto, cde.Memo, cde.Debito, cde.Credito" & _
									", CASE WHEN cde.Valor < 0 THEN '1' ELSE '2' END AS DBCR" & _
									" FROM ContaENC cen WITH(NOLOCK) " & _
									"INNER JOIN ContaDetalle cde with (NOLOCK) " & _
									"ON cde.Idkatios = cen.Idkatios " & _
									"AND cde.IdDiario = cen.IdDiario " & _
									"AND cde.IdEncabezado = cen.IdEncabezado AND cde.IdDetalle IS NOT NULL " & _
									"WHERE cen.Idkatios = '" & gsIdKatios & "' AND cen.IdEncabezado = '" & If(sIdEncabezado, "").Replace("'", "''") & "' AND cen.IDDiario='" & If(sIdDiario, "").Replace("'", "''") & "' FOR XML RAW('ContaDetalle'), TYPE  "
		xmlTmp = New XmlDocument
		xmlTmp = SQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError, False)
		If lError = 0 Then
			Return xmlTmp
		End If
		xmlRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR>" & "<DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
		Return xmlRta

	End Function

	''' <summary>
	''' Deletes every PrstmsDetalle row of the journal entry through the caller's command, so the
	''' caller's transaction decides whether it is kept. Success returns an empty XmlDocument with
	''' no root element, which callers can tell apart from the RESPUESTA error document.
	''' </summary>
	Public Function delete_DetallePrestamo(ByVal sIdDiario As String, ByVal Optional oCmdEjecutar As SqlClient.SqlCommand = Nothing) As Object

		Dim xmlRta As New XmlDocument
		Dim xmlDoc As New XmlDocument
		Dim SQL As New GSQL(gsConexion)
		Dim oParam As New SqlParameter, gl As Globales = Globales.GetInstance
		Dim sError As String, lError As Long, xmlTmp As XmlDocument
		Dim sSQL As String

		If oCmdEjecutar Is Nothing Then
			SQL.closeConnection()
			Return Nothing
		End If

		xmlTmp = New XmlDocument

		sSQL = "DELETE FROM PrstmsDetalle WHERE IDDiario='" & If(sIdDiario, "").Replace("'", "''") & "'"

		' The helper's return value is not used; the outcome is read only from lError.
		SQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, lError, sError)
		If lError = 0 Then
			Return xmlTmp
		End If
		xmlRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR>" & "<DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
		Return xmlRta

	End Function

	''' <summary>
	''' Deletes saved balances for one generation date in a transaction of its own. The date must
	''' match FechaGeneracion exactly, time included.
	''' </summary>
	Public Function delete_SaldosFecha(ByVal sCtivo As String, ByVal dFecha As Date) As Object

		Dim xmlRta As New XmlDocument
		Dim xmlDoc As New XmlDocument
		Dim SQL As New GSQL(gsConexion)
		Dim oParam As SqlParameter, gl As Globales
		Dim sError As String, lError As Long, xmlTmp As XmlDocument
		Dim oCommand As SqlClient.SqlCommand
		Dim sSQL As String

		oCommand = SQL.crearTransaccion(lError, sError)
		oParam = New SqlParameter
		gl = Globales.GetInstance

		If oCommand Is Nothing Then
			SQL.closeConnection()
			Return Nothing
		Else
			xmlTmp = New XmlDocument
			' "0" means all loans for the date. Any other value is a comma-separated list split on
			' the server, e.g. "12,15" deletes only Ctivo 12 and 15.
			If sCtivo = "0" Then
				' The invariant culture with the ISO pattern gives text like 2020-01-31T00:00:00,
				' which SQL Server reads the same way whatever culture the thread uses.
				sSQL = "DELETE FROM PrstmsSaldosFecha WHERE FechaGeneracion='" & dFecha.ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' AND IdKatios='" & gsIdKatios & "'"
			Else
				sSQL = "DELETE FROM PrstmsSaldosFecha WHERE Ctivo in(select value from SPLIT(',', '" & If(sCtivo, "").Replace("'", "''") & "') ) AND FechaGeneracion='" & dFecha.ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' AND IdKatios='" & gsIdKatios & "'"
			End If

			SQL.SQL_EjecutaSentencia(sSQL, oCommand, lError, sError)
			If lError = 0 Then
				' The commit happens only when lError is 0; on failure the connection is closed
				' with no commit.
				oCommand.Transaction.Commit()
				SQL.closeConnection()
				Return xmlTmp
			End If
			SQL.closeConnection()
			xmlRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR>" & "<DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
			Return xmlRta

		End If
	End Function

    ''' <summary>
    ''' Runs SP_TERMINARPROCESOS for the current gsIdKatios on the company database from
    ''' getEmpresaBDat, in its own transaction, after writing a trace line with today's date.
    ''' Nothing is returned, and failures are seen only in whether the commit happens.
    ''' </summary>
    Public Sub Solicitudes_TerminarProcesos()

        Trace.we7Trace.GetInstance.escribir(1, "Solicitudes_TerminarProcesos", " fecha: " & Format(Now, "yyyy/MM/dd"))

        Dim lError As Long, sError As String
        Dim oRtaDiario As New XmlDocument
        Dim oRta As XmlDocument
        Dim oCommand As SqlClient.SqlCommand
        Dim sSQL As String
        Dim oParam As SqlParameter
        Dim bdNombre As String = getEmpresaBDat
        Dim SQL As New GSQL(bdNombre)

        oParam = New SqlParameter
        oCommand = SQL.crearTransaccion(lError, sError)
        If oCommand Is Nothing Then
            SQL.closeConnection()
            Return

        End If

        oCommand.Parameters.Clear()
        oCommand.CommandType = CommandType.StoredProcedure
        oCommand.CommandText = "SP_TERMINARPROCESOS"

        oParam = oCommand.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        ' The XML reader helper just runs the procedure. Its result is discarded and only lError
        ' decides the commit.
        SQL.sql_SeleccionRegistrosXMLExplicit(oCommand, lError, sError, False)
        If lError = 0 Then
            oCommand.Transaction.Commit()
        End If
        SQL.closeConnection()

    End Sub

	''' <summary>
	''' Returns the latest FechaEfectiva of the loan's journal rows that have a loan header, have
	''' IdTrx 0645, 0602 or 0604, and are not reversals (TIPOTRX RV or a Memo containing RV). Errors
	''' come back through lError and sError.
	''' </summary>
	Function prestamo_getFechaUltTRX(ByVal sIdPrestamo As String, ByVal sComprobante As String, ByRef lError As Long, ByRef sError As String) As String

		Dim xmlDoc As New XmlDocument
		Dim SQL As New GSQL(gsConexion)
		Dim sRta As String
		Dim sSQL As String

		Try

			' In VB, Nothing <> "" is False, so a Nothing voucher takes the second branch. With a
			' voucher, the voucher's own rows (Dato1) and rows with an empty Dato2 are also left
			' out; without one, only APLSALDOS rows are left out.
			If sComprobante <> "" Then
				sSQL = "SELECT MAX(FechaEfectiva) as FechaUltTrx " & _
					   "FROM Diario D with(nolock) INNER JOIN PRSTMSENC pe with(nolock) on D.IdKatios=pe.Idkatios and D.Cuenta=pe.IdProducto and pe.IdDiario = d.IdDiario " & _
					   "WHERE D.Idkatios = '" & gsIdKatios & "' AND D.Cuenta='" & If(sIdPrestamo, "").Replace("'", "''") & "' " & _
					   "and D.Dato1<>'" & sComprobante.Trim.Replace("'", "''") & "' " & _
					   "and NOT D.Dato2 IN ('APLSALDOS','') and D.IdTrx IN('0645', '0602','0604') " & _
					   "and d.TIPOTRX != 'RV' " & _
					   " and d.Memo not like '%RV%' " & _
					   " "

			Else
				sSQL = "SELECT MAX(FechaEfectiva) as FechaUltTrx " & _
					   "FROM Diario D with(nolock) INNER JOIN PRSTMSENC pe with(nolock) on D.IdKatios=pe.Idkatios and D.Cuenta=pe.IdProducto and pe.IdDiario = d.IdDiario " & _
					   "WHERE D.Idkatios = '" & gsIdKatios & "' AND D.Cuenta='" & If(sIdPrestamo, "").Replace("'", "''") & "' " & _
					   "and  NOT D.Dato2 IN ('APLSALDOS') and D.IdTrx IN('0645', '0602','0604') " & _
					   "and d.TIPOTRX != 'RV' " & _
					   " and d.Memo not like '%RV%' " & _
					   " "

			End If

			sRta = SQL.sql_SeleccionValor(sSQL, lError, sError)

		Catch ex As Exception
			lError = 1
			sError = ex.Message
		Finally
			SQL.closeConnection()
		End Try

		Return sRta

	End Function

	''' <summary>
	''' Sets the APLPagoAnterior flag of one journal entry. The Boolean is written as the text
	''' 'True' or 'False', which SQL Server converts to a bit.
	''' </summary>
	Function prestamo_updMaracarPagoAnt(ByVal bAplPagoAnt As Boolean, ByVal lIdDiario As Long, ByRef lError As Long, ByRef sError As String) As String

		Dim xmlDoc As New XmlDocument
		Dim SQL As New GSQL(gsConexion)
		Dim bRta As Boolean
		Dim sSQL As String

		Try

			sSQL = "UPDATE Diario SET APLPagoAnterior='" & bAplPagoAnt & "' WHERE Idkatios = '" & gsIdKatios & "' AND IdDiario='" & lIdDiario & "'"

			' bRta becomes True only when the statement reports failure. The Boolean is returned
			' as the String "True" or "False".
			If (Not SQL.SQL_EjecutaSentencia(sSQL, lError, sError)) Then
				bRta = True
			End If

		Catch ex As Exception
			lError = 1
			sError = ex.Message
		Finally
			SQL.closeConnection()
		End Try

		Return bRta

	End Function

	''' <summary>
	''' Lists the distinct journal entries for a loan that have a loan header and APLPagoAnterior =
	''' 1. FOR XML AUTO gives Diario elements with IdPrestamo and IdDiario attributes, which
	''' AjustesXPagosAnt reads.
	''' </summary>
	Function prestamo_getDiarioPagoAnts(ByVal sIdPrestamo As String, ByRef lError As Long, ByRef sError As String) As XmlDocument

		Dim oRta As XmlDocument
		Dim SQL As New GSQL(gsConexion)
		Dim sSQL As String

		Try

			sSQL = "SELECT DISTINCT Diario.Cuenta as IdPrestamo,Diario.IdDiario " & _
				   "FROM Diario Diario with(nolock) INNER JOIN PRSTMSENC PE with(nolock) ON Diario.IdKatios=PE.Idkatios AND Diario.IdDiario=PE.IdDiario " & _
				   "WHERE Diario.IdKatios='" & gsIdKatios.Trim & "' " & _
				   "AND APLPagoAnterior=1 AND Diario.Cuenta='" & If(sIdPrestamo, "").Replace("'", "''") & "' " & _
				   "ORDER BY Cuenta ASC FOR XML AUTO, type"

			oRta = SQL.sql_SeleccionRegistrosXML(sSQL, lError, sError)

		Catch ex As Exception
			lError = 1
			sError = ex.Message
		Finally
			SQL.closeConnection()
		End Try

		Return oRta

	End Function

	''' <summary>
	''' Returns the idseguimiento of each row for the account whose therencia is 'H', as IdPadre
	''' attributes of Diario elements.
	''' </summary>
	Function Diario_CuentaGetPadres(ByVal sCuenta As String, ByRef lError As Long, ByRef sError As String) As XmlDocument

		Dim oRta As XmlDocument
		Dim SQL As New GSQL(gsConexion)
		Dim sSQL As String

		Try

			sSQL = "select idseguimiento as IdPadre from Diario with(nolock) where cuenta='" & If(sCuenta, "").Replace("'", "''") & "' and therencia='H' AND IdKatios ='" & gsIdKatios.Trim & "' FOR XML AUTO, type"

			oRta = SQL.sql_SeleccionRegistrosXML(sSQL, lError, sError)

		Catch ex As Exception
			lError = 1
			sError = ex.Message
		Finally
			SQL.closeConnection()
		End Try

		Return oRta

	End Function

	''' <summary>
	''' For each journal entry flagged with a prior payment on the loan, this reloads the loan,
	''' simulates the prior payment, measures the balance changes and prepares that entry's journal
	''' parameters.
	''' </summary>
	Function AjustesXPagosAnt(ByVal sIdPrestamo As String, ByVal oCmdEjecutar As SqlClient.SqlCommand) As XmlDocument

		Dim oRtaActividadHumana As New XmlDocument, lError As Long
		Dim sError As String, oRtaDiario As New XmlDocument
		Dim sXMLParam As String, sIdDiario As String
		Dim dFechaUltTrx, dFechaInicio, dFechaPagoAnt As Date, xmlRta As New XmlDocument, xmlRtaDiaPag As XmlDocument
		Dim sFechaUltTrx, IdPrestamo As String, sFechaIniCalculo, sFechaPagoAnt As String, sCodProd As String
		Dim xmlDiarioPagoAnts, xmlDiarioPagoAntsDetalle, xmlParamDiario As XmlDocument
		Dim oCredito As PRSTSM, oCreditoTemp As PRSTSM

		xmlDiarioPagoAnts = New XmlDocument
		oCredito = New PRSTSM
		oCreditoTemp = New PRSTSM
		xmlDiarioPagoAntsDetalle = New XmlDocument
		xmlParamDiario = New XmlDocument

		Try


			xmlDiarioPagoAnts = prestamo_getDiarioPagoAnts(sIdPrestamo, lError, sError)
			If lError = 0 Then
                Dim node As XmlNode
				' The XPath starts with //, so it matches Diario elements under any RESPUESTA in
				' the document.
				For Each node In xmlDiarioPagoAnts.DocumentElement.SelectNodes("//RESPUESTA/Diario")
					sIdDiario = node.Attributes.GetNamedItem("IdDiario").Value
					oCredito = New PRSTSM
					oCredito.IdKatios = gsIdKatios
					' Two separate loads are needed so that oCreditoTemp keeps the stored state
					' while oCredito is changed by the simulation below.
					oCreditoTemp = Me.get_OPrestamo(node.Attributes.GetNamedItem("IdPrestamo").Value, oCmdEjecutar, lError, "1")

					oCredito = Me.get_OPrestamo(node.Attributes.GetNamedItem("IdPrestamo").Value, oCmdEjecutar, lError, "1")
					' Balances restart from a new PrestamosSdos whose capital is CapitalInicial,
					' so simulacionPagoAnt rebuilds them from the start of the loan.
					oCredito.PRSTMSSALDOS = New PrestamosSdos
					oCredito.PRSTMSSALDOS.SaldoCapital = oCredito.CapitalInicial
					oCredito.simulacionPagoAnt()

					' Compares the simulated loan with the stored copy; the result is replaced on
					' each pass of the loop.
					xmlDiarioPagoAntsDetalle = prestamo_DifPrestamosSdos(oCredito, oCreditoTemp)
					xmlParamDiario.LoadXml(prestamo_getParamDiario(sIdDiario, oCmdEjecutar, lError, sError))

				Next
			End If

		Catch ex As Exception

		End Try

		' The list of flagged entries is returned, not the per-entry differences or parameters.
		Return xmlDiarioPagoAnts

	End Function

	''' <summary>
	''' Builds a PARAMETROS string from the first DIARIO row of the journal entry, or
	''' "&lt;PARAMETROS/&gt;" on a query error or an exception.
	''' </summary>
	Function prestamo_getParamDiario(ByVal sIdDiario As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long,
									 ByRef sError As String) As String

		Dim xmlDoc As XmlDocument
		Dim SQL As New GSQL(gsConexion)
		Dim sSQL As String
		Dim sRta As String
		Dim dFecha As Date

		Try

			sSQL = "SELECT TOP 1 FechaEfectiva AS FECHA,Valor,Dato2 as REFERENCIA,Dato1 as COMPROBANTE " & _
				   "FROM DIARIO with(nolock) " & _
				   "WHERE IdKatios='" & gsIdKatios & "' AND IdDiario='" & If(sIdDiario, "").Replace("'", "''") & "' FOR XML AUTO, type"

			xmlDoc = SQL.sql_SeleccionRegistrosXML(sSQL, lError, sError)

			If lError = 0 Then
				' FPG is the effective date as yyyy/MM/dd. VLR is Valor rounded by Math.Round on a
				' Decimal, which rounds halves to even, e.g. 2.5 gives 2 and 3.5 gives 4. AMR,
				' AMRS and MANUAL are fixed at 1, and REF is escaped for XML.
				sRta = "<PARAMETROS><ATRIBUTO ID='FPG'>" & CDate(xmlDoc.DocumentElement.SelectSingleNode("//RESPUESTA/DIARIO").Attributes("FECHA").Value).ToString("yyyy/MM/dd") _
					   & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & Math.Round(CDec(xmlDoc.DocumentElement.SelectSingleNode("//RESPUESTA/DIARIO").Attributes("Valor").Value)) & "</ATRIBUTO>" _
					   & "<ATRIBUTO ID='AMR'>" & "1" & "</ATRIBUTO>" _
					   & "<ATRIBUTO ID='AMRS'>" & "1" & "</ATRIBUTO>" _
					   & "<ATRIBUTO ID='REF'>" & System.Security.SecurityElement.Escape(xmlDoc.DocumentElement.SelectSingleNode("//RESPUESTA/DIARIO").Attributes("REFERENCIA").Value) & "</ATRIBUTO>" _
					   & "<ATRIBUTO ID='MANUAL'>" & "1" & "</ATRIBUTO>"

				' FOR XML AUTO leaves out attributes for NULL columns, so a journal row with no
				' Dato1 gets no COMPROBANTE element.
				If xmlDoc.DocumentElement.SelectSingleNode("//RESPUESTA/DIARIO").Attributes("COMPROBANTE") IsNot Nothing Then
					sRta = sRta & "<ATRIBUTO ID='COMPROBANTE'>" & xmlDoc.DocumentElement.SelectSingleNode("//RESPUESTA/DIARIO").Attributes("COMPROBANTE").Value & "</ATRIBUTO>"
				End If

				sRta = sRta & "</PARAMETROS>"
			Else
				sRta = "<PARAMETROS/>"
			End If

		Catch ex As Exception
			lError = 1
			sError = ex.Message
			sRta = "<PARAMETROS/>"
		Finally
			SQL.closeConnection()
		End Try

		Return sRta

	End Function

End Class
