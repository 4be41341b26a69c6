#Region "Imports"

Imports PrisaDex
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Math
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic
Imports System.Data
Imports ElraZo
Imports System.Data.SqlClient

#End Region

Partial Public Class FRNKatios

#Region "Definiciones"

#End Region


    Public Function validacionProYventa(ByVal idPrestamo As String, ByVal sProcesos As String, ByVal sCtivo As String) As String
        Dim sSql, rta As String
        Dim gsConexionCFG As String
        gsConexionCFG = getEmpresaBDat()
        Dim oGsql As New GSQL(gsConexionCFG)
        sSql = ""
        If sCtivo = "" Then
            sSql += " SELECT SUM(VALOR) AS VALOR FROM ("
            sSql += " SELECT COUNT(PYV.CTivo) AS VALOR FROM ProyVentasDetalle PVD WITH(NOLOCK)"
            sSql += " INNER JOIN ProyVentas PYV WITH(NOLOCK) ON PVD.IdKatios=PYV.IdKatios AND PVD.Proyecto=PYV.Proyecto  "
            sSql += " INNER JOIN TProcesos TPR WITH(NOLOCK) ON PYV.IdKatios=TPR.IDKatios AND PYV.Proyecto=TPR.Ctivo AND TPR.IDProceso='VENTA' "
            sSql += " WHERE PVD.IDKatios='" & gsIdKatios
            sSql += "' AND PVD.IdPrestamo='" & Replace(idPrestamo, "'", "''") & "' AND PYV.Tipo='Venta' AND TPR.EstadoGeneral='PROCESO' ) s"
        Else
            sSql += " SELECT SUM(VALOR) AS VALOR FROM ("
            sSql += " SELECT COUNT(PYV.CTivo) AS VALOR FROM ProyVentasDetalle PVD WITH(NOLOCK)"
            sSql += " INNER JOIN ProyVentas PYV WITH(NOLOCK) ON PVD.IdKatios=PYV.IdKatios AND PVD.Proyecto=PYV.Proyecto  "
            sSql += " INNER JOIN TProcesos TPR WITH(NOLOCK) ON PYV.IdKatios=TPR.IDKatios AND PYV.Proyecto=TPR.Ctivo AND TPR.IDProceso='VENTA' "
            sSql += " WHERE PVD.IDKatios='" & gsIdKatios
            sSql += "' AND PVD.IdPrestamo='" & Replace(idPrestamo, "'", "''") & "' AND PVD.Proyecto<>'" & Replace(sCtivo, "'", "''") & "' AND PYV.Tipo='Venta' AND  TPR.EstadoGeneral='PROCESO') s  "
        End If

        rta = oGsql.sql_SeleccionValor(sSql, 0, "")

        Return rta
    End Function

    Public Function get_TprocesosxPrestamo(ByVal idprestamo As String, Optional ByVal sIDProceso As String = "") As XmlDocument
        Dim oGSQL As GSQL
        Dim Obtener As String
        Dim xRta As XmlDocument = New XmlDocument
        Dim numerror As Long

        Dim descerror As String
        Dim gsConexionCFG As String
        gsConexionCFG = getEmpresaBDat()
        oGSQL = New GSQL(gsConexionCFG)
        If sIDProceso = "" Then
            Obtener = "select * from TProcesos with(nolock)  where Ctivo = '" & Replace(idprestamo, "'", "''") & "' "
            Obtener = Obtener & "FOR XML AUTO, TYPE"
        Else
            Obtener = "select * from TProcesos with(nolock)  where Ctivo = '" & Replace(idprestamo, "'", "''") & "' and IDProceso='" & Replace(sIDProceso, "'", "''") & "' "
            Obtener = Obtener & "FOR XML AUTO, TYPE"
        End If

        xRta = oGSQL.sql_SeleccionRegistrosXML(Obtener, numerror, descerror)

        Return xRta
    End Function
    Public Function get_ValidarTienePrstms(ByVal idSol As String) As String
        Dim vlngError As Long
        Dim vstrDescError As String
        Dim oGSQL As GSQL
        Dim strSql As String
        Dim Gsconexioncfg As String
        Dim idPre As Integer

        Gsconexioncfg = getEmpresaBDat()
        oGSQL = New GSQL(Gsconexioncfg)
        Dim rta = String.Empty


        If (IsNumeric(idSol)) Then
            idPre = CInt(idSol)
        End If
        strSql = "select top 1 IdPrestamo from Prstms where Solicitud = '" & idPre & "' AND IDKATIOS='" & Idkatios & "' order by idprestamo desc"
        rta = oGSQL.sql_SeleccionValor(strSql, vlngError, vstrDescError)

        Return rta
    End Function
    Public Function getFondeadorPorValor(ByVal sNDoc As String, ByVal sTDoc As String, ByVal isColumna As String) As String
        Dim vlngError As Long
        Dim vstrDescError As String
        Dim oGSQL As GSQL
        Dim strSql As String
        Dim Gsconexioncfg As String

        Gsconexioncfg = getEmpresaBDat()
        oGSQL = New GSQL(Gsconexioncfg)
        Dim rta = String.Empty

        strSql = " select [" & Replace(isColumna, "]", "]]") & "]  from Fondeador  where NDoc ='" & Replace(sNDoc, "'", "''") & "' and TDoc ='" & Replace(sTDoc, "'", "''") & "' and IdKatios ='" & gsIdKatios & "' "
        rta = oGSQL.sql_SeleccionValor(strSql, vlngError, vstrDescError)
        Return rta


    End Function

    Public Function updateVentaDetalle(ByVal sAdicionales As String) As XmlDocument
        Dim numerror As Long
        Dim descerror As String
        Dim oGSQL As GSQL
        Dim sqlOBTENER As String
        Dim rta As XmlDocument = New XmlDocument
        Dim Gsconexioncfg As String

        Gsconexioncfg = getEmpresaBDat()
        oGSQL = New GSQL(Gsconexioncfg)
        Dim listAdicio As String
        Dim rtaError As XmlDocument = New XmlDocument
        rtaError.LoadXml("<RESPUESTA>Error</RESPUESTA>")

        sqlOBTENER = "select * from VentaDetalle  with(nolock) "
        sqlOBTENER += "FOR XML AUTO, TYPE"
        rta = oGSQL.sql_SeleccionRegistrosXML(sqlOBTENER, numerror, descerror)
        If numerror = 0 Then

            If (sAdicionales <> "") Then
                listAdicio = "/RESPUESTA/VentaDetalle[" & sAdicionales & "]"
            Else
                listAdicio = "/RESPUESTA/VentaDetalle"
            End If
            Dim selection As XmlNodeList
            Dim FechaVencimiento As Date = "2017/05/31"


            Dim FechaVencimiento2 As Date
            Dim iNode As System.Xml.XmlNode
            selection = rta.SelectNodes(listAdicio)
            Dim IdPrestamo As String
            Dim Cuota As String
            Dim capVencimiento As Double
            Dim dias As Double
            For Each iNode In selection

                If iNode.Attributes("FechaVencimiento") IsNot Nothing Then
                    If IsDate(iNode.Attributes("FechaVencimiento").InnerText) Then
                        FechaVencimiento2 = iNode.Attributes("FechaVencimiento").InnerText


                        If (FechaVencimiento2 > FechaVencimiento) Or (iNode.Attributes("TipoF").InnerText.ToUpper = "P") Then

                            IdPrestamo = iNode.Attributes("IdPrestamo").InnerText
                            Cuota = iNode.Attributes("Cuota").InnerText
                            capVencimiento = iNode.Attributes("CapitalAlVencimiento").InnerText
                            dias = iNode.Attributes("Dias").InnerText
                            Dim valorNegociar As Double = 0
                            Dim rta_2 As XmlDocument = New XmlDocument
                            Dim plazo, ValorCuotaCorriente As Integer
                            Try

                                Dim sql_2 As String = "select Interes, Plazo, ValorCuotaCorriente  from Prstms with(nolock) where IdPrestamo = '" & IdPrestamo & "' FOR XML AUTO, type "
                                rta_2 = oGSQL.sql_SeleccionRegistrosXML(sql_2, numerror, descerror)
                                If numerror <> 0 Then
                                    Return rtaError
                                End If

                                valorNegociar = rta_2.SelectSingleNode("/RESPUESTA/Prstms/@Interes").InnerText
                                plazo = rta_2.SelectSingleNode("/RESPUESTA/Prstms/@Plazo").InnerText
                                ValorCuotaCorriente = rta_2.SelectSingleNode("/RESPUESTA/Prstms/@ValorCuotaCorriente").InnerText

                                Dim totalNegociacion As Decimal = 0
                                totalNegociacion = Round(Financial.PV(valorNegociar / 100, plazo - Cuota + 1, 0, Round(ValorCuotaCorriente, 0), DueDate.EndOfPeriod) * -1, 0)

                                sql_2 = "UPDATE VentaDetalle SET " & _
                                                              "TipoF='P', " & _
                                                              "ValorNegociacion='" & totalNegociacion & "' " & _
                                                              "where  " & _
                                                              "IdPrestamo = '" & IdPrestamo & "' AND " & _
                                                              "Cuota='" & Cuota & "' "
                                If Not oGSQL.SQL_EjecutaSentencia(sql_2, numerror, descerror) Then
                                    Return rtaError
                                End If
                            Catch ex As Exception
                                Return rtaError
                            End Try



                        End If
                    End If
                End If
            Next

            If numerror = 0 Then
                Dim rta2 As New XmlDocument
                rta2.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Return rta2
            Else
                Dim rta2 As New XmlDocument
                rta2.LoadXml("<RESPUESTA><ERROR>1003</ERROR></RESPUESTA>")
                Return rta2
            End If
        Else
            Return rta
        End If
    End Function
    Public Function updateDesembolsoAmort(ByVal IdPrestamo As String) As XmlDocument
        Dim sObtRta As String
        Dim xRes As XmlDocument = New XmlDocument
        Dim xCuotas As XmlDocument = New XmlDocument
        Dim oCmd As SqlCommand
        Dim oGSQL As GSQL = New GSQL(gsConexion)
        Dim oParam As SqlParameter = New SqlParameter
        Dim numerror As Long
        Dim descerror, sInfoNota As String

        oCmd = oGSQL.crearTransaccion(numerror, descerror)
        If oCmd Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If
        '---------------------------------------------------------------------------
        'Se obtienen los datos del objeto prstms para la construccion de KT_DESEMBOLSO
        '---------------------------------------------------------------------------
        Dim oPrestamo As PRSTSM = get_OPrestamo(IdPrestamo, oCmd, numerror, "1")
        sInfoNota = getInfoNotas(oPrestamo)
        '- - - - - - - - - - - -  -- - - -  - - - - - -- - -
        'Se inserta las cuotas
        '- - - - - - - - - - - -  -- - - -  - - - - - -- - -
        Dim oCuotas As XmlDocument = New XmlDocument
        Dim sCuotas As String = getInfoNotas(oPrestamo)
        Try
        oCuotas.LoadXml(sCuotas)

        Dim nodoCuota As XmlNode
        For Each nodoCuota In oCuotas.SelectNodes("/RESPUESTA/Cuota")
            oCmd.CommandType = CommandType.StoredProcedure
            oCmd.Parameters.Clear()
            oCmd.CommandText = "SP_ADDAMORTIZACIONDESEMBOLSO"
            oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.Char)
            oParam.Value = gsIdKatios
            oParam = oCmd.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
            oParam.Value = oPrestamo.IdPrestamo
            oParam = oCmd.Parameters.Add("@TipoDocumento", SqlDbType.Char)
            oParam.Value = nodoCuota.SelectSingleNode("TDOc").InnerText
            oParam = oCmd.Parameters.Add("@NoDocumento", SqlDbType.VarChar)
            oParam.Value = nodoCuota.SelectSingleNode("NoDoc").InnerText
            oParam = oCmd.Parameters.Add("@Banco", SqlDbType.VarChar)
            oParam.Value = nodoCuota.SelectSingleNode("BANCO").InnerText
            oParam = oCmd.Parameters.Add("@CuentaBancaria", SqlDbType.VarChar)
            oParam.Value = nodoCuota.SelectSingleNode("ctaBanc").InnerText
            oParam = oCmd.Parameters.Add("@Dias", SqlDbType.Int)
            oParam.Value = nodoCuota.SelectSingleNode("dias").InnerText
            oParam = oCmd.Parameters.Add("@ValorNegociacion", SqlDbType.Decimal)
            oParam.Value = 0
            oParam = oCmd.Parameters.Add("@ValorFondoR", SqlDbType.Decimal)
            oParam.Value = 0
            oParam = oCmd.Parameters.Add("@ValorCostos", SqlDbType.Decimal)
            oParam.Value = 0
            oParam = oCmd.Parameters.Add("@ValorIngreso", SqlDbType.Decimal)
            oParam.Value = 0

            oParam = oCmd.Parameters.Add("@Cuota", SqlDbType.Int)

            If Not nodoCuota.SelectSingleNode("Cuota") Is Nothing Then
                oParam.Value = CInt(nodoCuota.SelectSingleNode("Cuota").InnerText)
            Else
                oParam.Value = CInt(nodoCuota.SelectSingleNode("cuotaCorriente").InnerText)
            End If

            oParam = oCmd.Parameters.Add("@FechaVencimiento", SqlDbType.[Date])
            oParam.Value = nodoCuota.SelectSingleNode("fechaVencimiento").InnerText
            oParam = oCmd.Parameters.Add("@CapitalAlVencimiento", SqlDbType.Decimal)
            oParam.Value = nodoCuota.SelectSingleNode("capitalVenc").InnerText
            oGSQL.sql_EjecutaSPQuery(oCmd, numerror, descerror)
            If numerror <> 0 Then
                Exit For
            End If
        Next
        Catch ex As Exception
            numerror = -1
            descerror = System.Security.SecurityElement.Escape(ex.Message)
        End Try


        If numerror = 0 Then
            oCmd.Transaction.Commit()
            oGSQL.closeConnection()
            xRes.LoadXml("<RESPUESTA><ERROR>0000</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>")
            Return xRes
        Else
            oCmd.Transaction.Rollback()
            oGSQL.closeConnection()
            xRes.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & numerror & descerror & "</DESCRIPCION></RESPUESTA>")
            Return xRes
        End If

    End Function
    Public Function serializarClase(ByVal isProyecto As String, ByVal sIdProceso As String) As Object

        Select Case sIdProceso.ToUpper
            Case "CapturasDocumento"
                Dim docs As New CapturasDocumento
                Dim serializer As New XmlSerializer(docs.GetType())
                Dim reader = New StringReader(isProyecto)
                Dim xmlReader As XmlTextReader = New XmlTextReader(reader)
                docs = DirectCast(serializer.Deserialize(xmlReader), CapturasDocumento)
                Return docs
            Case "CAPTURASDOCUMENTO"
                Dim docs As New CapturasDocumento
                Dim serializer As New XmlSerializer(docs.GetType())
                Dim reader = New StringReader(isProyecto)
                Dim xmlReader As XmlTextReader = New XmlTextReader(reader)
                docs = DirectCast(serializer.Deserialize(xmlReader), CapturasDocumento)
                Return docs
            Case "PRSTMSCC"
                Dim PrstmsCC As New PrstmsCC
                Dim serializer As New XmlSerializer(PrstmsCC.GetType())
                Dim reader = New StringReader(isProyecto)
                Dim xmlReader As XmlTextReader = New XmlTextReader(reader)
                PrstmsCC = DirectCast(serializer.Deserialize(xmlReader), PrstmsCC)
                Return PrstmsCC
            Case "PRSTMSLIQUIDACION"
                Dim PrstmsLiquidacion As New PrstmsLiquidacion
                Dim serializer As New XmlSerializer(PrstmsLiquidacion.GetType())
                Dim reader = New StringReader(isProyecto)
                Dim xmlReader As XmlTextReader = New XmlTextReader(reader)
                PrstmsLiquidacion = DirectCast(serializer.Deserialize(xmlReader), PrstmsLiquidacion)
                Return PrstmsLiquidacion

            Case Else

        End Select

    End Function
    ''' <summary>
    ''' Deserializar proyecto.
    ''' </summary>
    ''' <param name="ioProyecto">Objeto proyecto a deserializar.</param>
    ''' <param name="sTipoProyecto">Tipo de proyecto a deserializar.</param>
    ''' <returns>XMLDocument</returns>
    ''' <remarks></remarks>
    Public Function deserializarProyecto(ByVal ioProyecto As PrisaDex.Proyecto, ByVal sTipoProyecto As String) As XmlDocument
        Select Case sTipoProyecto.ToUpper
            Case "VENTA"
                Dim xmlDePro As New Xml.XmlDocument
                Dim serial As New XmlSerializer(GetType(ProyVentas))
                Using memStream As New MemoryStream()
                    serial.Serialize(memStream, ioProyecto)
                    memStream.Flush()
                    memStream.Seek(0, SeekOrigin.Begin)
                    xmlDePro.Load(memStream)
                End Using
                Return xmlDePro
            Case "CUSTODIO"
                Dim xmlDePro As New Xml.XmlDocument
                Dim serial As New XmlSerializer(GetType(ProyCustodio))
                Using memStream As New MemoryStream()
                    serial.Serialize(memStream, ioProyecto)
                    memStream.Flush()
                    memStream.Seek(0, SeekOrigin.Begin)
                    xmlDePro.Load(memStream)
                End Using
                Return xmlDePro
            Case "ENDOSO"
                Dim xmlDePro As New Xml.XmlDocument
                Dim serial As New XmlSerializer(GetType(ProyEndoso))
                Using memStream As New MemoryStream()
                    serial.Serialize(memStream, ioProyecto)
                    memStream.Flush()
                    memStream.Seek(0, SeekOrigin.Begin)
                    xmlDePro.Load(memStream)
                End Using
                Return xmlDePro
            Case "PAGO"
                Dim xmlDePro As New Xml.XmlDocument
                Dim serial As New XmlSerializer(GetType(ProyPagos))
                Using memStream As New MemoryStream()
                    serial.Serialize(memStream, ioProyecto)
                    memStream.Flush()
                    memStream.Seek(0, SeekOrigin.Begin)
                    xmlDePro.Load(memStream)
                End Using
                Return xmlDePro
            Case "COMPRA"
                Dim xmlDePro As New Xml.XmlDocument
                Dim serial As New XmlSerializer(GetType(ProyCompra))
                Using memStream As New MemoryStream()
                    serial.Serialize(memStream, ioProyecto)
                    memStream.Flush()
                    memStream.Seek(0, SeekOrigin.Begin)
                    xmlDePro.Load(memStream)
                End Using
                Return xmlDePro
            Case "NOVEDAD"
                Dim xmlDePro As New Xml.XmlDocument
                Dim serial As New XmlSerializer(GetType(ProyNovedadV2))
                Using memStream As New MemoryStream()
                    serial.Serialize(memStream, ioProyecto)
                    memStream.Flush()
                    memStream.Seek(0, SeekOrigin.Begin)
                    xmlDePro.Load(memStream)
                End Using
                Return xmlDePro
            Case "REVENTA"
                Dim xmlDePro As New Xml.XmlDocument
                Dim serial As New XmlSerializer(GetType(ProyVentas))
                Using memStream As New MemoryStream()
                    serial.Serialize(memStream, ioProyecto)
                    memStream.Flush()
                    memStream.Seek(0, SeekOrigin.Begin)
                    xmlDePro.Load(memStream)
                End Using
                Return xmlDePro
            Case "PAGOF"
                Dim xmlDePro As New Xml.XmlDocument
                Dim serial As New XmlSerializer(GetType(ProyPagosF))
                Using memStream As New MemoryStream()
                    serial.Serialize(memStream, ioProyecto)
                    memStream.Flush()
                    memStream.Seek(0, SeekOrigin.Begin)
                    xmlDePro.Load(memStream)
                End Using
                Return xmlDePro
        End Select
        Return Nothing
    End Function

    Public Function getDatosKatiosAsociados(ByVal sKAsociada As String) As XmlDocument
        Dim sObtRta As String
        Dim xRta As XmlDocument = New XmlDocument
        Dim oCmd As SqlCommand
        Dim oGSQL As GSQL = New GSQL(gsConexion)
        Dim oParam As SqlParameter = New SqlParameter
        Dim numerror As Long
        Dim descerror As String
        oCmd = oGSQL.crearComando(numerror, descerror)
        If oCmd Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If

        Dim gns As Globales
        oCmd.CommandType = CommandType.Text
        oCmd.CommandText = "SELECT RTRIM(LTRIM(kat.DESTINO)) AS Destino, CAST(kat.Trxs AS VARCHAR(MAX)) AS Trxs, CAST(kat.TrxsPPal AS VARCHAR(MAX)) AS TrxsPPal, ISNULL(CONFIGURACIONPROYECTOS,'<PROYECTOS/>') FROM KatiosAsociados kat WITH(NOLOCK) WHERE kat.Origen = '" & gsIdKatios & "' "
        If sKAsociada <> String.Empty Then
            oCmd.CommandText += " AND kat.Destino='" & Replace(sKAsociada, "'", "''") & "' "
        End If
        oCmd.CommandText += "FOR XML RAW('KAT'), TYPE "

        xRta = oGSQL.sql_SeleccionRegistrosXMLExplicit(oCmd, numerror, descerror, True)

        If numerror = 0 Then
            Return xRta
        Else
            Return gns.ArmarRtaError("10003", numerror & descerror)
        End If
    End Function



End Class
