Imports System.Data.SqlClient
Imports PrisaDex
Imports ElraZo
Imports System.Xml
Imports System.Xml.XPath
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography


Partial Public Class FRNKatios


    Public Function traerMenuDinamicoSECOpcionesGeneral(isAplicacion As String, isPerfil As String) As System.Xml.XmlDocument

        Dim lngError As Long
        Dim lsError As String = ""
        Dim xRespuesta As System.Xml.XmlDocument = New XmlDocument
        Dim xResult As System.Xml.XmlDocument = New XmlDocument
        Dim cDatos As GSQL = New GSQL(gsConexion)
        Dim cmdCMD As System.Data.SqlClient.SqlCommand
        Dim prmParam As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter

        Dim gloVar As Globales = Globales.GetInstance

        cmdCMD = cDatos.crearComando(lngError, lsError)

        If (cmdCMD Is Nothing) Then

            cDatos.closeConnection()

            Return Nothing

        End If

        cmdCMD.CommandType = CommandType.StoredProcedure

        cmdCMD.CommandText = "SP_SECOpcionesMenuGeneral"

        prmParam = cmdCMD.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        prmParam.Value = gsIdKatios

        prmParam = cmdCMD.Parameters.Add("@IdAplicacion", SqlDbType.VarChar)
        prmParam.Value = isAplicacion

        prmParam = cmdCMD.Parameters.Add("@NomPerfil", SqlDbType.VarChar)
        prmParam.Value = isPerfil

        Dim xmlDoc As New XmlDocument
        xmlDoc = cDatos.sql_SeleccionRegistrosXMLExplicit(cmdCMD, lngError, lsError, False)

        If (lngError = 0) Then
            Return xmlDoc
        Else
            xRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR>" & _
                             "<DESCRIPCION>" & CStr(lngError) & lsError & "</DESCRIPCION></RESPUESTA>")
            Return xRespuesta

        End If

    End Function


    Public Function cargarPlantillaExportar(sIdProceso As String, sTipo As String, sValor As String) As System.Xml.XmlDocument

        Dim lngError As Long
        Dim lsError As String = ""
        Dim xRespuesta As System.Xml.XmlDocument = New XmlDocument
        Dim xResult As System.Xml.XmlDocument = New XmlDocument
        Dim cDatos As GSQL = New GSQL(gsConexion)
        Dim cmdCMD As System.Data.SqlClient.SqlCommand
        Dim prmParam As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter

        Dim gloVar As Globales = Globales.GetInstance

        cmdCMD = cDatos.crearComando(lngError, lsError)

        If (cmdCMD Is Nothing) Then

            cDatos.closeConnection()

            Return Nothing

        End If

        cmdCMD.CommandType = CommandType.StoredProcedure

        cmdCMD.CommandText = "SP_CargarPlantillasExportar"

        prmParam = cmdCMD.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        prmParam.Value = gsIdKatios

        prmParam = cmdCMD.Parameters.Add("@IdProceso", SqlDbType.VarChar)
        prmParam.Value = sIdProceso

        prmParam = cmdCMD.Parameters.Add("@Tipo", SqlDbType.VarChar)
        prmParam.Value = sTipo

        prmParam = cmdCMD.Parameters.Add("@Valor", SqlDbType.VarChar)
        prmParam.Value = sValor

        Dim xmlDoc As New XmlDocument
        xmlDoc = cDatos.sql_SeleccionRegistrosXMLExplicit(cmdCMD, lngError, lsError, False)

        If (lngError = 0) Then
            Return xmlDoc
        Else
            xRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR>" & _
                             "<DESCRIPCION>" & CStr(lngError) & lsError & "</DESCRIPCION></RESPUESTA>")
            Return xRespuesta

        End If

    End Function

    Public Function cargarPlantillaImportar(sIdProceso As String, sTipo As String, sValor As String) As System.Xml.XmlDocument

        Dim lngError As Long
        Dim lsError As String = ""
        Dim xRespuesta As System.Xml.XmlDocument = New XmlDocument
        Dim xResult As System.Xml.XmlDocument = New XmlDocument
        Dim cDatos As GSQL = New GSQL(gsConexion)
        Dim cmdCMD As System.Data.SqlClient.SqlCommand
        Dim prmParam As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter
        Dim gloVar As Globales = Globales.GetInstance

        cmdCMD = cDatos.crearComando(lngError, lsError)

        If (cmdCMD Is Nothing) Then

            cDatos.closeConnection()

            Return Nothing

        End If

        cmdCMD.CommandType = CommandType.StoredProcedure

        cmdCMD.CommandText = "SP_CargarPlantillasImportar"

        prmParam = cmdCMD.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        prmParam.Value = gsIdKatios

        prmParam = cmdCMD.Parameters.Add("@IdProceso", SqlDbType.VarChar)
        prmParam.Value = sIdProceso

        prmParam = cmdCMD.Parameters.Add("@Tipo", SqlDbType.VarChar)
        prmParam.Value = sTipo

        prmParam = cmdCMD.Parameters.Add("@Valor", SqlDbType.VarChar)
        prmParam.Value = sValor

        Dim xmlDoc As New XmlDocument
        xmlDoc = cDatos.sql_SeleccionRegistrosXMLExplicit(cmdCMD, lngError, lsError, False)

        If (lngError = 0) Then
            Return xmlDoc
        Else
            xRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR>" & _
                             "<DESCRIPCION>" & CStr(lngError) & lsError & "</DESCRIPCION></RESPUESTA>")
            Return xRespuesta

        End If

    End Function


    Public Function getDataVentas() As System.Xml.XmlDocument
        Dim lngError As Long
        Dim lsError As String = ""
        Dim xRespuesta As New XmlDocument
        Dim cDatos As New GSQL(gsConexion)
        Dim cmdCMD As System.Data.SqlClient.SqlCommand
        Dim xResult As XmlDocument
        Dim prmParam As New System.Data.SqlClient.SqlParameter

        cmdCMD = cDatos.crearTransaccion(lngError, lsError)
        If (cmdCMD Is Nothing) Then
            cDatos.closeConnection()
            Return Nothing
        End If
        cmdCMD.CommandType = CommandType.StoredProcedure
        cmdCMD.Parameters.Clear()
        cmdCMD.CommandText = "SP_HOMEVENTAS"

        prmParam = cmdCMD.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        prmParam.Value = gsIdKatios

        xResult = cDatos.sql_SeleccionRegistrosXMLExplicit(cmdCMD, lngError, lsError, False)

        If (lngError = 0) Then
            Return xResult
        Else
            xResult.LoadXml("<RESPUESTA><ERROR>10003</ERROR>" & _
                             "<DESCRIPCION>" & CStr(lngError) & lsError & "</DESCRIPCION></RESPUESTA>")
            Return xResult

        End If

    End Function
    Public Function insertTotales(oTotales As Totales) As System.Xml.XmlDocument
        Dim lngError As Long
        Dim lsError As String = ""
        Dim xRespuesta As New XmlDocument
        Dim xResult As New XmlDocument
        Dim cDatos As New GSQL(gsConexion)
        Dim gloVar As Globales = Globales.GetInstance
        Dim cmdCMD As System.Data.SqlClient.SqlCommand
        Dim prmParam As New System.Data.SqlClient.SqlParameter
        Dim lnError As String
        Dim lsMensaje As String
        cmdCMD = cDatos.crearTransaccion(lngError, lsError)
        If (cmdCMD Is Nothing) Then
            cDatos.closeConnection()
            Return Nothing
        End If
        cmdCMD.CommandType = CommandType.StoredProcedure

        cmdCMD.CommandText = "SP_ADDTotales"
        prmParam = cmdCMD.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        prmParam.Value = gsIdKatios
        prmParam = cmdCMD.Parameters.Add("@FECHA", SqlDbType.Date)
        prmParam.Value = oTotales.Fecha
        prmParam = cmdCMD.Parameters.Add("@TIPO", SqlDbType.VarChar)
        prmParam.Value = oTotales.Tipo
        prmParam = cmdCMD.Parameters.Add("@DESCRIPCION", SqlDbType.VarChar)
        prmParam.Value = oTotales.Descripcion
        prmParam = cmdCMD.Parameters.Add("@TOTAL", SqlDbType.Decimal)
        prmParam.Value = oTotales.Valor
        prmParam = cmdCMD.Parameters.Add("@CANTIDAD", SqlDbType.Decimal)
        prmParam.Value = oTotales.CANTIDAD
        lnError = CStr(cDatos.sql_EjecutarProcedimientoXTransaccion(cmdCMD, lngError, lsError))
        If (lngError = 0) Then
            cmdCMD.Transaction.Commit()
            cDatos.closeConnection()
            xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & _
                                "</RESPUESTA>")
        Else
            cmdCMD.Transaction.Rollback()
            cDatos.closeConnection()
            xRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR>" & _
                               "<DESCRIPCION>" & CStr(lngError) & lsError & "</DESCRIPCION></RESPUESTA>")
        End If
        Return xRespuesta
    End Function
    Public Function cargarProyectosNovedades(ByVal isIdKatios As String, sValorCombo As String, sTablero As String) As System.Xml.XmlDocument

        Dim lngError As Long
        Dim lsError As String = ""
        Dim xRespuesta As New XmlDocument
        Dim xResult As New XmlDocument
        Dim cDatos As New GSQL(gsConexion)
        Dim cmdCMD As System.Data.SqlClient.SqlCommand
        Dim gloVar As Globales = Globales.GetInstance
        Dim prmParam As New System.Data.SqlClient.SqlParameter
        Dim xRta As XmlDocument

        ''Paso 1 Crear Comando SQL'''''''''''''''''''''''''''''''''
        cmdCMD = cDatos.crearTransaccion(lngError, lsError)

        If (cmdCMD Is Nothing) Then
            cDatos.closeConnection()
            Return Nothing
        End If

        cmdCMD.CommandType = CommandType.StoredProcedure

        cmdCMD.CommandText = "SP_GETTABLEROCONTROLIMAGENES"
        prmParam = cmdCMD.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        prmParam.Value = gsIdKatios
        prmParam = cmdCMD.Parameters.Add("@Tablero", SqlDbType.VarChar)
        prmParam.Value = sTablero
        prmParam = cmdCMD.Parameters.Add("@ValorCombo", SqlDbType.VarChar)
        prmParam.Value = sValorCombo

        xRta = cDatos.sql_SeleccionRegistrosXMLExplicit(cmdCMD, lngError, lsError, True)
        If lngError = 0 Then
            cmdCMD.Transaction.Commit()
            cDatos.closeConnection()
            Return xRta
        Else
            cmdCMD.Transaction.Rollback()
            cDatos.closeConnection()
            xRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR>" &
                               "<DESCRIPCION>" & CStr(lngError) & lsError & "</DESCRIPCION></RESPUESTA>")
            Return xRespuesta
        End If

    End Function

    Public Function cargarProyectosNovedadesDetalle(sCtivo As String, sCodCtivo As String, sTablero As String) As System.Xml.XmlDocument

        Dim lngError As Long
        Dim lsError As String = ""
        Dim xRespuesta As New XmlDocument
        Dim xResult As New XmlDocument
        Dim cDatos As New GSQL(gsConexion)
        Dim cmdCMD As System.Data.SqlClient.SqlCommand
        Dim gloVar As Globales = Globales.GetInstance
        Dim prmParam As New System.Data.SqlClient.SqlParameter
        Dim xRta As XmlDocument

        ''Paso 1 Crear Comando SQL'''''''''''''''''''''''''''''''''
        cmdCMD = cDatos.crearTransaccion(lngError, lsError)

        If (cmdCMD Is Nothing) Then
            cDatos.closeConnection()
            Return Nothing
        End If

        cmdCMD.CommandType = CommandType.StoredProcedure

        cmdCMD.CommandText = "SP_GETTABLEROCONTROLIMAGENESDET"
        prmParam = cmdCMD.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        prmParam.Value = gsIdKatios
        prmParam = cmdCMD.Parameters.Add("@Tablero", SqlDbType.VarChar)
        prmParam.Value = sTablero
        prmParam = cmdCMD.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        prmParam.Value = sCodCtivo
        prmParam = cmdCMD.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        prmParam.Value = sCtivo

        xRta = cDatos.sql_SeleccionRegistrosXMLExplicit(cmdCMD, lngError, lsError, True)
        If lngError = 0 Then
            cmdCMD.Transaction.Commit()
            cDatos.closeConnection()
            Return xRta
        Else
            cmdCMD.Transaction.Rollback()
            cDatos.closeConnection()
            xRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR>" &
                               "<DESCRIPCION>" & CStr(lngError) & lsError & "</DESCRIPCION></RESPUESTA>")
            Return xRespuesta
        End If

    End Function


    Public Function getLogProcesosAuto() As System.Xml.XmlDocument

        Dim lngError As Long
        Dim glovar As Globales = Globales.GetInstance
        Try
            Dim cDatos As New GSQL(gsConexion)
            Dim lsError As String = ""
            Dim lsSQLSelect As String
            Dim xmlResultado As New System.Xml.XmlDocument

            lsSQLSelect = "SELECT ISNULL(IDKATIOS, '') AS IDKATIOS, FECHA, ISNULL(DESCRIPCION, '') AS DESCRIPCION, ISNULL(DATOS,'0') AS DATOS FROM LogProcesosAuto " +
                          "where Fecha ='" & Now.Date.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' and IdKatios ='" & Replace(gsIdKatios, "'", "''") & "' FOR xml auto, type"

            xmlResultado = cDatos.sql_SeleccionRegistrosXML(lsSQLSelect, lngError, lsError)

            If lngError = 0 Then

                Return xmlResultado
            Else

                Return glovar.ArmarRtaError("10003", lsError)

            End If
        Catch ex As Exception
            Return glovar.ArmarRtaError("10003", ex.Message)
        End Try


    End Function

    Public Function getDatosTableroControl(sCodigo As String, xParametros As XmlDocument) As System.Xml.XmlDocument
        Dim lngError As Long
        Dim glovar As Globales = Globales.GetInstance
        Try

            Dim cDatos As New GSQL(gsConexion)
            Dim lsError As String = ""
            Dim lsSQLSelect As String
            Dim xmlResultado As New System.Xml.XmlDocument
            Dim nAno As Integer = Now.Date.Year
            Dim nMes As Integer = Now.Date.Month

            Try
                If xParametros.SelectSingleNode("/RESPUESTA/MES") IsNot Nothing AndAlso IsNumeric(xParametros.SelectSingleNode("/RESPUESTA/MES").InnerText) Then
                    nMes = CInt(xParametros.SelectSingleNode("/RESPUESTA/MES").InnerText)
                End If
                If xParametros.SelectSingleNode("/RESPUESTA/ANO") IsNot Nothing Then
                    nAno = CInt(xParametros.SelectSingleNode("/RESPUESTA/ANO").InnerText)
                End If
            Catch ex As Exception

            End Try


            Select Case sCodigo

                Case "TOTAL"

                    lsSQLSelect = "SELECT DISTINCT DAY(FECHA)  AS DIA, IdKatios, TOTAL, DESCRIPCION FROM Totales WHERE IdKatios ='" & Replace(gsIdKatios, "'", "''") & "' AND MONTH(FECHA) =" & nMes & " AND YEAR(FECHA) =" & nAno & " FOR XML AUTO, TYPE"
                    xmlResultado = cDatos.sql_SeleccionRegistrosXML(lsSQLSelect, lngError, lsError)


                Case "TOTALCONSO"

                    lsSQLSelect = "SELECT DISTINCT DAY(FECHA)  AS DIA, SUM(TOTAL) AS TOTAL FROM Totales WHERE IdKatios ='" & Replace(gsIdKatios, "'", "''") & "' AND MONTH(FECHA) =" & nMes & " AND YEAR(FECHA)=" & nAno & " GROUP BY  DAY(FECHA)  FOR XML AUTO, TYPE "
                    xmlResultado = cDatos.sql_SeleccionRegistrosXML(lsSQLSelect, lngError, lsError)


                Case "VENTAPROC"

                    lsSQLSelect = "SELECT SUM(ValorNegociacion) AS TOTAL, F.Nombre  FROM VentaXFondo VXF INNER JOIN Fondeador F ON VXF.NDocF = F.NDoc WHERE VXF.IdKatios  ='" & Replace(gsIdKatios, "'", "''") & "' AND MONTH(vxf.Fcompra) =" & nMes & " AND YEAR(vxf.Fcompra)=" & nAno & " GROUP BY VXF.NDocF, F.Nombre  FOR XML AUTO, TYPE"
                    xmlResultado = cDatos.sql_SeleccionRegistrosXML(lsSQLSelect, lngError, lsError)

                Case "VENTANOPROC"

                    lsSQLSelect = "SELECT SUM(PVD.VNegociadoV ) AS TOTAL, F.Nombre FROM ProyVentasDetalle PVD INNER JOIN Fondeador F ON PVD.NDocF = F.NDoc  WHERE IdPrestamo NOT IN(SELECT IdPrestamo FROM VentaXFondo) AND PVD.IdKatios  ='" & Replace(gsIdKatios, "'", "''") & "' GROUP BY NDocF, F.Nombre  FOR XML AUTO, TYPE"
                    xmlResultado = cDatos.sql_SeleccionRegistrosXML(lsSQLSelect, lngError, lsError)


                Case "COMPRAPROC"

                    lsSQLSelect = "SELECT SUM(ValorCompra) AS TOTAL, F.Nombre  FROM CompraXFondo CXF INNER JOIN Fondeador F ON F.NDoc = CXF.NDocF WHERE CXF.IdKatios ='" & Replace(gsIdKatios, "'", "''") & "' and MONTH(CXF.Fcompra) =" & nMes & " AND YEAR(CXF.Fcompra)=" & nAno & " GROUP BY NDocF, F.Nombre FOR XML AUTO, TYPE"
                    xmlResultado = cDatos.sql_SeleccionRegistrosXML(lsSQLSelect, lngError, lsError)


                Case "COMPRANOPROC"
                    lsSQLSelect = "SELECT SUM(PXC.ValorCompra) AS TOTAL, F.Nombre  FROM ProyCompraDetalle PXC INNER JOIN ProyCompra PC ON PC.Ctivo = PXC.Ctivo AND PC.CodCtivo = PXC.CodCtivo  INNER JOIN Fondeador F ON F.NDoc = PC.NDocF WHERE PXC.IdPrestamo  NOT IN(SELECT IdPrestamo FROM CompraXFondo) AND PC.IdKatios ='" & Replace(gsIdKatios, "'", "''") & "' GROUP BY PC.NDocF, F.Nombre FOR XML AUTO, TYPE"
                    xmlResultado = cDatos.sql_SeleccionRegistrosXML(lsSQLSelect, lngError, lsError)

                Case "AJVEN"

                    lsSQLSelect = "SELECT DAY(FECHA) AS DIA, SUM(VActual - VAnterior) AS VALOR FROM AjusteVenta WHERE MONTH(FECHA)=" & nMes & " AND YEAR(FECHA) =" & nAno & " AND IdKatios ='" & Replace(gsIdKatios, "'", "''") & "' GROUP BY DAY(FECHA) ORDER BY DAY(FECHA) FOR XML AUTO, TYPE"
                    xmlResultado = cDatos.sql_SeleccionRegistrosXML(lsSQLSelect, lngError, lsError)

                Case "VENXCOM"

                    lsSQLSelect = "SELECT SUM(ValorNegociacion) AS VALOR, DAY(FCompra) AS DIA, 'VENTA' AS DESCRIPCION FROM VentaXFondo WHERE MONTH(FCompra)=" & nMes & " AND YEAR(FCompra)=" & nAno & " AND IdKatios ='" & Replace(gsIdKatios, "'", "''") & "' GROUP BY DAY(FCompra) UNION ALL SELECT SUM(ValorCompra) AS VALOR, DAY(FCompra) AS DIA, 'COMPRA' AS DESCRIPCION FROM CompraXFondo  WHERE MONTH(FCompra)=" & nMes & " AND YEAR(FCompra)=" & nAno & " AND IdKatios ='" & Replace(gsIdKatios, "'", "''") & "' GROUP BY DAY(FCompra) ORDER BY DAY(FCompra) FOR XML AUTO, TYPE"
                    xmlResultado = cDatos.sql_SeleccionRegistrosXML(lsSQLSelect, lngError, lsError)

                Case Else
                    Return glovar.ArmarRtaError("10003", "El codigo en la base de datos esta errado")

            End Select

            If lngError = 0 Then

                Return xmlResultado
            Else

                Return glovar.ArmarRtaError("10003", lsError)

            End If

        Catch ex As Exception
            Return glovar.ArmarRtaError("10003", ex.Message)
        End Try
    End Function

    Public Function getVentaxFondoXSubEstado(sSubEstado As String, fInicial As Date, fFinal As Date, estado As String) As System.Xml.XmlDocument

        Dim lngError As Long
        Dim glovar As Globales = Globales.GetInstance
        Try
            Dim cDatos As New GSQL(gsConexion)
            Dim lsError As String = ""
            Dim lsSQLSelect As String
            Dim xmlResultado As New System.Xml.XmlDocument

            lsSQLSelect = "select ISNULL(P.Ctivo,0) AS Ctivo, ISNULL(V.FUPago, '') AS FUPago, ISNULL(V.ValorCompra, V.ValorNegociacion) AS ValorCompra,ISNULL(V.ValorNegociacion,0)   AS ValorNegociacion "
            lsSQLSelect += "from VentaXFondo v WITH(NOLOCK) inner join Prstms p WITH(NOLOCK) on p.IdPrestamo = v.IdPrestamo "
            lsSQLSelect += "where v.Estado like '%" & Replace(estado, "'", "''") & "%' and "
            If sSubEstado.ToUpper() <> "NULL" Then
                lsSQLSelect += "v.SubEstado like '%" & Replace(sSubEstado, "'", "''") & "%' AND"
            End If
            If estado.ToUpper() = "TERMINADO" Then
                lsSQLSelect += " V.FUPago between '" & fInicial.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' and '" & fFinal.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND"
            End If
            lsSQLSelect += "  V.IdKatios ='" & Replace(gsIdKatios, "'", "''") & "'   ORDER BY V.FUPago DESC for xml raw,type "

            xmlResultado = cDatos.sql_SeleccionRegistrosXML(lsSQLSelect, lngError, lsError)

            If lngError = 0 Then

                Return xmlResultado


            ElseIf lngError = 1 Then


                xmlResultado.LoadXml("<RESPUESTA><ERROR>1003</ERROR>" & _
                                     "<DESCRIPCION>NO SE ENCONTRARON REGISTROS</DESCRIPCION></RESPUESTA>")

                Return xmlResultado

            Else
                Return glovar.ArmarRtaError("10003", lsError)

            End If
        Catch ex As Exception
            Return glovar.ArmarRtaError("10003", ex.Message)
        End Try

    End Function

    Public Function getProyVentas(isIdKatios As String, Optional sQery As String = "") As System.Xml.XmlDocument
        Dim lngError As Long = 0
        Dim cDatos As GSQL
        Dim lsError As String = String.Empty
        Dim lsSQLSelect As String = String.Empty
        Dim xmlResultado As New System.Xml.XmlDocument
        Dim lsEmpresaBDat As String
        gsIdKatios = isIdKatios

        lsEmpresaBDat = getEmpresaBDat()
        cDatos = New GSQL(lsEmpresaBDat)
        If sQery = "" Then
            lsSQLSelect = " SELECT   * from proyventas with(nolock) "
            lsSQLSelect += " where IdKatios='" & Replace(isIdKatios, "'", "''") & "' " & "ORDER BY FCreacion,FProceso for xml raw,type "

            xmlResultado = cDatos.sql_SeleccionRegistrosXML(lsSQLSelect, lngError, lsError)
        Else
            xmlResultado = cDatos.sql_SeleccionRegistrosXML(sQery, lngError, lsError)
        End If

        Return xmlResultado


    End Function

    Public Function updateVentas(lsSQL As String) As String
        Dim lngError As Long
        Dim cDatos As New GSQL(gsConexion)
        Dim lsError As String = ""
        Dim xmlParamSalida As New System.Xml.XmlDocument
        Dim glovar As Globales = Globales.GetInstance


        If Not cDatos.SQL_EjecutaSentencia(lsSQL, lngError, lsError) Then
            Return lsError
        End If
        Return "Exito"
    End Function

    Public Function get_ExportarProceso(sIdProceso As String, sNomPerfil As String)

        Dim lngError As Long
        Dim glovar As Globales = Globales.GetInstance
        Try
            Dim cDatos As New GSQL(gsConexion)
            Dim lsError As String = ""
            Dim lsSQLSelect As String
            Dim xmlResultado As New System.Xml.XmlDocument

            lsSQLSelect = " SELECT ISNULL(expT.IDKATIOS, '') AS IDKATIOS, ISNULL(expT.IDProceso, '') AS IDProceso,ISNULL(expT.NOMBREREPORTE, '') AS NOMBREREPORTE  " & _
                                   " ,ISNULL(expT.CODPLANTILLA, '') AS CODPLANTILLA, ISNULL(expT.xmlAtributos, '<RESPUESTA/>') AS XMLATRIBUTO FROM ExportarProceso expT WITH(NOLOCK)" &
                                   " INNER JOIN SECProcesosExpXPerfil spep WITH(NOLOCK) ON expT.IdKatios = spep.IdKatios AND expT.IdProceso = spep.IdProceso AND spep.NomPerfil = '" & Replace(sNomPerfil, "'", "''") & "'" &
                                   " AND expT.ID = spep.IdExportar WHERE expT.IDKATIOS ='" & Replace(gsIdKatios, "'", "''") & "' AND expT.IDProceso ='" & Replace(sIdProceso, "'", "''") & "' FOR xml auto, type"

            xmlResultado = cDatos.sql_SeleccionRegistrosXML(lsSQLSelect, lngError, lsError)

            If lngError = 0 Then

                Return xmlResultado
            Else

                Return glovar.ArmarRtaError("-1", lsError)

            End If
        Catch ex As Exception
            Return glovar.ArmarRtaError("-1", ex.Message)
        End Try


    End Function

End Class
