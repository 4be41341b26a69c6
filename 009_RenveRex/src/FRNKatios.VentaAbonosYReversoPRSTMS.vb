Imports PrisaDex
Imports PrisaDex.Enumerables
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports wnvhtmltopdf
Imports System.Web
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Collections.Generic
Imports Modulos = PrisaDex.Enumerables.Modulos

Partial Public Class FRNKatios

#Region "VARIABLES PRIVADAS"

#End Region

#Region "VENTA"
    ''' <summary>
    ''' Permite cargar un desembolso
    ''' </summary>
    ''' <param name="sVentas">Documento XML de la ventana de desembolso</param>
    ''' <param name="oPV">Objeto tipo ProyVentas para generar la venta (PRESTAMO) en la base de datos</param>
    ''' <param name="lerror">Variable para retornar el número de error en la operación sin parámetros ByRef</param>
    ''' <remarks></remarks>
    Private Sub cargarPrestamo(sVentas As String, oPV As ProyVentas, ByRef lerror As Long, ByVal sXmlParametros As String)
        Dim lCuentas As New List(Of ProyVentasDetalle)()
        Dim xdCtivos As New Xml.XmlDocument
        Try
            Dim lfestivos As New List(Of Festivos)
            lfestivos = get_Festivos()
            Dim vo As New ProyVentas
            vo = oPV
            Dim xDoc As New Xml.XmlDocument
            xDoc.LoadXml(sVentas)
            Try
                Dim oFDR As New Fondeador
                oFDR = get_FondeadoreXDocumento(xDoc.SelectSingleNode("/VENTA/@TDocFondeador").InnerText & "-" & xDoc.SelectSingleNode("/VENTA/@NDocFondeador").InnerText)
                vo.TDocFondeador = oFDR.TipoDoc
                vo.NDocFondeador = oFDR.NoDoc
                vo.TDocF = gsTDocUsuarioActual
                vo.NDocF = gsUsuarioActual
                vo.FCreacion = CDate(Format(Now(), "yyyy/MM/dd"))
                vo.FProceso = Format(Now(), "yyyy/MM/dd")
                vo.NoOperaciones = 0
                vo.ValorFacial = 0
                vo.ValorNegociado = 0
                vo.Estado = ""
                vo.Anualidad = oFDR.Anualidad
                vo.Fhabiles = oFDR.Habiles
                vo.Fseguro = oFDR.ISeguros
                vo.F4xmilCont = oFDR.XMilContable
                vo.F4xmilNeg = oFDR.AplicaIva
                vo.PFR1 = oFDR.FReserva
                vo.PFR2 = oFDR.FReserva2
                vo.Proceso = 1
                'Se agrega fecha limite Descuento
                vo.FechaLimiteVTA = oFDR.FechaLimiteVTA
                vo.Tipo = "Venta"
                vo.CuentaFR = oFDR.CuentaFR
                vo.CuentaFR2 = oFDR.CuentaFR2

            Catch ex As Exception
                lerror = -1
                Exit Sub
            End Try

            If vo Is Nothing Then
                Exit Sub
            End If
            Dim xDoc2 As New Xml.XmlDocument
            Dim xmls As New Xml.Serialization.XmlSerializer(GetType(ProyVentas))
            Using ms As New IO.MemoryStream()
                xmls.Serialize(ms, vo)
                ms.Flush()
                ms.Seek(0, IO.SeekOrigin.Begin)
                xDoc2.Load(ms)
            End Using
            For Each ct As String In xDoc.SelectSingleNode("/VENTA/PRESTAMO/@Ctivo").InnerText.Split(New String() {vbCrLf}, StringSplitOptions.None)
                xdCtivos = New Xml.XmlDocument
                Dim lIDPrestamo As String = ""
                Try
                    Dim xp As String = "/RESPUESTA/Prstms/@IdPrestamo"

                    lIDPrestamo = get_PrestamoxPersona(gsIdKatios, "C-" & ct).SelectSingleNode(xp).InnerText
                Catch ex As Exception
                    lerror = -1
                    Exit Sub


                End Try
                xdCtivos = registrarDetalleProyecto(xDoc2.OuterXml, lIDPrestamo, "VENTA", "15", sXmlParametros, 0D)

                If (xdCtivos.DocumentElement.SelectSingleNode("ERROR") Is Nothing OrElse CDbl(xdCtivos.DocumentElement.SelectSingleNode("ERROR").InnerText) = 0) = False Then
                    lerror = -1
                    Exit Sub
                End If
            Next
            lerror = 0
        Catch ex As Exception
            lerror = -1
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Proceso de Ventas
    ''' </summary>
    ''' <param name="oProyVenta">Documento XML con la venta a crear</param>
    ''' <returns>Sale rta OK o ERROR</returns>
    ''' <remarks></remarks>
    Public Function procesarVenta(oProyVenta As ProyVentas) As Xml.XmlDocument
        Try
            oProyVenta = get_ProYVentasC(oProyVenta.Proyecto, 0, -1.0)
            Dim xElemento As New Xml.XmlDocument
            Dim xmls As New Xml.Serialization.XmlSerializer(GetType(ProyVentas))
            Using ms As New IO.MemoryStream()
                xmls.Serialize(ms, oProyVenta)
                ms.Flush()
                ms.Seek(0, IO.SeekOrigin.Begin)
                xElemento.Load(ms)
            End Using
            Dim xDoc As New Xml.XmlDocument
            xDoc = procesarProyecto(xElemento.OuterXml, oProyVenta.Tipo.ToUpper, Nothing)
            Return xDoc
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Genera la serialización de la tabla PROYECTO
    ''' </summary>
    ''' <param name="isProyecto">String con el XML de la tabla proyecto</param>
    ''' <returns>Entidad ProyVentas con la dat </returns>
    ''' <remarks></remarks>
    Public Function serializarProyecto(isProyecto As String) As ProyVentas
        Dim oProyVentas As New ProyVentas
        Dim xmlSerializer As New Xml.Serialization.XmlSerializer(oProyVentas.GetType)
        Dim reader As New IO.StringReader(isProyecto)
        Dim xmlTextReader = New Xml.XmlTextReader(reader)
        oProyVentas = DirectCast(xmlSerializer.Deserialize(xmlTextReader), ProyVentas)
        Return oProyVentas
    End Function
#End Region


#Region "Crud Perdidas"

    ''' <summary>
    ''' Actualizar Tabla PrstmsDetalle
    ''' </summary>
    ''' <param name="lDpTitulos"></param>
    ''' <param name="IdPrestamo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function actVentaDetalle(ByVal lDpTitulos As List(Of DPTitulos), ByVal IdPrestamo As String)
        Dim _driver As New GSQL(gsConexion)
        Dim sqlCmd As SqlClient.SqlCommand
        Dim sqlParam As New SqlParameter
        Dim lError As Long
        Dim sError As String
        sqlCmd = _driver.crearTransaccion(lError, sError)
        If sqlCmd Is Nothing Then
            _driver.closeConnection()
            Return Nothing
        End If
        For Each oDPt As DPTitulos In lDpTitulos
            lError = 0
            With sqlCmd
                .CommandType = CommandType.StoredProcedure
                .Parameters.Clear()
                .CommandText = "UPD_VentaDetalle"
                sqlParam = sqlCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                sqlParam.Value = gsIdKatios
                sqlParam = sqlCmd.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
                sqlParam.Value = IdPrestamo
                sqlParam = sqlCmd.Parameters.Add("@TipoDocumento", SqlDbType.VarChar)
                sqlParam.Value = oDPt.TDocumento
                sqlParam = sqlCmd.Parameters.Add("@FechaVencimiento", SqlDbType.DateTime)
                sqlParam.Value = oDPt.FVencimiento
                sqlParam = sqlCmd.Parameters.Add("@NoDocumento", SqlDbType.VarChar)
                sqlParam.Value = oDPt.NoCheque
                sqlParam = sqlCmd.Parameters.Add("@Banco", SqlDbType.VarChar)
                sqlParam.Value = oDPt.Banco
                sqlParam = sqlCmd.Parameters.Add("@CuentaBancaria", SqlDbType.VarChar)
                sqlParam.Value = oDPt.CuentaB
                sqlParam = sqlCmd.Parameters.Add("@Cuota", SqlDbType.Float)
                sqlParam.Value = oDPt.Cuota
                sqlParam = sqlCmd.Parameters.Add("@CodBanco", SqlDbType.Float)
                sqlParam.Value = oDPt.CodBanco
                sqlParam = sqlCmd.Parameters.Add("@CapitalAlVencimiento", SqlDbType.Float)
                sqlParam.Value = oDPt.CapitalVencimiento
                _driver.sql_EjecutaSPQuery(sqlCmd, lError, sError)
            End With
            If lError <> 0 Then
                Exit For
            End If
        Next
        Return terminarActualizacion(sqlCmd, _driver, lError, sError)
    End Function

    ''' <summary>
    ''' Actualizar Tabla Amortizacion Fija
    ''' </summary>
    ''' <param name="lDpTitulos"></param>
    ''' <param name="IdPrestamo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function updateAmort(ByVal lDpTitulos As List(Of DPTitulos), ByVal IdPrestamo As String) As Xml.XmlDocument
        Dim xdoc As New Xml.XmlDocument
        Dim sError As String
        Dim lError As Long
        Dim sqlCmd As SqlClient.SqlCommand
        Dim _driver As New GSQL(gsConexion)
        Dim sqlParam As New SqlParameter
        sqlCmd = _driver.crearTransaccion(lError, sError)
        If sqlCmd Is Nothing Then
            _driver.closeConnection()
            Return Nothing
        End If
        For Each oDpt As DPTitulos In lDpTitulos

            With sqlCmd
                .CommandType = CommandType.StoredProcedure
                .Parameters.Clear()
                .CommandText = "SP_ADDAMORTIZACIONDESEMBOLSO"
                sqlParam = sqlCmd.Parameters.Add("@IdKatios", SqlDbType.Char)
                sqlParam.Value = gsIdKatios
                sqlParam = sqlCmd.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
                sqlParam.Value = IdPrestamo
                sqlParam = sqlCmd.Parameters.Add("@TipoDocumento", SqlDbType.Char)
                sqlParam.Value = oDpt.TDocumento
                sqlParam = sqlCmd.Parameters.Add("@NoDocumento", SqlDbType.VarChar)
                sqlParam.Value = oDpt.NoCheque
                sqlParam = sqlCmd.Parameters.Add("@Banco", SqlDbType.VarChar)
                sqlParam.Value = oDpt.Banco
                sqlParam = sqlCmd.Parameters.Add("@CuentaBancaria", SqlDbType.VarChar)
                sqlParam.Value = oDpt.CuentaB
                sqlParam = sqlCmd.Parameters.Add("@Dias", SqlDbType.Int)
                sqlParam.Value = oDpt.DiasVenta
                sqlParam = sqlCmd.Parameters.Add("@ValorNegociacion", SqlDbType.Decimal)
                sqlParam.Value = 0
                sqlParam = sqlCmd.Parameters.Add("@ValorFondoR", SqlDbType.Decimal)
                sqlParam.Value = 0
                sqlParam = sqlCmd.Parameters.Add("@ValorCostos", SqlDbType.Decimal)
                sqlParam.Value = 0
                sqlParam = sqlCmd.Parameters.Add("@ValorIngreso", SqlDbType.Decimal)
                sqlParam.Value = 0
                sqlParam = sqlCmd.Parameters.Add("@Cuota", SqlDbType.Int)
                sqlParam.Value = oDpt.Cuota
                sqlParam = sqlCmd.Parameters.Add("@FechaVencimiento", SqlDbType.Date)
                sqlParam.Value = oDpt.FVencimiento
                sqlParam = sqlCmd.Parameters.Add("@CapitalAlVencimiento", SqlDbType.Decimal)
                sqlParam.Value = oDpt.CapitalVencimiento
                _driver.sql_EjecutaSPQuery(sqlCmd, lError, sError)
            End With
            If lError <> 0 Then
                Exit For
            End If
        Next
        Return terminarActualizacion(sqlCmd, _driver, lError, sError)
    End Function

    ''' <summary>
    ''' Commits and answers ERROR 0000 when lError is 0; otherwise rolls back and answers 10003.
    ''' The connection is closed either way.
    ''' </summary>
    Private Function terminarActualizacion(ByVal sqlCmd As SqlClient.SqlCommand, ByVal _driver As GSQL, ByVal lError As Long, ByVal sError As String) As Xml.XmlDocument
        Dim xDocRta As New Xml.XmlDocument
        If lError = 0 Then
            sqlCmd.Transaction.Commit()
            _driver.closeConnection()
            xDocRta.LoadXml("<RESPUESTA><ERROR>0000</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>")
            Return xDocRta
        Else
            sqlCmd.Transaction.Rollback()
            _driver.closeConnection()
            xDocRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            Return xDocRta
        End If
    End Function


#End Region
#Region "Diario"
    Public Function getDiarioRetoma(ByVal idCuenta As String, ByVal idProducto As String) As Xml.XmlDocument
        Dim BD As String = getEmpresaBDat()
        Dim oGSQL As New GSQL(BD)
        Dim lError As Long
        Dim sError As String
        Dim xDoc As New Xml.XmlDocument
        Dim Sql As String
        Sql = "SELECT * FROM ("
        Sql &= " SELECT DET.IDDetalle,CONVERT(VARCHAR(10),DIR.FechaEfectiva,10) AS FechaEfectiva,PER.NDoc,PER.Nombres,DET.Valor  FROM "
        Sql &= " DIARIO Dir"
        Sql &= " INNER JOIN DETALLE DET ON DIR.IdDiario=DET.IdDiario AND DIR.IdKatios=DET.IdKatios "
        Sql &= " INNER JOIN PERSONAS PER ON DET.NDOCT=PER.NDOC AND DET.TDocT=PER.TDoc WHERE DET.IDCUENTA='" & Replace(idCuenta, "'", "''") & "' AND DET.IDProducto='" & Replace(idProducto, "'", "''") & "' AND DET.IDKATIOS='" & gsIdKatios & "'"
        Sql &= " ) DRETOMA FOR XML AUTO, TYPE"
        xDoc = oGSQL.sql_SeleccionRegistrosXML(Sql, lError, sError)
        Return xDoc
    End Function
#End Region
#Region "Procesar Pago de Abonos"
    ''' <summary>
    ''' Procesar Pago de Abonos
    ''' </summary>
    ''' <param name="sTDocUsuarioActivo">Tipo de Documento de Quién Genera Abono</param>
    ''' <param name="sNDocUsuarioActivo">Número de Documento de Quién Genera el Abono</param>
    ''' <param name="sUrlStorage">Dirección Web del Servicio Storage</param>
    ''' <param name="xDoc">Documento XML con Abono</param>
    ''' <param name="sParametros">Parámetros Consulta 3100</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function procesarPagoAbonos(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String) As Xml.XmlDocument
        Dim oGlobales As Globales
        Dim xdRet As New Xml.XmlDocument
        Dim oGSQL As GSQL
        Dim sError As String
        Dim lError As Long
        Dim sqlCmd As SqlClient.SqlCommand
        Dim xDocResp As New Xml.XmlDocument
        oGSQL = New GSQL(gsConexion)
        oGlobales = Globales.GetInstance
        sqlCmd = oGSQL.crearTransaccion(lError, sError)
        If sqlCmd Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        Else
            'Ejecutar Consulta
            Try
                procesarPagoAbono(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sParametros, sqlCmd, lError, IUEmpresa, TDocIUEmpresa)
            Catch ex As Exception
                sqlCmd.Transaction.Rollback()
                oGSQL.closeConnection()
                Throw
            End Try
            If lError <> 0 Then
                'como no se pudo , no hace nada
                sqlCmd.Transaction.Rollback()
                oGSQL.closeConnection()
                Return oGlobales.ArmarRtaError("10003", lError & sError)
            Else
                sqlCmd.Transaction.Commit()
                oGSQL.closeConnection()
                Return oGlobales.ArmarRtaError("00000", lError & sError)
            End If
        End If
    End Function
    ''' <summary>
    ''' Permite realizar el pago de abonos
    ''' </summary>
    ''' <param name="xDoc">Documento XML del abono</param>
    ''' <returns>Respuesta exitosa o ERROR</returns>
    ''' <remarks></remarks>
    Public Function procesarPagoAbono(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String) As Xml.XmlDocument
        Dim idPrestamo As String
        Dim vlr As Decimal
        Dim FPG As Date
        Dim oglobales As Globales
        Dim sError As String
        Dim valor As String
        Dim xmlrta As New Xml.XmlDocument
        Dim xDocParams As New Xml.XmlDocument
        Dim xmlprstms As New Xml.XmlDocument
        Dim xmlRtaCont As New Xml.XmlDocument
        Dim xctrl As New Xml.XmlDocument
        Dim Antmp As String
        Dim xRta As New Xml.XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        oglobales = Globales.GetInstance()
        Dim sqlPrm As New SqlParameter
        xDocParams.LoadXml(sParametros)

        vlr = CDec(xDocParams.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText)
        FPG = CDate(xDocParams.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)
        Dim oObjPrestamo As PRSTSM
        oObjPrestamo = New PRSTSM(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, False, oCmdEjecutar, lError, True, "", "", "", Nothing)
        xmlprstms.LoadXml(valor)
        Dim xPago As New Xml.XmlDocument
        xPago.LoadXml(xmlprstms.DocumentElement.SelectSingleNode("TRX").OuterXml)
        xmlprstms.DocumentElement.AppendChild(xmlprstms.ImportNode(xDocParams.DocumentElement.SelectSingleNode("Pagos"), True))
        xmlprstms.DocumentElement.RemoveChild(xmlprstms.DocumentElement.SelectSingleNode("TRX"))
        xctrl = AplicarContabilidadTotal(xPago, "PAGO " & oObjPrestamo.Descripcion.TrimEnd,
                                         xmlprstms, oCmdEjecutar, lError, CDec(xDocParams.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText), oObjPrestamo.Descripcion.Trim, _
                                          0, String.Empty, String.Empty, "0", oObjPrestamo.IdPrestamo, oObjPrestamo.TDoc.Trim & "-" & oObjPrestamo.NDoc.Trim)
        If lError = 0 Then
            Return oglobales.ArmarRtaError("00000", lError & sError)
        Else
            Return oglobales.ArmarRtaError("10003", lError & sError)
        End If
    End Function
#End Region
#Region "Reverso PRSTMS"
    ''' <summary>
    ''' Procesar Reverso de PRSTMS
    ''' </summary>
    ''' <param name="sIdDiario">Id del Diario</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function procesarReversoPRSTMS(ByVal sIdDiario As String) As Xml.XmlDocument
        Dim oGlobales As Globales
        Dim oObjPrestamo As PRSTSM
        Dim sError As String
        Dim lError As Long
        Dim GSQL As GSQL
        Dim xmlRtaCont As New Xml.XmlDocument
        Dim sIDPrestamo As Object
        Dim sqlCmd As SqlClient.SqlCommand
        Dim xDocResp As New Xml.XmlDocument
        GSQL = New GSQL(gsConexion)
        oGlobales = Globales.GetInstance()
        sqlCmd = GSQL.crearTransaccion(lError, sError)
        If sqlCmd Is Nothing Then
            GSQL.closeConnection()
            Return Nothing
        End If
        Dim Sql As String = String.Empty
        sIDPrestamo = " SELECT DISTINCT IDPRESTAMO FROM PrstmsDetalle WHERE IDDiario='" & Replace(sIdDiario, "'", "''") & "' AND Idkatios='" & Me.Idkatios & "'"
        Sql = GSQL.sql_SeleccionValor(sIDPrestamo, sqlCmd, lError, sError)
        If Not Sql Is Nothing AndAlso Sql <> String.Empty Then
            oObjPrestamo = get_OPrestamo(Sql, sqlCmd, lError, "1")
            oObjPrestamo.procesarReverso(sIdDiario, gsConexion, sqlCmd, "", "", lError, sError)
        End If
        If Not lError = 0 Then
            sqlCmd.Transaction.Rollback()
            GSQL.closeConnection()
            Return oGlobales.ArmarRtaError("10003", lError & sError)
        Else
            sqlCmd.Transaction.Commit()
            GSQL.closeConnection()
            Return oGlobales.ArmarRtaError("00000", lError & sError)
        End If
    End Function

#End Region

    Public Function validarTRXPosteriores(ByVal sIDTRX As String, ByVal sIDDiario As String, ByVal sIDPrestamo As String) As Integer
        Dim sTrx As String
        Dim lError As Long
        Dim sError As String
        Dim slqCmd As Object
        Dim BD As String = getEmpresaBDat()
        Dim oGSQL As New GSQL(BD)
        sTrx = "'5006','5001','5002','5003','5004','5014'"
        If IsNumeric(sIDDiario) Then
            slqCmd = "SELECT count(P.IDKATIOS)  FROM Diario D " &
            " INNER JOIN  PRSTMSENC P ON P.IdProducto= D.Cuenta AND P.IdDiario=D.IdDiario WHERE P.IdTrx IN (" & sTrx & ")" &
                            " AND D.Cuenta='" & Replace(sIDPrestamo, "'", "''") & "' and D.IdTrx ='" & sIDTRX.Trim.Replace("'", "''") & "' and D.IdKatios ='" & Me.Idkatios & "' and D.IdDiario >'" & Replace(sIDDiario, "'", "''") & "'  and TIPOTRX <> 'RV' and Memo not like 'RV%' "
            Dim bRta As Integer = CInt(oGSQL.sql_SeleccionValor(slqCmd, lError, sError))
            If bRta = 0 Then
                slqCmd = "SELECT count(P.IDKATIOS)  FROM Diario D " &
                " INNER JOIN  PRSTMSENC P ON P.IdProducto= D.Cuenta AND P.IdDiario=D.IdDiario WHERE D.Cuenta='" & Replace(sIDPrestamo, "'", "''") & "' and D.IdTrx ='" & sIDTRX.Trim.Replace("'", "''") & "' and D.IdKatios ='" &
                  Me.Idkatios & "' and D.IdDiario ='" & Replace(sIDDiario, "'", "''") & "' AND D.Memo like 'RV%'"
                bRta = CInt(oGSQL.sql_SeleccionValor(slqCmd, lError, sError))
                If bRta = 0 Then
                    Return bRta
                Else
                    Return -100
                End If
            Else
                Return bRta
            End If

        Else
            Return 0
        End If
    End Function


End Class
