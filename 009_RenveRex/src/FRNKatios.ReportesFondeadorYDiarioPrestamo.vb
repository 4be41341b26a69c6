Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Xml.XPath
Imports System.Data.SqlClient
Imports PrisaDex
Imports System.Security.Cryptography


Partial Public Class FRNKatios


#Region "REPORTES A FONDEADOR"


    Public Function getConceptosReportePRSTMSFondeador(ByVal dDateI As DateTime, ByVal dDateF As DateTime, ByVal sConcepto As String, ByVal sIDPrestamo As String) As XmlDocument
        Dim xmlDOC As New XmlDocument
        Dim oRTA As New XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim oRS As XmlDocument
        Dim miCommand As SqlCommand
        Dim parameter As SqlParameter
        Dim nError As Int64
        Dim sError As String
        Dim sVALT As String = ""
        Dim gbl As Globales = Globales.GetInstance()

        parameter = New SqlParameter

        miCommand = oSQL.crearTransaccion(nError, sError)

        miCommand.Parameters.Clear()
        miCommand.CommandType = CommandType.StoredProcedure
        miCommand.CommandText = "SP_GETREPORTEPRSTMSFONDEADOR"
        parameter = miCommand.Parameters.Add("@FECHAI", SqlDbType.Date)
        parameter.Value = dDateI

        parameter = miCommand.Parameters.Add("@FECHAF", SqlDbType.Date)
        parameter.Value = dDateF

        parameter = miCommand.Parameters.Add("@CONCEPTO", SqlDbType.VarChar) 'SE PONE EL TIPO
        parameter.Value = sConcepto


        parameter = miCommand.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        parameter.Value = gsIdKatios

        oRS = oSQL.sql_SeleccionRegistrosXMLExplicit(miCommand, nError, sError)
        If nError <> 0 Then
            oRS.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & nError & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")

        End If

        Return oRS
    End Function

#End Region

    ''' <summary>
    ''' Retorna el XML de la Interface usada en: ContabilidadNIIF
    ''' </summary>
    ''' <param name="sFecha"> Fecha para realizar la consulta</param>
    ''' <param name="ctivoPrestamo">ctivoPrestamo</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_Interface(sFecha As DateTime, ctivoPrestamo As String) As XmlDocument
        Dim oRS As New XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim parameter As New SqlParameter
        Dim nError As Int64
        Dim sError As String
        Dim miCommand As SqlCommand = oSQL.crearComando(nError, sError)
        If miCommand Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If
        miCommand.CommandType = CommandType.StoredProcedure
        miCommand.CommandText = "SP_GetInterface"
        parameter = miCommand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        parameter.Value = Idkatios
        parameter = miCommand.Parameters.Add("@FechaDesembolso", SqlDbType.DateTime)
        parameter.Value = sFecha

        parameter = miCommand.Parameters.Add("@CtivoPrestamo", SqlDbType.VarChar)
        parameter.Value = ctivoPrestamo

        oRS = oSQL.sql_SeleccionRegistrosXMLExplicit(miCommand, nError, sError)
        If nError <> 0 Then
            oRS.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        Else
            oRS.LoadXml(oRS.DocumentElement.OuterXml)
        End If
        Return oRS
    End Function


    Public Function getCapXDoc(ByVal sAtributo As String, ByVal sIDPrestamo As String)
        Dim nError As Int64
        Dim sError As String
        Dim sSQL As String
        Dim xmlDOC As New XmlDocument
        Dim xmlDOCRTA As XmlDocument
        Dim oSQL As New GSQL(Me.gsConexion)

        sError = String.Empty
        If sAtributo = "" Then
            sSQL = "select * from CAPTURASXDOC WHERE IDKATIOS='" & gsIdKatios & "' and IdPrestamo='" & Replace(sIDPrestamo, "'", "''") & "' FOR XML AUTO,TYPE"
        Else
            sSQL = "select * from CAPTURASXDOC WHERE IDKATIOS='" & gsIdKatios & "' AND ATRIBUTO='" & Replace(sAtributo, "'", "''") & "' and IdPrestamo='" & Replace(sIDPrestamo, "'", "''") & "' FOR XML AUTO,TYPE"

        End If

        xmlDOCRTA = oSQL.sql_SeleccionRegistrosXMLTrx(sSQL, nError, sError)


        Return xmlDOCRTA

    End Function

    Public Function insertUpdateCapXDoc(ByVal oCAPTDoc As CapturasDocumento)
        Dim nError As Int64
        Dim sError As String
        Dim sSQL As String
        Dim xmlDOC As New XmlDocument
        Dim xmlDOCRTA As New XmlDocument
        Dim oSQL As New GSQL(Me.gsConexion)
        Dim gbl As Globales = Globales.GetInstance()

        sSQL = " select ATRIBUTO FROM CAPTURASXDOC WHERE IDKATIOS='" & Me.Idkatios & "' AND ATRIBUTO='" & Replace(oCAPTDoc.ATRIBUTO, "'", "''") & "' and IdPrestamo='" & Replace(oCAPTDoc.IdPrestamo, "'", "''") & "' "
        oSQL.sql_SeleccionValor(sSQL, nError, sError)
        If nError = 1 Then
            sSQL = "insert into CAPTURASXDOC(IDKATIOS, ATRIBUTO, VALOR, IdPrestamo) values( "
            sSQL = sSQL & "'" & Me.Idkatios & "', "
            sSQL = sSQL & "'" & Replace(oCAPTDoc.ATRIBUTO, "'", "''") & "', "
            sSQL = sSQL & "'" & Replace(oCAPTDoc.VALOR, "'", "''") & "', "
            sSQL = sSQL & "'" & Replace(oCAPTDoc.IdPrestamo, "'", "''") & "')"

            If oSQL.SQL_EjecutaSentencia(sSQL, nError, sError) = True Then
                xmlDOCRTA.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Return xmlDOCRTA
            Else
                Return gbl.ArmarRtaError("10003", nError & sError)
            End If

        ElseIf nError = 0 Then

            sSQL = "UPDATE CAPTURASXDOC SET "
            sSQL = sSQL & " VALOR='" & Replace(oCAPTDoc.VALOR, "'", "''") & "' WHERE IDKATIOS='" & Me.Idkatios & "' AND ATRIBUTO='" & Replace(oCAPTDoc.ATRIBUTO, "'", "''") & "' and IdPrestamo='" & Replace(oCAPTDoc.IdPrestamo, "'", "''") & "' "

            If oSQL.SQL_EjecutaSentencia(sSQL, nError, sError) = True Then
                xmlDOCRTA.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Return xmlDOCRTA
            Else
                Return gbl.ArmarRtaError("10003", nError & sError)
            End If
        Else
            Return gbl.ArmarRtaError("10003", nError & sError)
        End If


    End Function

    Public Function getPendFecha() As XmlDocument
        Dim nError As Int64
        Dim sError As String
        Dim sSQL As String
        Dim ERR As String
        Dim oRS As XmlDocument
        Dim sEmpresaBDat As String = getEmpresaBDat()
        Dim oSQL As New GSQL(sEmpresaBDat)

        ERR = ""
        sSQL = "SELECT P.Ctivo Credito, PER.Nombres Titular, C.Ctivo ComprobanteE, TERCERO.NOMBRECORTO Tercero, D.FechaDia FechaDesembolso,FORMAT( C.Valor,'#,###') Valor,d.IdDiario, p.IdPrestamo FROM Diario D WITH(NOLOCK) " & _
                " INNER JOIN ContaENC C WITH(NOLOCK) ON C.IDKATIOS=D.IDKATIOS AND  C.IdDiario=D.IdDiario AND (C.IdTrx='0087' OR C.IdTrx='0081') " & _
                "INNER JOIN ContaDetalle CD WITH(NOLOCK) ON CD.IdKatios= C.IdKatios AND CD.IdEncabezado= C.IdEncabezado AND CD.IdDiario= C.IdDiario AND CD.Valor< 0 " & _
                "INNER JOIN PRSTMS P  WITH(NOLOCK) ON C.IDKATIOS=P.IDKATIOS AND C.IDPRODUCTO =P.IDPRESTAMO " & _
                " INNER JOIN PERSONAS PER WITH(NOLOCK) ON PER.IdKatios=P.IdKatios AND PER.TDoc=P.TDoc  AND PER.NDoc= P.NDoc" & _
          " LEFT JOIN Personas TERCERO WITH(NOLOCK) ON TERCERO.IdKatios=D.IdKatios AND CD.TDocT=TERCERO.TDoc AND CD.NDocT=TERCERO.NDoc " & _
                "WHERE D.IdTrx='0602'  and D.FECHAPAGO IS NULL for xml raw('CREDITO')"


        Return oSQL.sql_SeleccionRegistrosXMLExplicit(sSQL, nError, ERR)


    End Function

    Public Function actualizarFechaDesembolso(sParametros As String) As XmlDocument
        Dim nError As Int64
        Dim sError As String
        Dim sSQL As String, sFecha As String, sIDDiario As String, sIdPrestamo As String, sUSRA As String
        Dim oRTA As New XmlDocument
        Dim oXML As New XmlDocument
        Dim sEmpresaBDat As String = getEmpresaBDat()
        Dim oSQL As New GSQL(sEmpresaBDat)

        sError = ""
        oXML.LoadXml(sParametros)

        If Not oXML.SelectSingleNode("PARAMETROS/IDPRESTAMO") Is Nothing Then
            sIdPrestamo = oXML.SelectSingleNode("PARAMETROS/IDPRESTAMO").InnerText
        End If
        If Not oXML.SelectSingleNode("PARAMETROS/IDDIARIO") Is Nothing Then
            sIDDiario = oXML.SelectSingleNode("PARAMETROS/IDDIARIO").InnerText
        End If
        If Not oXML.SelectSingleNode("PARAMETROS/UACTIVO") Is Nothing Then
            sUSRA = oXML.SelectSingleNode("PARAMETROS/UACTIVO").InnerText
        End If

        If Not oXML.SelectSingleNode("PARAMETROS/FECHA") Is Nothing Then
            sFecha = oXML.SelectSingleNode("PARAMETROS/FECHA").InnerText
        End If

        sSQL = "UPDATE DIARIO SET " & _
                "FECHAPAGO='" & Replace(sFecha, "'", "''") & "'" & _
            " WHERE IDKATIOS='" & Me.Idkatios & "' AND IDDIARIO='" & Replace(sIDDiario, "'", "''") & "'"

        If oSQL.SQL_EjecutaSentencia(sSQL, nError, sError) = True Then
            crearTransaccionDiario("0098", 0, sUSRA, "Actualizacion Fecha Desembolso", sIdPrestamo, "", sFecha, Nothing, "P", sIDDiario, "0", "", (sUSRA & "-").Split("-"c)(0), (sUSRA & "-").Split("-"c)(1))

            oRTA.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oRTA.LoadXml("<RESPUESTA><ERROR>" & nError & "</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oRTA
    End Function

    Public Function simular(sPrestamo As String, sCuota As String, sTRX As String) As XmlDocument

        Try
            Dim oPrestamo As PRSTSM
            Dim _xmlDOC As New XmlDocument
            Dim _xmlTRX As New XmlDocument
            _xmlDOC.LoadXml(sPrestamo)
            _xmlTRX.LoadXml(sTRX)
            oPrestamo = New PRSTSM(gsIdKatios, "", "", "", _xmlDOC.OuterXml, False)
            Return oPrestamo.simular(Me, sCuota, _xmlTRX)

        Catch ex As Exception
            Return Globales.GetInstance().ArmarRtaError("10003", ex.Message)

        End Try

    End Function

    Public Function getMovimientosActuales(ByVal sIDPrestamo As String, Optional ByVal sException As String = "0") As XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim nError As Int64
        Dim sError As String
        Dim miCommand As SqlCommand = oSQL.crearComando(nError, sError)
        Dim parameter As New SqlParameter
        Dim xmlDOCRTA As New XmlDocument

        If miCommand Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If
        miCommand.CommandType = CommandType.StoredProcedure
        miCommand.CommandText = "SP_GETMOVACTUALES"
        parameter = miCommand.Parameters.Add("IDKATIOS", SqlDbType.VarChar)
        parameter.Value = gsIdKatios

        parameter = miCommand.Parameters.Add("IDPRESTAMO", SqlDbType.VarChar)
        parameter.Value = sIDPrestamo

        parameter = miCommand.Parameters.Add("EXCEPTION", SqlDbType.VarChar)
        parameter.Value = sException

        Dim _xmlRta As New XmlDocument

        xmlDOCRTA = oSQL.sql_SeleccionRegistrosXMLExplicit(miCommand, nError, sError)

        If nError <> 0 Then
            xmlDOCRTA = New XmlDocument
            xmlDOCRTA.LoadXml("<RESPUESTA><ERROR>" & nError & "</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
            Return xmlDOCRTA
        Else
            Return xmlDOCRTA
        End If

    End Function

    Public Function prestamo_getDiarioPagoAnterioresxFecha(ByVal dFechaInicio As Date, ByVal dFechaFin As Date) As XmlDocument
        Dim miComando As SqlCommand
        Dim oRTA As XmlDocument
        Dim nError As Int64
        Dim sError As String
        Dim miSQL As New GSQL(gsConexion)
        Dim sSqlCmd As String
        Dim gbl As Globales = Globales.GetInstance()
        Try

            sSqlCmd = "SELECT DISTINCT Diario.Cuenta as IdPrestamo,Diario.IdDiario, CUOTA FROM Prstms PR WITH(NOLOCK) INNER JOIN PRSTMSENC PE WITH(NOLOCK) ON PR.IdKatios=PE.Idkatios AND PR.IdPrestamo=PE.IdProducto INNER JOIN Diario Diario WITH(NOLOCK) ON PR.IdKatios=Diario.IdKatios AND PE.IdDiario =Diario.IdDiario AND Diario.APLPagoAnterior=1 WHERE Diario.IdKatios='" & gsIdKatios.Trim & "' AND Diario.FechaDia BETWEEN '" & dFechaInicio.ToString("s") & "' AND '" & dFechaFin.ToString("s") & "' ORDER BY Diario.Cuenta DESC FOR XML AUTO, type"
            oRTA = miSQL.sql_SeleccionRegistrosXML(sSqlCmd, nError, sError)
            miSQL.closeConnection()
            If nError <> 0 Then
                Return gbl.ArmarRtaError("10003", sError)
            End If
        Catch ex As Exception
            Return gbl.ArmarRtaError("10003", ex.Message)
        End Try
        Return oRTA
    End Function

    Public Function prestamo_getCreditosPagoAnterioresxFecha(ByVal dFechaInicio As Date, ByVal dFechaFin As Date) As XmlDocument
        Dim miComando As SqlCommand
        Dim oRTA As XmlDocument
        Dim nError As Int64
        Dim sError As String
        Dim miSQL As New GSQL(gsConexion)
        Dim sSqlCmd As String
        Dim gbl As Globales = Globales.GetInstance()
        Try
            sSqlCmd = "SELECT DISTINCT Diario.Cuenta as IdPrestamo FROM Prstms PR WITH(NOLOCK) INNER JOIN Diario Diario WITH(NOLOCK) ON PR.IdKatios=Diario.IdKatios AND Diario.APLPagoAnterior=1 LEFT JOIN PRSTMSENC PE WITH(NOLOCK) ON PR.IdKatios=PE.Idkatios AND PR.IdPrestamo=PE.IdProducto and diario.IdDiario=pe.IdDiario WHERE Diario.IdKatios='" & gsIdKatios.Trim & "' AND Diario.FechaDia BETWEEN '" & dFechaInicio.ToString("yyyy/MM/dd") & "' AND '" & dFechaFin.ToString("yyyy/MM/dd") & "' AND PR.IDESTADO='ACTIVO'  ORDER BY Diario.Cuenta DESC FOR XML AUTO, type"
            oRTA = miSQL.sql_SeleccionRegistrosXML(sSqlCmd, nError, sError)
            miSQL.closeConnection()
            If nError <> 0 Then
                Return gbl.ArmarRtaError("10003", sError)
            End If
        Catch ex As Exception
            Return gbl.ArmarRtaError("10003", ex.Message)
        End Try
        Return oRTA
    End Function


    Public Function prestamo_getPagosComoAjuste(ByVal sIDPrestamo As String) As XmlDocument
        Dim miComando As SqlCommand
        Dim oRTA, oRs, oTRXS As XmlDocument
        Dim nError As Int64
        Dim sError As String
        Dim miSQL As New GSQL(gsConexion)
        Dim sSqlCmd As String
        oTRXS = New XmlDocument
        Dim gbl As Globales = Globales.GetInstance()
        Try

            sSqlCmd = " SELECT 'AJUSTE' AS TIPO, D.IdDiario AS DIARIO, convert(date,D.FechaEfectiva) AS FECHA, D.Valor AS Valor " & _
          " FROM Diario D " & _
           " INNER JOIN PRSTMSENC PE ON D.IDDIARIO = PE.IdDiario AND D.IdKatios = PE.Idkatios " & _
          " AND PE.IdTrx ='5016' " & _
           " WHERE D.Cuenta = '" & Replace(sIDPrestamo, "'", "''") & "' AND D.IdKatios = '" & gsIdKatios & "' " & _
            " FOR XML RAW('TRX'), TYPE   "
            oRs = miSQL.sql_SeleccionRegistrosXMLExplicit(sSqlCmd, nError, sError)
            miSQL.closeConnection()
            If nError <> 0 Then
                Return gbl.ArmarRtaError("10003", sError)
            End If
        Catch ex As Exception
            Return gbl.ArmarRtaError("10003", ex.Message)
        End Try
        oTRXS.LoadXml(oRs.OuterXml.Replace("<RESPUESTA>", "<TRXS>").Replace("</RESPUESTA>", "</TRXS>").Replace("<RESPUESTA/>", ""))
        Return oTRXS
    End Function

    Public Function prestamo_getPagosEnDiario(ByVal sIDPrestamo As String) As XmlDocument
        Dim miComando As SqlCommand
        Dim oRTA, oRs, oTRXS As XmlDocument
        Dim nError As Int64
        Dim sError As String
        Dim miSQL As New GSQL(gsConexion)
        Dim sSqlCmd As String
        oTRXS = New XmlDocument
        Dim gbl As Globales = Globales.GetInstance()
        Try

            sSqlCmd = " SELECT 'PAGO' AS TIPO, convert(date, D3.FechaEfectiva) AS FECHA, D3.Valor AS Valor, case when D3.Dato2 = 'PAGOCLIENTE' THEN 'ANTICIPADO' ELSE D3.Dato2 END AS REFERENCIA, D3.Dato1  AS COMPROBANTE, 0 AS HONORARIOS, D3.FechaEfectiva AS FECHAAPL  " & _
                " FROM DIARIO D3  " & _
                " INNER JOIN PRSTMS P ON P.IdPrestamo = D3.Cuenta AND P.IdKatios = D3.IdKatios   " & _
                " LEFT JOIN RecibosCaja RC WITH(NOLOCK) ON RC.IdKatios = p.IdKatios AND RC.comprobante=D3.Dato1 AND RC.kasociada=REPLACE(P.KAsociada,'USC','CEXP') AND RC.tipoPago=D3.Dato2  " & _
                " WHERE d3.IDDIARIO in( select d2.IDDIARIO from Diario d2 where d2.IdDiario in( SELECT distinct (D1.iddiario)" & _
                "      FROM DIARIO D1 INNER JOIN PRSTMSENC PE " & _
                "   ON PE.IdDiario = D1.IdDiario AND PE.Idkatios = D1.IdKatios " & _
                "   WHERE D1.Cuenta ='" & Replace(sIDPrestamo, "'", "''") & "' AND PE.REFERENCIA<>'APLSALDOS' AND PE.IdTrx IN ('5001', '5002', '5003', '5014', '5015')))  " & _
                " AND D3.TIPOTRX<> 'RV' AND D3.MEMO NOT LIKE 'RV%' AND D3.IDKATIOS='" & Idkatios & "'  " & _
                " AND (SELECT COUNT(E2.IdDiario) FROM PRSTMSENC E2 WITH(NOLOCK) WHERE E2.IdDiario = D3.IdDiario AND E2.Idkatios = D3.IdKatios  AND E2.IdTrx = '5008' ) = 0 " & _
                " FOR XML RAW('TRX'), TYPE   "
            oRs = miSQL.sql_SeleccionRegistrosXMLExplicit(sSqlCmd, nError, sError)
            miSQL.closeConnection()
            If nError <> 0 Then
                Return gbl.ArmarRtaError("10003", sError)
            End If
        Catch ex As Exception
            Return gbl.ArmarRtaError("10003", ex.Message)
        End Try
        oTRXS.LoadXml(oRs.OuterXml.Replace("<RESPUESTA>", "<TRXS>").Replace("</RESPUESTA>", "</TRXS>").Replace("<RESPUESTA/>", ""))
        Return oTRXS
    End Function

    Public Function prestamo_getSubEstados(ByVal sIDPrestamo As String) As XmlDocument
        Dim miComando As SqlCommand
        Dim oRTA, oRs, oTRXS As XmlDocument
        Dim nError As Int64
        Dim sError As String
        Dim miSQL As New GSQL(gsConexion)
        Dim sSqlCmd As String
        oTRXS = New XmlDocument
        Dim gbl As Globales = Globales.GetInstance()
        Try

            sSqlCmd = " SELECT 'ADMIN' AS TIPO, convert(date,D.FECHAEFECTIVA) AS FECHA, 0 AS Valor, PD.Estado  AS REFERENCIA, 0 AS COMPROBANTE, 0 AS HONORARIOS, D.FechaEfectiva AS FECHAAPL  " & _
                " FROM Diario D WITH(NOLOCK) INNER JOIN PRSTMSENC PE WITH(NOLOCK) ON PE.IdDiario = D.IdDiario AND PE.Idkatios = D.IdKatios AND PE.IdTrx ='5020' " & _
                " INNER JOIN PrstmsDetalle PD WITH(NOLOCK) ON PD.IdDiario = D.IdDiario AND PD.IdEncabezado = PE.IdEncabezado AND PD.Idkatios = D.IdKatios  " & _
                " AND  NombreCuenta ='SubEstado' " & _
                " WHERE PD.IdPrestamo ='" & Replace(sIDPrestamo, "'", "''") & "' AND D.TIPOTRX<> 'RV' AND D.MEMO NOT LIKE 'RV%' " & _
                " and D.IdKatios ='" & Idkatios & "' " & _
                " FOR XML RAW('TRX'), TYPE   "
            oRs = miSQL.sql_SeleccionRegistrosXMLExplicit(sSqlCmd, nError, sError)
            miSQL.closeConnection()
            If nError <> 0 Then
                Return gbl.ArmarRtaError("10003", sError)
            End If
        Catch ex As Exception
            Return gbl.ArmarRtaError("10003", ex.Message)
        End Try
        oTRXS.LoadXml(oRs.OuterXml.Replace("<RESPUESTA>", "<TRXS>").Replace("</RESPUESTA>", "</TRXS>").Replace("<RESPUESTA/>", ""))
        Return oTRXS
    End Function

    Public Function prestamo_getGirosEnDiario(ByVal sIDPrestamo As String) As XmlDocument
        Dim miComando As SqlCommand
        Dim oRTA, oRs, oTRXS As XmlDocument
        Dim nError As Int64
        Dim sError As String
        Dim miSQL As New GSQL(gsConexion)
        Dim sSqlCmd As String
        oTRXS = New XmlDocument
        Dim gbl As Globales = Globales.GetInstance()
        Try

            sSqlCmd = " SELECT 'GIRO' AS TIPO, convert(date,D.FechaEfectiva) AS FECHA, " &
                    " CASE  WHEN FechaInicial > FechaEfectiva  THEN 1  ELSE 0  END AS CANTICIPADA, " &
                    " D.Valor AS Valor,  PE.REFERENCIA AS REFERENCIA, 'REINTEGRO' AS SUBTIPO, D.Dato1  AS CONSECUTIVO" &
                    " FROM DIARIO D " &
                    " INNER JOIN PRSTMSENC PE ON PE.IdDiario = D.IdDiario AND PE.Idkatios = D.IdKatios  " &
                    " INNER JOIN Prstms P ON P.IdPrestamo = PE.IdProducto AND PE.Idkatios = P.IdKatios  " &
                    " WHERE D.Cuenta ='" & Replace(sIDPrestamo, "'", "''") & "' AND D.IdKatios = '" & gsIdKatios & "' AND PE.IdTrx IN ('5004') FOR XML RAW('TRX'), TYPE "
            oRs = miSQL.sql_SeleccionRegistrosXMLExplicit(sSqlCmd, nError, sError)
            miSQL.closeConnection()
            If nError <> 0 Then
                Return gbl.ArmarRtaError("10003", sError)
            End If
        Catch ex As Exception
            Return gbl.ArmarRtaError("10003", ex.Message)
        End Try
        oTRXS.LoadXml(oRs.OuterXml.Replace("<RESPUESTA>", "<TRXS>").Replace("</RESPUESTA>", "</TRXS>"))
        Return oTRXS
    End Function

End Class
