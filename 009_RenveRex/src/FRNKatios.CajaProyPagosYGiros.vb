' Methods on FRNKatios that take payment projections and transfer data from the company database
' and act on them. caja_AdminProyPagos chooses its whole path by the transaction code: it loads a
' solicitudes or diario row, creates a journal transaction and fills a text template for oMailer.
' caja_AdministrativoProyPagos hands the same kind of request to a freshly built Caja. The rest
' turn lookups into values: a string from a count query, or objects deserialized from the XML that
' stored procedures return. All of them read shared globals such as gsIdKatios, gsConexion and
' gsURLBase, so those must be set before any call.
Imports System.IO
Imports System.Xml
Imports PrisaDex
Imports ElraZo
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports wnvhtmltopdf
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Math
Imports Fachada.HtmlToText.HtmlToTextUltilities
Imports System.Net.Mail
Imports wnvpdfmerge

Partial Public Class FRNKatios

	''' <summary>
	''' Returns a RESPUESTA document with ERROR and DESCRIPCION. For codes 0022, 0024 and 0025
	''' several arguments are replaced by database values before use, so callers may pass
	''' placeholders for them. Because VB parameters are ByVal here, those replacements stay local
	''' to this call.
	''' </summary>
	Function caja_AdminProyPagos(isIdKatios As String, isTDoc As String, isNDoc As String, isIPOrigen As String, idfecha As Date, isTDocBen As String, isNDocBen As String, isDescripcion As String, xCategoria As String, idTotal As Double, isCuentaOrigen As String, isDato1 As String, isDato2 As String, idTasa As Decimal, idtrx As String, isRef2 As String, oCmdEjecutar As SqlCommand, Optional ioSolicitud As ProyPagos = Nothing, Optional idPrestamo As String = "", Optional estado As String = "", Optional subestado As String = "") As Xml.XmlDocument

		Dim lsFondo As String
		Dim lRegistros As Long
		Dim sNombre As String
		Dim oNodo As Xml.XmlNode
		Dim errMsg As String
		Dim oMailer As SM1968
		Dim lbEnviar As Boolean
		Dim xdoc1 As Xml.XmlDocument
		Dim loGSQL As GSQL
		Dim lsIdDiario, lscriterio, lsCuerpo As String
		Dim loResp1 As New Xml.XmlDocument
		Dim loFondos As System.Xml.XmlNodeList
		Dim isRetorno As New Xml.XmlDocument
		Dim lbValido As Boolean

		Dim gsBDD As String = getEmpresaBDat()
		loGSQL = New GSQL(gsBDD)
		lbValido = True
		oMailer = New SM1968
		xdoc1 = New Xml.XmlDocument
		' xCategoria must be well-formed XML or LoadXml throws before any query runs.
		xdoc1.LoadXml(xCategoria)

		' Only these codes load data first. Codes 0021 and 0023 use the caller's beneficiary,
		' amount, rate and Dato values unchanged.
		Select Case idtrx
			Case "0022"
				' Doubling single quotes keeps a quote inside isRef2 within the SQL literal. FOR
				' XML AUTO names each element after its table, which is why the XPath below looks
				' for solicitudes under RESPUESTA.
				lscriterio = "select * from solicitudes  where IdSolicitud = '" & Replace(isRef2, "'", "''") & "' for xml auto"
				loResp1 = loGSQL.sql_SeleccionRegistros(lscriterio, lRegistros, errMsg)
				oNodo = loResp1.SelectSingleNode("/RESPUESTA/solicitudes")
				If oNodo Is Nothing Then
					isRetorno.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Solicitud No Existe</DESCRIPCION></RESPUESTA>")
					Return isRetorno
				End If
				' Trim removes padding from fixed-width columns, so later lookups and template
				' text match.
				isTDocBen = Trim(oNodo.Attributes("TDoc").InnerText)
				isNDocBen = Trim(oNodo.Attributes("NDoc").InnerText)
				' CDec throws if Valor is not numeric; the Decimal is then widened into the Double
				' idTotal.
				idTotal = CDec(oNodo.Attributes("Valor").InnerText)
				' With Plazo 12 and isRef2 "345" the description becomes "P(12) 345".
				isDescripcion = "P(" & oNodo.Attributes("Plazo").InnerText & ") " & isRef2
			Case "0024", "0025"
				lscriterio = "select * from diario  where IdDiario = '" & Replace(isDato2, "'", "''") & "' for xml auto"
				lsFondo = isDato1
				loResp1 = loGSQL.sql_SeleccionRegistros(lscriterio, lRegistros, errMsg)
				oNodo = loResp1.SelectSingleNode("/RESPUESTA/diario")
				If oNodo Is Nothing Then
					isRetorno.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Diario No Existe</DESCRIPCION></RESPUESTA>")
					Return isRetorno
				End If
				sNombre = Trim(oNodo.Attributes("Nombre").InnerText)
				isDato1 = Trim(oNodo.Attributes("Dato1").InnerText)
				isDato2 = Trim(oNodo.Attributes("Dato2").InnerText)
				idTasa = CDec(oNodo.Attributes("Tasa").InnerText)
				idTotal = CDec(oNodo.Attributes("Valor").InnerText)
				isTDocBen = Trim(oNodo.Attributes("TDoc").InnerText)
				isNDocBen = Trim(oNodo.Attributes("NDoc").InnerText)
				' Str puts a leading space before positive numbers: with rate 1.5, Dato1 200000
				' and Dato2 12 this gives "i( 1.5) Cuota(200000) P(12) ".
				isDescripcion = "i(" & Str(idTasa) & ") Cuota(" & isDato1 & ") P(" & isDato2 & ") "
		End Select

		' An empty gsIdKatios skips all work and returns the "Idkatios No Existe" error.
		If gsIdKatios <> "" Then
			' This call needs ioSolicitud to be supplied, and the DirectCast succeeds only when
			' that object is a Proyecto. The journal reference is built as pagaduría document
			' type, a dash and then its number.
			isRetorno = crearTransaccionDiario(idtrx, ioSolicitud.ValorPago, ioSolicitud.TDocPagaduria & "-" & ioSolicitud.NDocPagaduria, DirectCast(ioSolicitud, Proyecto).Nombre, isCuentaOrigen, String.Empty, String.Empty, oCmdEjecutar, "P", "0", "0", "", "", "", "", "", "")
			' A response without an IdDiario attribute throws here, before its ERROR value is
			' read.
			If isRetorno.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then Throw New Exception("Error al crear la transaccion principal de la venta")
			' Templates are filled only when creation reports ERROR 0. Otherwise the creation
			' response goes back to the caller as it came.
			If isRetorno.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then
				Select Case idtrx
					Case "0025"
						If isDato1 = "" Then isDato1 = "0"
						lsIdDiario = isRetorno.SelectSingleNode("/RESPUESTA/TRANSACCION").Attributes("IdDiario").InnerText
						oMailer.De = TraerCorreoAdministrador(gsIdKatios)
						oMailer.Para = TraerColumnaCliente(sNombre, "PEREmail")
						oMailer.Asunto = "Propuesta RECHAZADA " & isNDocBen
						lsCuerpo = TraerTexto("EmailRechazarCredito.txt")
						lsCuerpo = lsCuerpo.Replace("@IDUSUARIO@", isNDocBen)
						lsCuerpo = lsCuerpo.Replace("@IDSOLICITUD@", isRef2)
						' ToLongDateString uses the current culture's long date pattern.
						lsCuerpo = lsCuerpo.Replace("@FECHA@", Trim(Now.ToLongDateString()))
						lsCuerpo = lsCuerpo.Replace("@FONDO@", Trim(lsFondo))
						' With "###,###,###", 1234567 formats as "1,234,567" (the separator
						' depends on culture), and zero produces an empty string because # shows
						' no insignificant digits.
						lsCuerpo = lsCuerpo.Replace("@VALOR@", Format(idTotal, "###,###,###"))
						lsCuerpo = lsCuerpo.Replace("@PLAZO@", isDato2)
						' With "###.##", 12.5 formats as "12.5" and 12 as "12".
						lsCuerpo = lsCuerpo.Replace("@INTERES@", Format(idTasa, "###.##"))
						lsCuerpo = lsCuerpo.Replace("@CUOTA@", Format(CDbl(isDato1), "###,###,###"))
						oMailer.Texto = lsCuerpo
						oMailer.Send(False, "", "", False)
					Case "0024"
						If isDato1 = "" Then isDato1 = "0"
						lsIdDiario = isRetorno.SelectSingleNode("/RESPUESTA/TRANSACCION").Attributes("IdDiario").InnerText
						oMailer.De = TraerCorreoAdministrador(gsIdKatios)
						oMailer.Para = TraerColumnaCliente(sNombre, "PEREmail")
						oMailer.CC = "copia@correo.example"
						oMailer.Asunto = "Propuesta ACEPTADA " & isNDocBen
						lsCuerpo = TraerTexto("EmailAceptarCredito.txt")
						lsCuerpo = lsCuerpo.Replace("@IDUSUARIO@", isNDocBen)
						lsCuerpo = lsCuerpo.Replace("@FECHA@", Trim(Now.ToLongDateString()))
						lsCuerpo = lsCuerpo.Replace("@FONDO@", Trim(lsFondo))
						lsCuerpo = lsCuerpo.Replace("@IDSOLICITUD@", isRef2)
						lsCuerpo = lsCuerpo.Replace("@VALOR@", Format(idTotal, "###,###,###"))
						lsCuerpo = lsCuerpo.Replace("@PLAZO@", isDato2)
						lsCuerpo = lsCuerpo.Replace("@INTERES@", Format(idTasa, "###.##"))
						lsCuerpo = lsCuerpo.Replace("@CUOTA@", Format(CDbl(isDato1), "###,###,###"))
						oMailer.Texto = lsCuerpo
						oMailer.Send(False, "", "", False)
					' The recipient is found by the beneficiary's document type and number. The
					' accept and reject links carry lsIdDiario, which ties each answer to the
					' journal entry just created.
					Case "0023"
						If isDato1 = "" Then isDato1 = "0"
						lsIdDiario = isRetorno.SelectSingleNode("/RESPUESTA/TRANSACCION").Attributes("IdDiario").InnerText
						oMailer.De = TraerCorreoAdministrador(gsIdKatios)
						oMailer.Para = TraerColumnaPersona(isTDocBen, isNDocBen, "PEREmail")
						oMailer.Asunto = "Estudio de Credito " & gsIdKatios
						lsCuerpo = TraerTexto("EmailPropuestaCredito.txt")
						lsCuerpo = lsCuerpo.Replace("@IDSOLICITUD@", isRef2)
						lsCuerpo = lsCuerpo.Replace("@FECHA@", Trim(Now.ToLongDateString()))
						lsCuerpo = lsCuerpo.Replace("@FONDO@", Trim(gsIdKatios))
						lsCuerpo = lsCuerpo.Replace("@VALOR@", Format(idTotal, "###,###,###"))
						lsCuerpo = lsCuerpo.Replace("@PLAZO@", isDato2)
						lsCuerpo = lsCuerpo.Replace("@INTERES@", Format(idTasa, "###.##"))
						lsCuerpo = lsCuerpo.Replace("@CUOTA@", Format(CDbl(isDato1), "###,###,###"))
						' APR and RPR are the only differences between the two links. isRef2,
						' isIdKatios and lsIdDiario are trimmed but not URL-encoded.
						lsCuerpo = lsCuerpo.Replace("@LINKACEPTAR@", gsURLBase & "/WPE7/Certificacion.aspx?Id=APR&IdSolicitud=" & Trim(isRef2) & "&Folder=" & Trim(isIdKatios) & "&IdPropuesta=" & Trim(lsIdDiario))
						lsCuerpo = lsCuerpo.Replace("@LINKRECHAZAR@", gsURLBase & "/WPE7/Certificacion.aspx?Id=RPR&IdSolicitud=" & Trim(isRef2) & "&Folder=" & Trim(isIdKatios) & "&IdPropuesta=" & Trim(lsIdDiario))
						oMailer.Texto = lsCuerpo
						oMailer.Send(False, "", "", False)
					Case "0022"
						oMailer.De = TraerCorreoAdministrador(gsIdKatios)
						oMailer.Para = TraerColumnaPersona(isTDoc, isNDoc, "Email")
						oMailer.Asunto = "Estudio de Credito " & isDato1
						lsCuerpo = TraerTexto("EmailEstudioCredito.txt")
						lsCuerpo = lsCuerpo.Replace("@IDSOLICITUD@", isRef2)
						lsCuerpo = lsCuerpo.Replace("@FECHA@", Trim(Now.ToLongDateString()))
						lsCuerpo = lsCuerpo.Replace("@FONDO@", Trim(isDato1))
						lsCuerpo = lsCuerpo.Replace("@IDUSUARIO@", Trim(oNodo.Attributes("NDoc").InnerText))
						lsCuerpo = lsCuerpo.Replace("@VALOR@", Format(CDbl(Trim(oNodo.Attributes("Valor").InnerText)), "###,###,###"))
						lsCuerpo = lsCuerpo.Replace("@PLAZO@", Trim(oNodo.Attributes("Plazo").InnerText))
						oMailer.Texto = lsCuerpo
						oMailer.Send(False, "", "", False)
					' When the current katios is "CC", one message goes to every fund row with
					' Tipo 'Fondo' and recibir 1. For any other katios, a single message goes to
					' its own administrator address.
					Case "0021"
						If gsIdKatios = "CC" Then
							lscriterio = "select * from katios  where Tipo = 'Fondo' and recibir=1 for xml auto"
							loResp1 = loGSQL.sql_SeleccionRegistros(lscriterio, lRegistros, errMsg)
							loFondos = loResp1.DocumentElement.SelectNodes("/RESPUESTA/katios")
							For Each oNodo In loFondos
								lbEnviar = True
								If lbEnviar And lbValido Then
									lsFondo = Trim(oNodo.Attributes("IdKatios").InnerText)
									oMailer.De = TraerCorreoAdministrador(gsIdKatios)
									oMailer.Para = Trim(TraerCorreoAdministrador(lsFondo))
									If oMailer.Para <> "" Then
										oMailer.Asunto = "Solicitud de Credito para " & lsFondo
										lsCuerpo = TraerTexto("EmailSolCredito.txt")
										lsCuerpo = lsCuerpo.Replace("@IDSOLICITUD@", isRef2)
										lsCuerpo = lsCuerpo.Replace("@FECHA@", Trim(Now.ToLongDateString()))
										lsCuerpo = lsCuerpo.Replace("@FONDO@", Trim(oNodo.Attributes("IdKatios").InnerText))
										lsCuerpo = lsCuerpo.Replace("@IDUSUARIO@", isNDocBen)
										lsCuerpo = lsCuerpo.Replace("@VALOR@", Format(idTotal, "###,###,###"))
										lsCuerpo = lsCuerpo.Replace("@PLAZO@", isDato2)
										lsCuerpo = lsCuerpo.Replace("@DESTINO@", isDescripcion)
										' Folder carries the fund being notified, so each fund's
										' link differs only in that value.
										lsCuerpo = lsCuerpo.Replace("@LINK@", gsURLBase & "/WPE7/Certificacion.aspx?Id=CRE&IdSolicitud=" & isRef2 & "&Folder=" & lsFondo)
										oMailer.Texto = lsCuerpo
										oMailer.Send(False, "", "", False)
									End If
								End If
							Next
						Else
							oMailer.De = TraerCorreoAdministrador(gsIdKatios)
							oMailer.Para = Trim(TraerCorreoAdministrador(gsIdKatios))
							oMailer.Asunto = "Solicitud de Credito para " & gsIdKatios
							lsCuerpo = TraerTexto("EmailSolCredito.txt")
							lsCuerpo = lsCuerpo.Replace("@IDSOLICITUD@", isRef2)
							lsCuerpo = lsCuerpo.Replace("@FECHA@", Trim(Now.ToLongDateString()))
							lsCuerpo = lsCuerpo.Replace("@FONDO@", Trim(gsIdKatios))
							lsCuerpo = lsCuerpo.Replace("@IDUSUARIO@", isNDocBen)
							lsCuerpo = lsCuerpo.Replace("@VALOR@", Format(idTotal, "###,###,###"))
							lsCuerpo = lsCuerpo.Replace("@PLAZO@", isDato2)
							lsCuerpo = lsCuerpo.Replace("@DESTINO@", isDescripcion)
							lsCuerpo = lsCuerpo.Replace("@LINK@", gsURLBase & "/WPE7/Certificacion.aspx?Id=CRE&IdSolicitud=" & isRef2 & "&Folder=" & gsIdKatios)
							oMailer.Texto = lsCuerpo
							oMailer.Send(False, "", "", False)
						End If
						' After code 0021 the creation response is replaced by this message, so
						' the caller no longer sees the IdDiario. The other codes return the
						' creation response.
						isRetorno.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Referencia Solicitada Exitosamente</DESCRIPCION></RESPUESTA>")
				End Select
			End If
		Else
			isRetorno.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Idkatios No Existe</DESCRIPCION></RESPUESTA>")
		End If

		Return isRetorno

	End Function
	''' <summary>
	''' Builds a new ListaCuentas and Caja from the global connection and katios on every call, then
	''' passes every argument except the IP through. The IP comes from gsIPOrigen.
	''' </summary>
	Function caja_AdministrativoProyPagos(idfecha As Date, isTDoc As String, isNDoc As String, isDescripcion As String, ixCategoria As XmlDocument, idTotal As Double, isCuentaOrigen As String, isDato1 As String, isDato2 As String, idTasa As Decimal, idTrx As String, isRef2 As String, Optional ioSolicitud As ProyPagos = Nothing, Optional idPrestamo As String = "", Optional estado As String = "", Optional subestado As String = "") As System.Xml.XmlDocument

		Dim ocaja As Caja
		Dim ListaCuentas1 As New ListaCuentas(gsConexion, gsIdKatios)
		ocaja = New Caja(ListaCuentas1, gsConexion, gsIdKatios, isTDoc, isNDoc, gsIPOrigen)

		Return ocaja.AdministrativoProyPagos(idfecha, isTDoc, isNDoc, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, idTasa, idTrx, isRef2, isDato1, isDato2, ioSolicitud, idPrestamo, estado, subestado)
	End Function
	''' <summary>
	''' Counts payment projections of the loan whose loan Ctivo equals idPrestamo and whose PAGO
	''' process SubEstado is one of the comma-separated values in sProcesos. It returns the string
	''' produced by sql_SeleccionValor.
	''' </summary>
	Function validacionProYPagos(idPrestamo As String, sProcesos As String, sCtivo As String) As String
		Dim liCuenta As Long
		Dim lsMsg As String
		Dim lsError As String

		Dim loGSQL As GSQL

		Dim lsBD As String = getEmpresaBDat()
		loGSQL = New GSQL(lsBD)
		Dim lscriterio As String = ""

		If sCtivo = "" Then

			lscriterio = lscriterio & " SELECT COUNT(PP.CTivo) AS VALOR FROM ProyPagoDetalle PPD WITH(NOLOCK)"
			lscriterio = lscriterio & " INNER JOIN ProyPagos PP WITH(NOLOCK) ON PPD.IdKatios=PP.IdKatios AND PPD.Ctivo=PP.Ctivo "
			lscriterio = lscriterio & " INNER JOIN TProcesos TPR WITH(NOLOCK) ON PP.IdKatios=TPR.IDKatios AND PP.Ctivo=TPR.Ctivo AND TPR.IDProceso='PAGO' "
			lscriterio = lscriterio & " INNER JOIN Prstms P WITH(NOLOCK) ON P.IdKatios = PPD.IdKatios AND P.IdPrestamo = PPD.IdPrestamo "
			lscriterio = lscriterio & " WHERE PPD.IDKatios='" & gsIdKatios & "' AND P.Ctivo='" & Replace(idPrestamo, "'", "''") & "' AND TPR.SubEstado  "
			' For sProcesos "A,B" this produces SPLIT(',','A,B'). The delimiter is the first
			' argument, and each piece is compared with TPR.SubEstado.
			lscriterio = lscriterio & " IN (SELECT value from SPLIT(',','" & Replace(sProcesos, "'", "''") & "')) "


		Else

			lscriterio = lscriterio & " SELECT COUNT(PP.CTivo) AS VALOR FROM ProyPagoDetalle PPD WITH(NOLOCK)"
			lscriterio = lscriterio & " INNER JOIN ProyPagos PP WITH(NOLOCK) ON PPD.IdKatios=PP.IdKatios AND PPD.Ctivo=PP.Ctivo  "
			lscriterio = lscriterio & " INNER JOIN TProcesos TPR WITH(NOLOCK) ON PP.IdKatios=TPR.IDKatios AND PP.Ctivo=TPR.Ctivo AND TPR.IDProceso='PAGO' "
			lscriterio = lscriterio & " INNER JOIN Prstms P WITH(NOLOCK) ON P.IdKatios = PPD.IdKatios AND P.IdPrestamo = PPD.IdPrestamo "
			lscriterio = lscriterio & " WHERE PPD.IDKatios='" & gsIdKatios & "' AND P.Ctivo='" & Replace(idPrestamo, "'", "''") & "' AND PPD.Ctivo<>'" & Replace(sCtivo, "'", "''") & "' AND TPR.SubEstado  "
			lscriterio = lscriterio & " IN (SELECT value from SPLIT(',','" & Replace(sProcesos, "'", "''") & "')) "


		End If

		lsMsg = loGSQL.sql_SeleccionValor(lscriterio, liCuenta, lsError)
		Return lsMsg

	End Function

	''' <summary>
	''' When isTipo is "IDGIRO" (trimmed, any case), the lookup is by sIdInstruccionGiro alone. Any
	''' other value looks up by entity type, entity id and process, and sIdInstruccionGiro is not
	''' used. The result is Nothing when no command could be created or no XML came back.
	''' </summary>
	Public Function getInstruccionGiro(ByVal sIdInstruccionGiro As String, isTipo As String, isTipoEntidad As String, isIdEntidad As String, isProceso As String) As InstruccionGiroBD

		Dim loGSQL As GSQL
		Dim dsRes As New XmlDocument
		Dim dsResInst As New XmlDocument

		Dim liRegs As Long
		Dim lsError As String

		Dim loParam As SqlParameter
		Dim loObjeto As InstruccionGiroBD
		Dim serializer As Xml.Serialization.XmlSerializer
		Dim reader As XmlTextReader
		Dim lsUrl, sdir As String

		loGSQL = New GSQL(gsConexion)

		Dim oGlobales As Globales
		oGlobales = Globales.GetInstance()

		Dim stringReader As System.IO.StringReader

		loParam = New SqlParameter
		loObjeto = New InstruccionGiroBD

		' The command comes from crearTransaccion. When it is Nothing, the connection is closed
		' before returning Nothing.
		Dim loCmdPerfil As SqlCommand = loGSQL.crearTransaccion(liRegs, lsError)
		If loCmdPerfil Is Nothing Then
			loGSQL.closeConnection()
			Return Nothing
		End If
		If isTipo.Trim.ToUpper.Equals("IDGIRO") Then

			loCmdPerfil.CommandType = CommandType.StoredProcedure
			loCmdPerfil.CommandText = "SP_GetInstruccionGiro"

			loParam = loCmdPerfil.Parameters.Add("@IdKatios", SqlDbType.VarChar)
			loParam.Value = gsIdKatios

			loParam = loCmdPerfil.Parameters.Add("@IdGiro", SqlDbType.VarChar)
			loParam.Value = sIdInstruccionGiro

			Dim dsResInstOp As New XmlDocument

			' The last argument is passed as False; the returned document's root holds one child
			' per result row.
			dsResInstOp = loGSQL.sql_SeleccionRegistrosXMLExplicit(loCmdPerfil, liRegs, lsError, False)

			If dsResInstOp.DocumentElement IsNot Nothing Then

				For Each nodo2 As XmlNode In dsResInstOp.DocumentElement.ChildNodes

					serializer = New Xml.Serialization.XmlSerializer(loObjeto.GetType)
					stringReader = New StringReader(nodo2.OuterXml)
					reader = New XmlTextReader(stringReader)

					loObjeto = serializer.Deserialize(reader)

				Next

				Return loObjeto
			Else
				Return Nothing
			End If

		Else

			loCmdPerfil.CommandType = CommandType.StoredProcedure
			loCmdPerfil.CommandText = "SP_GetInstruccionIdGiro"

			loParam = loCmdPerfil.Parameters.Add("@IdKatios", SqlDbType.VarChar)
			loParam.Value = gsIdKatios

			loParam = loCmdPerfil.Parameters.Add("@TipoEntidad", SqlDbType.VarChar)
			loParam.Value = isTipoEntidad

			loParam = loCmdPerfil.Parameters.Add("@IdEntidad", SqlDbType.VarChar)
			loParam.Value = isIdEntidad

			loParam = loCmdPerfil.Parameters.Add("@Proceso", SqlDbType.VarChar)
			loParam.Value = isProceso

			Dim dsResInstOp As New XmlDocument

			dsResInstOp = loGSQL.sql_SeleccionRegistrosXMLExplicit(loCmdPerfil, liRegs, lsError, False)

			If dsResInstOp.DocumentElement IsNot Nothing Then

				For Each nodo2 As XmlNode In dsResInstOp.DocumentElement.ChildNodes

					serializer = New Xml.Serialization.XmlSerializer(loObjeto.GetType)
					stringReader = New StringReader(nodo2.OuterXml)
					reader = New XmlTextReader(stringReader)

					loObjeto = serializer.Deserialize(reader)

				Next

				Return loObjeto
			Else
				Return Nothing
			End If

		End If

	End Function

	''' <summary>
	''' Follows the same pattern as the non-IDGIRO branch above, using SP_GetProyReintegro. It
	''' returns Nothing when the command or the XML root is missing.
	''' </summary>
	Public Function getProYReintegro(ByVal idReintegro As String) As ProyReintegro

		Dim loGSQL As GSQL
		Dim dsRes As New XmlDocument
		Dim dsResInst As New XmlDocument

		Dim liRegs As Long
		Dim lsError As String

		Dim loParam As SqlParameter
		Dim loObjeto As ProyReintegro
		Dim serializer As Xml.Serialization.XmlSerializer
		Dim reader As XmlTextReader
		Dim lsUrl, sdir As String

		loGSQL = New GSQL(gsConexion)

		Dim oGlobales As Globales
		oGlobales = Globales.GetInstance()

		Dim stringReader As System.IO.StringReader

		loParam = New SqlParameter
		loObjeto = New ProyReintegro

		Dim loCmdPerfil As SqlCommand = loGSQL.crearTransaccion(liRegs, lsError)
		If loCmdPerfil Is Nothing Then
			loGSQL.closeConnection()
			Return Nothing
		End If


		loCmdPerfil.CommandType = CommandType.StoredProcedure
		loCmdPerfil.CommandText = "SP_GetProyReintegro"

		loParam = loCmdPerfil.Parameters.Add("@IdKatios", SqlDbType.VarChar)
		loParam.Value = gsIdKatios

		loParam = loCmdPerfil.Parameters.Add("@IdReintegro", SqlDbType.Decimal)
		' The string is bound to a Decimal parameter, so idReintegro must be numeric text or the
		' conversion fails when the command runs.
		loParam.Value = idReintegro

		Dim dsResInstOp As New XmlDocument

		dsResInstOp = loGSQL.sql_SeleccionRegistrosXMLExplicit(loCmdPerfil, liRegs, lsError, False)

		If dsResInstOp.DocumentElement IsNot Nothing Then

			' As with the giro lookup, the last child wins, and a root without children yields a
			' new, empty ProyReintegro.
			For Each nodo2 As XmlNode In dsResInstOp.DocumentElement.ChildNodes

				serializer = New Xml.Serialization.XmlSerializer(loObjeto.GetType)
				stringReader = New StringReader(nodo2.OuterXml)
				reader = New XmlTextReader(stringReader)

				loObjeto = serializer.Deserialize(reader)

			Next

			Return loObjeto
		Else
			Return Nothing
		End If


	End Function

End Class
