' Reads and writes SQL Server data and returns every result as an XmlDocument: transaction
' definitions, parameter levels, a stored question document, DANE city codes, financial reference
' values, TCupo quota rows and TBLFasecolda rows. Most methods open a GSQL helper on gsConexion,
' while the parameter and question methods use the connection string from getEmpresaBDat. Success
' is reported as a RESPUESTA document with ERROR 0. Failures either build that same shape with the
' error number and message, or go through ArmarRtaError with code 10003; the two transaction
' methods use 10004. The tenant key comes from Idkatios, from gsIdLorrinix or from a caller
' argument, depending on the method, so the matching one must be set before the call.
Imports System
Imports System.Web
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports wkhtmltopdf.kernel.api
Imports wkhtmltopdf.objects.api
Imports wkhtmltopdf.utils.api
Imports PrisaDex
Imports WE7EncCLV
Imports wpdfm.api
Imports com.lorrinix.jvm.stamperdto
Imports System.Xml
Imports mxparser
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization
Imports System.Net.Mail
Imports System.Web.Services
Imports EPPlus
Imports EPPlus.Drawing
Imports System.Web.UI.WebControls
Imports System.Net.Http
Imports Newtonsoft.Json
Imports IDAutomation.Windows.Forms.LinearBarCode
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Drawing.Text

Partial Public Class FRNKatios

#Region "Empresa"
	''' <summary>
	''' Inserts one transaction definition through SP_ADDTransaccion, using a command from
	''' crearTransaccion. The command's Transaction is committed when gError comes back 0 and rolled
	''' back otherwise, and the connection is closed on both paths. When no command can be created
	''' the method returns Nothing instead of an error document, so callers must check for Nothing
	''' as well as for ERROR 10004.
	''' </summary>
	Public Function empresa_AddTransaccion(ByVal oTrx As PrisaDex.Transacciones) As System.Xml.XmlDocument
		Dim gResultado As String
		Dim gError As Long
		Dim gMensaje As String
		Dim gResxml As New System.Xml.XmlDocument
		Dim gDatosXML As New System.Xml.XmlDocument
		Dim gCmmLg As SqlClient.SqlCommand
		Dim gGSQLLg As New GSQL(gsConexion)
		Dim glG As Globales = Globales.GetInstance()
		Dim gParmLg As New SqlClient.SqlParameter

		' crearTransaccion reports through gError and gMensaje, but on this early exit both are
		' dropped because only Nothing is returned.
		gCmmLg = gGSQLLg.crearTransaccion(gError, gMensaje)
		If gCmmLg Is Nothing Then
			gGSQLLg.closeConnection()
			Return Nothing
		End If
		With gCmmLg
			.CommandType = CommandType.StoredProcedure
			.CommandText = "SP_ADDTransaccion"
			gParmLg = .Parameters.Add("@IdLorrinix", System.Data.SqlDbType.VarChar)
			' The tenant key comes from the Idkatios field, not from oTrx.
			gParmLg.Value = Idkatios
			gParmLg = .Parameters.Add("@IdTrx", System.Data.SqlDbType.VarChar)
			gParmLg.Value = oTrx.Id
			gParmLg = .Parameters.Add("@Descripcion", System.Data.SqlDbType.VarChar)
			' TrimEnd strips trailing whitespace from the description. A Nothing Descripcion
			' throws here, before the procedure runs.
			gParmLg.Value = oTrx.Descripcion.TrimEnd
			gParmLg = .Parameters.Add("@PIN1", System.Data.SqlDbType.VarChar)
			gParmLg.Value = oTrx.PIN1
			gParmLg = .Parameters.Add("@PIN2", System.Data.SqlDbType.VarChar)
			gParmLg.Value = oTrx.PIN2
			gParmLg = .Parameters.Add("@PIN3", System.Data.SqlDbType.VarChar)
			gParmLg.Value = oTrx.PIN3
			gParmLg = .Parameters.Add("@PIN4", System.Data.SqlDbType.VarChar)
			gParmLg.Value = oTrx.PIN4
			gParmLg = .Parameters.Add("@PIN5", System.Data.SqlDbType.VarChar)
			gParmLg.Value = oTrx.PIN5
			gParmLg = .Parameters.Add("@CtivoDefault", System.Data.SqlDbType.Int)
			gParmLg.Value = oTrx.Ctivo
			gParmLg = .Parameters.Add("@XSL", System.Data.SqlDbType.VarChar)
			gParmLg.Value = oTrx.XSL
			gParmLg = .Parameters.Add("@Sigla", System.Data.SqlDbType.VarChar)
			gParmLg.Value = oTrx.Sigla
			gParmLg = .Parameters.Add("@Tipo", System.Data.SqlDbType.Int)
			gParmLg.Value = oTrx.Tipo

			gResultado = gGSQLLg.sql_EjecutarProcedimientoXTransaccion(gCmmLg, gError, gMensaje)

			If gError = 0 Then
				gCmmLg.Transaction.Commit()
				gGSQLLg.closeConnection()
				gResxml.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
			Else
				gCmmLg.Transaction.Rollback()
				gGSQLLg.closeConnection()
				' The description joins the error number and the message with no separator, so
				' error 50000 with message "x" is written as "50000x".
				gResxml.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & gError & gMensaje & "</DESCRIPCION></RESPUESTA>")
			End If
		End With
		Return gResxml
	End Function
	''' <summary>
	''' Uses the same parameter list and the same commit, rollback and close flow as
	''' empresa_AddTransaccion, but runs SP_UPDTransaccion. A parameter added to one procedure has
	''' to be added to the other method as well.
	''' </summary>
	Public Function empresa_UpdTransaccion(ByVal oTrx As PrisaDex.Transacciones) As System.Xml.XmlDocument
		Dim gResultado As String
		Dim gError As Long
		Dim gMensaje As String
		Dim gResxml As New System.Xml.XmlDocument
		Dim gDatosXML As New System.Xml.XmlDocument
		Dim gCmmLg As SqlClient.SqlCommand
		Dim gGSQLLg As New GSQL(gsConexion)
		Dim glG As Globales = Globales.GetInstance()
		Dim gParmLg As New SqlClient.SqlParameter

		gCmmLg = gGSQLLg.crearTransaccion(gError, gMensaje)
		If gCmmLg Is Nothing Then
			gGSQLLg.closeConnection()
			Return Nothing
		End If
		With gCmmLg
			.CommandType = CommandType.StoredProcedure
			.CommandText = "SP_UPDTransaccion"
			gParmLg = .Parameters.Add("@IdLorrinix", System.Data.SqlDbType.VarChar)
			gParmLg.Value = Idkatios
			gParmLg = .Parameters.Add("@IdTrx", System.Data.SqlDbType.VarChar)
			gParmLg.Value = oTrx.Id
			gParmLg = .Parameters.Add("@Descripcion", System.Data.SqlDbType.VarChar)
			gParmLg.Value = oTrx.Descripcion.TrimEnd
			gParmLg = .Parameters.Add("@PIN1", System.Data.SqlDbType.VarChar)
			gParmLg.Value = oTrx.PIN1
			gParmLg = .Parameters.Add("@PIN2", System.Data.SqlDbType.VarChar)
			gParmLg.Value = oTrx.PIN2
			gParmLg = .Parameters.Add("@PIN3", System.Data.SqlDbType.VarChar)
			gParmLg.Value = oTrx.PIN3
			gParmLg = .Parameters.Add("@PIN4", System.Data.SqlDbType.VarChar)
			gParmLg.Value = oTrx.PIN4
			gParmLg = .Parameters.Add("@PIN5", System.Data.SqlDbType.VarChar)
			gParmLg.Value = oTrx.PIN5
			gParmLg = .Parameters.Add("@CtivoDefault", System.Data.SqlDbType.Int)
			gParmLg.Value = oTrx.Ctivo
			gParmLg = .Parameters.Add("@XSL", System.Data.SqlDbType.VarChar)
			gParmLg.Value = oTrx.XSL
			gParmLg = .Parameters.Add("@Sigla", System.Data.SqlDbType.VarChar)
			gParmLg.Value = oTrx.Sigla
			gParmLg = .Parameters.Add("@Tipo", System.Data.SqlDbType.Int)
			gParmLg.Value = oTrx.Tipo

			gResultado = gGSQLLg.sql_EjecutarProcedimientoXTransaccion(gCmmLg, gError, gMensaje)

			If gError = 0 Then
				gCmmLg.Transaction.Commit()
				gGSQLLg.closeConnection()
				gResxml.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
			Else
				gCmmLg.Transaction.Rollback()
				gGSQLLg.closeConnection()
				gResxml.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & gError & gMensaje & "</DESCRIPCION></RESPUESTA>")
			End If
		End With
		Return gResxml
	End Function
#End Region

#Region "Parametrizacion"
''' <summary>
''' Adds one parameter level to a group. It reads the Grupo and Descripcion attributes of the first
''' TBLParametros element in sParametros and gives the new row the next Nivel for that Grupo and
''' tenant. The row is then inserted on the connection from getEmpresaBDat.
''' </summary>
Public Function AddParamtros(ByVal sParametros As String, ByVal isIdLorrinix As String) As System.Xml.XmlDocument
	Dim iError As Long
	Dim sMensaje As String
	Dim iNivel As Integer
	Dim gsEmpresa As String = getEmpresaBDat()
	Dim gGSQL As New GSQL(gsEmpresa)
	Dim xPArams As New System.Xml.XmlDocument
	Dim sXms As String
	Dim oError As System.Xml.XmlDocument
	Dim oRtaError As System.Xml.XmlDocument
	Dim oRta As System.Xml.XmlDocument

	xPArams.LoadXml(sParametros)
	' ISNULL makes an empty group count as level 0, so its first row gets Nivel 1, and a group
	' holding levels 1 to 3 gets 4. Doubling single quotes keeps each value inside its literal.
	' The max read and the insert run as two separate statements.
	sXms = "select ISNULL(max(nivel),0) from TBLParametros WITH(NOLOCK) where Grupo ='" & Replace(xPArams.SelectSingleNode("/RESPUESTA/TBLParametros/@Grupo").InnerText, "'", "''") & "' and IDLorrinix='" & Replace(isIdLorrinix, "'", "''") & "' "
	iNivel = gGSQL.sql_SeleccionValor(sXms, iError, sMensaje)
	If iError = 0 Then
		iNivel = iNivel + 1
	Else
		oError = New System.Xml.XmlDocument
		' A failed read returns the error number and message at once, and no insert is attempted.
		oError.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR><DESCRIPCION>" & sMensaje & "</DESCRIPCION></RESPUESTA>")
		Return oError
	End If

	' There is no column list, so the values must follow the table's column order: Grupo, Nivel,
	' Descripcion, IdLorrinix.
	sXms = "INSERT INTO TBLParametros VALUES("
	sXms &= "'" & Replace(xPArams.SelectSingleNode("/RESPUESTA/TBLParametros/@Grupo").InnerText, "'", "''") & "',"
	' The level is written as a quoted literal, for example '4'.
	sXms &= "'" & iNivel & "',"
	sXms &= "'" & Replace(xPArams.SelectSingleNode("/RESPUESTA/TBLParametros/@Descripcion").InnerText, "'", "''") & "',"
	sXms &= "'" & Replace(isIdLorrinix, "'", "''") & "')"
	' As used here, SQL_EjecutaSentencia returns True on success and otherwise fills iError and
	' sMensaje, which feed the error response.
	If gGSQL.SQL_EjecutaSentencia(sXms, iError, sMensaje) Then
		oRta = New System.Xml.XmlDocument
		oRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
		Return oRta
	Else
		oRtaError = New System.Xml.XmlDocument
		oRtaError.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR><DESCRIPCION>" & sMensaje & "</DESCRIPCION></RESPUESTA>")
		Return oRtaError
	End If
End Function
''' <summary>
''' Updates Descripcion for each TBLParametros element in sParamtros, matching the row by its Grupo
''' and Nivel attributes and the given tenant. Statements run one at a time and this method opens no
''' transaction. The loop stops at the first failure, and rows updated before it are not undone
''' here.
''' </summary>
Public Function UPDParametros(ByVal sParamtros As String, ByVal isIdLorrinix As String) As System.Xml.XmlDocument
	Dim iError As Long
	Dim sMensaje As String
	Dim xPArams As New System.Xml.XmlDocument
	Dim sSql As String
	Dim sEmpresaCnn As String
	Dim gGSQL As GSQL
	Dim oRtaError As System.Xml.XmlDocument
	Dim oRta As System.Xml.XmlDocument
	xPArams.LoadXml(sParamtros)
	sEmpresaCnn = getEmpresaBDat()
	gGSQL = New GSQL(sEmpresaCnn)
	' With no TBLParametros elements nothing runs and iError keeps its default of 0, so success is
	' reported. A missing Descripcion, Grupo or Nivel attribute makes Attributes return Nothing,
	' and reading InnerText then throws.
	For Each xTBLParams As System.Xml.XmlNode In xPArams.SelectNodes("/RESPUESTA/TBLParametros")
		sSql = "UPDATE TBLParametros SET Descripcion ='" & Replace(xTBLParams.Attributes("Descripcion").InnerText, "'", "''") & "'  "
		sSql &= " WHERE Grupo ='" & Replace(xTBLParams.Attributes("Grupo").InnerText, "'", "''") & "' AND Nivel ='" & Replace(xTBLParams.Attributes("Nivel").InnerText, "'", "''") & "' AND IdLorrinix='" & Replace(isIdLorrinix, "'", "''") & "' "
		If gGSQL.SQL_EjecutaSentencia(sSql, iError, sMensaje) = False Then
			Exit For
		End If
	Next
	' iError holds the result of the last statement that ran, which after Exit For is the failing
	' one.
	If iError = 0 Then
		oRta = New System.Xml.XmlDocument
		oRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
		Return oRta
	Else
		oRtaError = New System.Xml.XmlDocument
		oRtaError.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR><DESCRIPCION>" & sMensaje & "</DESCRIPCION></RESPUESTA>")
		Return oRtaError
	End If
End Function
#End Region

#Region "Lorrinix"
''' <summary>
''' Saves the whole question document as text in Lorrinix.XMLPreguntas, on the row for Idkatios.
''' LoadXml throws on text that is not well-formed XML, so nothing is written in that case. The
''' value saved is OuterXml, which is the parsed form of the document rather than the raw input
''' string.
''' </summary>
Public Function UPDPreguntasVT(ByVal sPreguntas As String) As System.Xml.XmlDocument
	Dim iError As Long
	Dim sMensaje As String
	Dim sEmpresaCnn As String
	Dim gGSQL As GSQL
	Dim sXml As String
	Dim xRta As System.Xml.XmlDocument
	Dim xPreguntas As New System.Xml.XmlDocument
	Dim oError As System.Xml.XmlDocument

	xPreguntas.LoadXml(sPreguntas)
	sEmpresaCnn = getEmpresaBDat()
	gGSQL = New GSQL(sEmpresaCnn)
	sXml = "UPDATE Lorrinix SET XMLPreguntas ='" & Replace(xPreguntas.OuterXml, "'", "''") & "' WHERE IdLorrinix ='" & Replace(Idkatios, "'", "''") & "' "

	' The success branch builds the ERROR 0 document in oError, and the failure branch returns the
	' code and message in xRta.
	If gGSQL.SQL_EjecutaSentencia(sXml, iError, sMensaje) Then
		oError = New System.Xml.XmlDocument
		oError.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
		Return oError
	Else
		xRta = New System.Xml.XmlDocument
		xRta.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR><DESCRIPCION>" & sMensaje & "</DESCRIPCION></RESPUESTA>")
		Return xRta
	End If
End Function
#End Region

#Region "Dane"
Public Function getCiudad(ByVal sCiudad As String) As System.Xml.XmlDocument
	Dim gError As Long
	Dim gMensaje As String
	Dim glG As Globales = Globales.GetInstance()
	Dim gResxml As New System.Xml.XmlDocument
	Dim gCmmLg As SqlClient.SqlCommand
	Dim gGSQLLg As New GSQL(gsConexion)
	Dim gParmLg As New SqlClient.SqlParameter

	gCmmLg = gGSQLLg.crearComando(gError, gMensaje)
	If gCmmLg Is Nothing Then
		gGSQLLg.closeConnection()
		Return Nothing
	End If
	With gCmmLg
		.CommandType = CommandType.Text
		.CommandText = "SELECT cdn.Codigo, cdn.Ciudad, cdn.Departamento, cdn.CodPais FROM CODIGOSDANE cdn WITH(NOLOCK) WHERE cdn.Codigo = @Codigo FOR XML RAW('PAIS'), TYPE "
		gParmLg = .Parameters.Add("@Codigo", System.Data.SqlDbType.VarChar)
		' A Nothing code is sent as an empty string, so the parameter always has a value.
		gParmLg.Value = If(sCiudad, String.Empty)
		gResxml = gGSQLLg.sql_SeleccionRegistrosXMLExplicit(gCmmLg, gError, gMensaje, True)

		If gError = 0 Then
			Return gResxml
		Else
			Return glG.ArmarRtaError("10003", gError & gMensaje)
		End If
	End With
End Function

#End Region

#Region "Lorrinix - FIN"

''' <summary>
''' Reads the DTF, SMLV and USURA values for the gsIdLorrinix tenant from LorrinixFIN, one AUD
''' element per row. A missing command and a failed query are handled as in getCiudad.
''' </summary>
Public Function getSalario() As System.Xml.XmlDocument
	Dim gError As Long
	Dim gMensaje As String
	Dim glG As Globales = Globales.GetInstance()
	Dim gResxml As New System.Xml.XmlDocument
	Dim gCmmLg As SqlClient.SqlCommand
	Dim gGSQLLg As New GSQL(gsConexion)
	Dim gParmLg As New SqlClient.SqlParameter

	gCmmLg = gGSQLLg.crearComando(gError, gMensaje)
	If gCmmLg Is Nothing Then
		gGSQLLg.closeConnection()
		Return Nothing
	End If
	With gCmmLg
		.CommandType = CommandType.Text
		.CommandText = "SELECT DTF, SMLV, USURA FROM LorrinixFIN kfi WITH(NOLOCK) WHERE kfi.IDLorrinix = @IdLorrinix FOR XML RAW('AUD'), TYPE "
		gParmLg = .Parameters.Add("@IdLorrinix", System.Data.SqlDbType.VarChar)
		' If gsIdLorrinix is Nothing, an empty string is sent so the parameter is still passed.
		gParmLg.Value = If(gsIdLorrinix, String.Empty)
		gResxml = gGSQLLg.sql_SeleccionRegistrosXMLExplicit(gCmmLg, gError, gMensaje, True)

		If gError = 0 Then
			Return gResxml
		Else
			Return glG.ArmarRtaError("10003", gError & gMensaje)
		End If
	End With
End Function

''' <summary>
''' Reads the quota, financing percentage and maximum financed value for a DANE code and the
''' gsIdLorrinix tenant, using a literal query. ISNULL turns a NULL into '0', so FOR XML AUTO still
''' writes each attribute, and the elements are named after TCUPO. getCupo reads the same table
''' through a stored procedure keyed by Idkatios instead.
''' </summary>
Public Function getCupoVA(ByVal sCodDane As String) As System.Xml.XmlDocument
	Dim gError As Long
	Dim gMsgError As String
	Dim gResxml As New System.Xml.XmlDocument
	Dim gGSQLLg As New GSQL(gsConexion)
	Dim glG As Globales = Globales.GetInstance()

	Dim pSQL As String = "select ISNULL(VCUPO,'0') AS VCUPO, ISNULL(PCFINANCIAR,'0') AS PCFINANCIAR, ISNULL(VLRMAXFINANCIAR,'0') AS VLRMAXFINANCIAR from TCUPO where CODDANE ='" & Replace(sCodDane, "'", "''") & "' and IDKATIOS='" & Replace(gsIdLorrinix, "'", "''") & "' for xml auto, type "
	gResxml = gGSQLLg.sql_SeleccionRegistrosXML(pSQL, gError, gMsgError)
	If gError = 0 Then
		Return gResxml
	Else
		Return glG.ArmarRtaError("10003", gError & gMsgError)
	End If
End Function

''' <summary>
''' Gets TCupo rows for a DANE code through SP_GetRegistrosTablaTCupo, passing the table name as a
''' parameter and taking the tenant from Idkatios. The procedure's output decides the shape of the
''' XML. A failed query maps to 10003, and a missing command returns Nothing.
''' </summary>
Public Function getCupo(ByVal sCodDane As String) As System.Xml.XmlDocument
	Dim gError As Long
	Dim gMensaje As String
	Dim glG As Globales = Globales.GetInstance()
	Dim gResxml As New System.Xml.XmlDocument
	Dim gCmmLg As SqlClient.SqlCommand
	Dim gGSQLLg As New GSQL(gsConexion)
	Dim gParmLg As New SqlClient.SqlParameter

	gCmmLg = gGSQLLg.crearComando(gError, gMensaje)
	If gCmmLg Is Nothing Then
		gGSQLLg.closeConnection()
		Return Nothing
	End If
	With gCmmLg
		.CommandType = CommandType.StoredProcedure
		.CommandText = "SP_GetRegistrosTablaTCupo"
		gParmLg = .Parameters.Add("@IdLorrinix", System.Data.SqlDbType.VarChar)
		gParmLg.Value = Idkatios
		gParmLg = .Parameters.Add("@NombreTabla", System.Data.SqlDbType.VarChar)
		gParmLg.Value = "TCupo"
		gParmLg = .Parameters.Add("@CODDane", System.Data.SqlDbType.VarChar)
		gParmLg.Value = sCodDane
		gResxml = gGSQLLg.sql_SeleccionRegistrosXMLExplicit(gCmmLg, gError, gMensaje, True)

		If gError = 0 Then
			Return gResxml
		Else
			Return glG.ArmarRtaError("10003", gError & gMensaje)
		End If
	End With
End Function
''' <summary>
''' Runs SP_ValidarIndicadores for the tenant and request and reads back a single Decimal. That
''' value goes to agregarValorCapturaDinamica together with the fixed labels "nombrecaptura" and
''' "descripcion"; TDoc and NDoc are only passed through. The caller receives that method's response
''' document, not the number itself.
''' </summary>
Public Function getValorMaxFinanciar(idLorrinix As String, NSolicitud As String, TDoc As String, NDoc As String) As XmlDocument
	Dim gError As Long
	Dim gMensaje As String = ""
	Dim gGSQL As New GSQL(gsConexion)
	Dim gCmm As SqlClient.SqlCommand
	Dim gParm As New SqlClient.SqlParameter
	Dim gResXml As New XmlDocument

	Dim valorMax As Decimal = 0

	gCmm = gGSQL.crearComando(gError, gMensaje)
	If gCmm Is Nothing Then
		gGSQL.closeConnection()
		Return Nothing
	End If
	With gCmm

		.CommandType = CommandType.StoredProcedure 'StoredProcedure
		.CommandText = "SP_ValidarIndicadores"

		gParm = .Parameters.Add("@IdLorrinix", System.Data.SqlDbType.VarChar)
		gParm.Value = idLorrinix
		gParm = .Parameters.Add("@IdSolicitud", System.Data.SqlDbType.VarChar)
		gParm.Value = NSolicitud

		' valorMax starts at 0. If the procedure call fails, a 10003 document is returned before
		' anything is stored.
		valorMax = gGSQL.sql_valorSPQuery(gCmm, gError, gMensaje)
		If gError <> 0 Then
			Return Globales.GetInstance().ArmarRtaError("10003", gError & gMensaje)
		End If

		gResXml = agregarValorCapturaDinamica(TDoc, NDoc, "nombrecaptura", valorMax, idLorrinix, "descripcion", NSolicitud)
		' The capture response must contain RESPUESTA/ERROR. Without it SelectSingleNode returns
		' Nothing and this line throws. Any value other than "0" is replaced by ERROR 12.
		If Not gResXml.SelectSingleNode("RESPUESTA/ERROR").InnerText = "0" Then
			gResXml.LoadXml("<RESPUESTA><ERROR>12</ERROR><DESCRIPCION>No se pudo cargar</DESCRIPCION></RESPUESTA>")
		End If
	End With
	Return gResXml
End Function
#End Region

#Region "Fasecodal"
	''' <summary>
	''' Reads TBLFasecolda rows for a Marca and Modelo with a literal query and returns them as
	''' TBLFasecolda elements, one attribute per column. There is no Ciudad filter, as getFasecodal
	''' has, and no tenant filter, as getFasecodalV2 has. Rows for every city and tenant that match
	''' the pair are returned.
	''' </summary>
	Public Function getFasecodalV2VA(ByVal iiMarca As String, ByVal iiModelo As String) As System.Xml.XmlDocument

	Dim gError As Long
	Dim gMsgError As String
	Dim gResxml As New System.Xml.XmlDocument
	Dim gGSQLLg As New GSQL(gsConexion)
	Dim glG As Globales = Globales.GetInstance()

	Dim pSQL As String = ""
	' ISNULL keeps every column in the FOR XML AUTO output. An unset value reads 0, and an unset
	' IdLorrinix reads as empty.
	pSQL &= " SELECT ISNULL(Marca,0) AS Marca, ISNULL(Modelo ,0) AS Modelo, "
	pSQL &= " ISNULL(VCupo ,0) AS VCupo, ISNULL(VLatas,0) AS VLatas,"
	pSQL &= " ISNULL(VRMAx ,0) AS VRMAx, ISNULL(Ciudad ,0) AS Ciudad,"
	pSQL &= " ISNULL(PoliticaLTV,0) AS PoliticaLTV, ISNULL(IdLorrinix ,'') AS IdLorrinix,"
	pSQL &= " ISNULL(LTVFinal  ,0) AS LTVFinal, ISNULL(PrimaMercado  ,0) AS PrimaMercado,"
	pSQL &= " ISNULL(Plazo,0) AS Plazo FROM TBLFasecolda "
	pSQL &= " WHERE Marca ='" & Replace(iiMarca, "'", "''") & "' AND Modelo ='" & Replace(iiModelo, "'", "''") & "' FOR XML AUTO, TYPE"

	gResxml = gGSQLLg.sql_SeleccionRegistrosXML(pSQL, gError, gMsgError)

	If gError = 0 Then
		Return gResxml
	Else
		Return glG.ArmarRtaError("10003", gError & gMsgError)
	End If
End Function


Public Function getFasecodalV2(ByVal iiMarca As String, ByVal iiModelo As String) As System.Xml.XmlDocument
	Dim gError As Long
	Dim gMensaje As String
	Dim glG As Globales = Globales.GetInstance()
	Dim gResxml As New System.Xml.XmlDocument
	Dim gCmmLg As SqlClient.SqlCommand
	Dim gGSQLLg As New GSQL(gsConexion)
	Dim gParmLg As New SqlClient.SqlParameter

	gCmmLg = gGSQLLg.crearComando(gError, gMensaje)
	If gCmmLg Is Nothing Then
		gGSQLLg.closeConnection()
		Return Nothing
	End If
	With gCmmLg
		.CommandType = CommandType.StoredProcedure
		.CommandText = "SP_GetRegistrosTablaTBLFasecolda"
		gParmLg = .Parameters.Add("@IdLorrinix", System.Data.SqlDbType.VarChar)
		gParmLg.Value = Idkatios
		gParmLg = .Parameters.Add("@NombreTabla", System.Data.SqlDbType.VarChar)
		gParmLg.Value = "TBLFasecolda"
		gParmLg = .Parameters.Add("@CodFasecolda", System.Data.SqlDbType.VarChar)
		gParmLg.Value = iiMarca
		gParmLg = .Parameters.Add("@Modelo", System.Data.SqlDbType.VarChar)
		gParmLg.Value = iiModelo
		gResxml = gGSQLLg.sql_SeleccionRegistrosXMLExplicit(gCmmLg, gError, gMensaje, True)

		If gError = 0 Then
			Return gResxml
		Else
			Return glG.ArmarRtaError("10003", gError & gMensaje)
		End If
	End With
End Function
	''' <summary>
	''' Uses the same columns and ISNULL defaults as getFasecodalV2VA but also filters on Ciudad, so
	''' rows are chosen by city, brand and model together.
	''' </summary>
	Public Function getFasecodal(ByVal iiCiudad As String, ByVal iiMarca As String, ByVal iiModelo As String) As System.Xml.XmlDocument
		Dim gError As Long
		Dim gMsgError As String
		Dim gResxml As New System.Xml.XmlDocument
		Dim gGSQLLg As New GSQL(gsConexion)
		Dim glG As Globales = Globales.GetInstance()

		Dim pSQL As String = ""
		pSQL &= " SELECT ISNULL(Marca,0) AS Marca, ISNULL(Modelo ,0) AS Modelo, "
		pSQL &= " ISNULL(VCupo ,0) AS VCupo, ISNULL(VLatas,0) AS VLatas,"
		pSQL &= " ISNULL(VRMAx ,0) AS VRMAx, ISNULL(Ciudad ,0) AS Ciudad,"
		pSQL &= " ISNULL(PoliticaLTV,0) AS PoliticaLTV, ISNULL(IdLorrinix ,'') AS IdLorrinix,"
		pSQL &= " ISNULL(LTVFinal  ,0) AS LTVFinal, ISNULL(PrimaMercado  ,0) AS PrimaMercado,"
		pSQL &= " ISNULL(Plazo,0) AS Plazo FROM TBLFasecolda "
		pSQL &= " WHERE Ciudad ='" & Replace(iiCiudad, "'", "''") & "' AND Marca ='" & Replace(iiMarca, "'", "''") & "' AND Modelo ='" & Replace(iiModelo, "'", "''") & "' FOR XML AUTO, TYPE"

		gResxml = gGSQLLg.sql_SeleccionRegistrosXML(pSQL, gError, gMsgError)

		If gError = 0 Then
			Return gResxml
		Else
			Return glG.ArmarRtaError("10003", gError & gMsgError)
		End If
	End Function
''' <summary>
''' Inserts one TBLFasecolda row from the child elements of /RESPUESTA, each bound as a VarChar
''' parameter. The tenant comes from gsIdLorrinix, not from the document. The insert runs on a
''' command from crearTransaccion and is committed when gError is 0, rolled back otherwise. Unlike
''' the other methods here, failing to get a command returns a 10003 document instead of Nothing.
''' </summary>
Public Function addFasecolda(ByVal xFasecolda As System.Xml.XmlDocument) As System.Xml.XmlDocument
	Dim gError As Long
	Dim gGSQLLg As New GSQL(gsConexion)
	Dim gMsgError As String = ""
	Dim pSQL As String = ""
	Dim gResxml As New System.Xml.XmlDocument
	Dim glG As Globales = Globales.GetInstance()

	pSQL = "INSERT INTO TBLFasecolda (Marca, Modelo, VCupo, VLatas, VRMAx, Ciudad, PoliticaLTV,IdLorrinix,LTVFinal,PrimaMercado,Plazo) VALUES ("
	pSQL &= "@Marca, @Modelo, @VCupo, @VLatas, @VRMAx, @Ciudad, @PoliticaLTV, @IdLorrinix, @LTVFinal, @PrimaMercado, @Plazo)"

	Dim gCmmLg As SqlClient.SqlCommand
	gCmmLg = gGSQLLg.crearTransaccion(gError, gMsgError)
	If gCmmLg Is Nothing Then
		gGSQLLg.closeConnection()
		Return glG.ArmarRtaError("10003", gError & gMsgError)
	End If
	With gCmmLg
		.CommandType = CommandType.Text
		.CommandText = pSQL
		' Every element must be present. SelectSingleNode returns Nothing for a missing one, and
		' reading InnerText then throws before the insert runs.
		.Parameters.Add("@Marca", System.Data.SqlDbType.VarChar).Value = xFasecolda.SelectSingleNode("/RESPUESTA/Marca").InnerText
		.Parameters.Add("@Modelo", System.Data.SqlDbType.VarChar).Value = xFasecolda.SelectSingleNode("/RESPUESTA/Modelo").InnerText
		.Parameters.Add("@VCupo", System.Data.SqlDbType.VarChar).Value = xFasecolda.SelectSingleNode("/RESPUESTA/VCupo").InnerText
		.Parameters.Add("@VLatas", System.Data.SqlDbType.VarChar).Value = xFasecolda.SelectSingleNode("/RESPUESTA/VLatas").InnerText
		.Parameters.Add("@VRMAx", System.Data.SqlDbType.VarChar).Value = xFasecolda.SelectSingleNode("/RESPUESTA/VRMAx").InnerText
		.Parameters.Add("@Ciudad", System.Data.SqlDbType.VarChar).Value = xFasecolda.SelectSingleNode("/RESPUESTA/Ciudad").InnerText
		.Parameters.Add("@PoliticaLTV", System.Data.SqlDbType.VarChar).Value = xFasecolda.SelectSingleNode("/RESPUESTA/PoliticaLTV").InnerText
		.Parameters.Add("@IdLorrinix", System.Data.SqlDbType.VarChar).Value = If(gsIdLorrinix, String.Empty)
		.Parameters.Add("@LTVFinal", System.Data.SqlDbType.VarChar).Value = xFasecolda.SelectSingleNode("/RESPUESTA/LTVFinal").InnerText
		.Parameters.Add("@PrimaMercado", System.Data.SqlDbType.VarChar).Value = xFasecolda.SelectSingleNode("/RESPUESTA/PrimaMercado").InnerText
		.Parameters.Add("@Plazo", System.Data.SqlDbType.VarChar).Value = xFasecolda.SelectSingleNode("/RESPUESTA/Plazo").InnerText

		' The return value is ignored, and gError alone decides between commit and rollback.
		gGSQLLg.sql_EjecutarProcedimientoXTransaccion(gCmmLg, gError, gMsgError)

		If gError = 0 Then
			gCmmLg.Transaction.Commit()
			gGSQLLg.closeConnection()
			gResxml.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
			Return gResxml
		Else
			gCmmLg.Transaction.Rollback()
			gGSQLLg.closeConnection()
			Return glG.ArmarRtaError("10003", gError & gMsgError)
		End If
	End With

End Function

''' <summary>
''' Updates the value columns of the TBLFasecolda row keyed by Marca, Ciudad, Modelo and the
''' gsIdLorrinix tenant. The statement is built as text from the /RESPUESTA child elements and runs
''' as a single statement, with no transaction opened here.
''' </summary>
Public Function updFasecolda(ByVal xFasecolda As System.Xml.XmlDocument) As System.Xml.XmlDocument
	Dim gError As Long
	Dim gGSQLLg As New GSQL(gsConexion)
	Dim gMsgError As String = ""
	Dim pSQL As String = ""
	Dim gResxml As New System.Xml.XmlDocument
	Dim glG As Globales = Globales.GetInstance()

	' CDbl and CInt throw on non-numeric text before any SQL is sent. The numbers turn back into
	' text with the invariant culture, so the literal always uses a point as decimal separator.
	pSQL = "UPDATE TBLFasecolda SET VCupo ='" & CDbl(xFasecolda.SelectSingleNode("/RESPUESTA/VCupo").InnerText).ToString(System.Globalization.CultureInfo.InvariantCulture) & "', VLatas ='" & CDbl(xFasecolda.SelectSingleNode("/RESPUESTA/VLatas").InnerText).ToString(System.Globalization.CultureInfo.InvariantCulture) & "', "
	pSQL &= "VRMAx ='" & CDbl(xFasecolda.SelectSingleNode("/RESPUESTA/VRMAx").InnerText).ToString(System.Globalization.CultureInfo.InvariantCulture) & "', PoliticaLTV ='" & CDbl(xFasecolda.SelectSingleNode("/RESPUESTA/PoliticaLTV").InnerText).ToString(System.Globalization.CultureInfo.InvariantCulture) & "', LTVFinal='" & CDbl(xFasecolda.SelectSingleNode("/RESPUESTA/LTVFinal").InnerText).ToString(System.Globalization.CultureInfo.InvariantCulture) & "',  "
	pSQL &= "PrimaMercado ='" & CDbl(xFasecolda.SelectSingleNode("/RESPUESTA/PrimaMercado").InnerText).ToString(System.Globalization.CultureInfo.InvariantCulture) & "', Plazo ='" & CInt(xFasecolda.SelectSingleNode("/RESPUESTA/Plazo").InnerText) & "' "
	' The key fields and Plazo go through CInt, so each must be numeric text, and a fractional
	' value is rounded to a whole number. For example, Plazo "36" is written as Plazo ='36'.
	pSQL &= "WHERE Marca ='" & CInt(xFasecolda.SelectSingleNode("/RESPUESTA/Marca").InnerText) & "' AND Ciudad ='" & CInt(xFasecolda.SelectSingleNode("/RESPUESTA/Ciudad").InnerText) & "' AND Modelo ='" & CInt(xFasecolda.SelectSingleNode("/RESPUESTA/Modelo").InnerText) & "' "
	pSQL &= "AND IdLorrinix ='" & Replace(gsIdLorrinix, "'", "''") & "' "

	If gGSQLLg.SQL_EjecutaSentencia(pSQL, gError, gMsgError) Then
		gResxml.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
		Return gResxml
	Else
		Return glG.ArmarRtaError("10003", gError & gMsgError)
	End If
End Function

#End Region

	''' <summary>
	''' Parses sXml, so malformed input throws. It then returns whatever sql_SeleccionRegistros
	''' gives back for the text held in sSQL.
	''' </summary>
	Public Function getPrestamoAvanzado(ByVal sXml As String) As System.Xml.XmlDocument
		Dim iError As Long
		Dim gGSQL As New GSQL(gsConexion)
		Dim sSQL As String
		Dim gXmlRta As New System.Xml.XmlDocument
		Dim sEstado As String = String.Empty
		Dim sMensaje As String
		Dim oxmlnode As System.Xml.XmlNode
		Dim xRequest As New System.Xml.XmlDocument

		xRequest.LoadXml(sXml)

		sSQL = " FOR XML AUTO"
		gXmlRta = gGSQL.sql_SeleccionRegistros(sSQL, iError, sMensaje)

		Return gXmlRta
	End Function

End Class
