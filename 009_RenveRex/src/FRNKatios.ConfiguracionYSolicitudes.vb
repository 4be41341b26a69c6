Imports System.Xml
Imports System.Security.Cryptography
Imports System.Web

Partial Public Class FRNKatios

    Public Function empresa_UdpUsuariov2(ByVal ixUsuario As XmlDocument) As XmlDocument
        Dim vvdRetorno As New XmlDocument

        Dim vvdRta As New XmlDocument
        Dim lCodigoError As Long
        Dim lMsgError As String
        Dim IdUsuario As String
        Dim lbprimero As Boolean = True

        Dim ogsql As New GSQL(gsConexion)
        Dim sSQL As String
        Dim vXml As String
        Dim oglo As Globales = Globales.GetInstance

        IdUsuario = ""
        sSQL = "UPDATE USUARIOS set "

        Dim vgXmlnode As XmlNode
        vgXmlnode = ixUsuario.SelectSingleNode("/usuarios")
        Dim ik As Integer
        For ik = 0 To vgXmlnode.Attributes.Count - 1
            If vgXmlnode.Attributes(ik).Name = "IdUsuario" Then
                IdUsuario = Replace(Trim(vgXmlnode.Attributes(ik).InnerText), "'", "''")
            Else
                If vgXmlnode.Attributes(ik).Name <> "xmlns" Then
                    If lbprimero = True Then
                        lbprimero = False
                    Else
                        sSQL = sSQL & ","
                    End If
                    sSQL = sSQL & NombreColumna(vgXmlnode.Attributes(ik).Name) & " = '" & Replace(Trim(vgXmlnode.Attributes(ik).InnerText), "'", "''") & "'"
                End If 'Si es diferente de xmlns
            End If ' si es idusuario
        Next ' recorro los campos
        sSQL = sSQL & " where  idUsuario = '" & IdUsuario & "'"
        If ogsql.SQL_EjecutaSentencia(sSQL, lCodigoError, lMsgError) = True Then
            ' The old addresses are deleted and the new ones inserted in one transaction, so a
            ' failing insert leaves the old ones in place.
            Dim oCmd As SqlClient.SqlCommand = ogsql.crearTransaccion(lCodigoError, lMsgError)
            If oCmd Is Nothing Then
                ogsql.closeConnection()
                Return oglo.ArmarRtaError("10003", CStr(lCodigoError) & lMsgError)
            End If
            If ogsql.SQL_EjecutaSentencia("DELETE FROM direcciones where idUsuario = '" & IdUsuario & "'", oCmd, lCodigoError, lMsgError) = True Then
            End If
            ' insertar las direcciones
            Dim vgXmlNodeCuentas As XmlNodeList = ixUsuario.SelectNodes("/usuarios/direcciones")
            Dim vgXmlNodeCuentahijo As XmlNode


            ' Recorremos el archivo XML para capturar los valores
            For Each vgXmlNodeCuentahijo In vgXmlNodeCuentas
                sSQL = "INSERT INTO direcciones ( "
                vXml = " values ("
                Dim vi As Integer
                lbprimero = True
                For vi = 0 To vgXmlNodeCuentahijo.Attributes.Count - 1
                    If vgXmlNodeCuentahijo.Attributes(vi).Name <> "xmlns" Then
                        If lbprimero = True Then
                            lbprimero = False
                        Else
                            sSQL = sSQL & ","
                            vXml = vXml & ","
                        End If 'lbprimero
                        sSQL = sSQL & NombreColumna(vgXmlNodeCuentahijo.Attributes(vi).Name)
                        vXml = vXml & "'" & Replace(Trim(vgXmlNodeCuentahijo.Attributes(vi).InnerText), "'", "''") & "'"
                    End If 'si tiene xmlns
                Next 'fin de ingresar aributos 
                sSQL = sSQL & ")" & vXml & ")"
                If ogsql.SQL_EjecutaSentencia(sSQL, oCmd, lCodigoError, lMsgError) = True Then
                Else
                    oCmd.Transaction.Rollback()
                    ogsql.closeConnection()
                    Return oglo.ArmarRtaError("10003", CStr(lCodigoError) & lMsgError)
                End If
            Next
            oCmd.Transaction.Commit()
            ogsql.closeConnection()
            vvdRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return vvdRta
        Else
            Return oglo.ArmarRtaError("10003", CStr(lCodigoError) & lMsgError)
        End If

    End Function


    Public Function empresa_DetalleCuenta(ByVal isIdCuenta As String, ByVal isFechaIni As String, ByVal isFechaFin As String, ByVal sTipo As String) As XmlDocument

        Dim fdbCambioMes As Double
        Dim fdFec1 As Date
        Dim fdFec2 As Date
        Dim fdFec3 As Date
        Dim fldFecCierre As Date
        Dim fdtFechaCorte As Date
        Dim lCodigoError As Long
        Dim lMsgError As String
        Dim fsVrDB As String
        Dim fsVlDB As String
        Dim fsVrCR As String
        Dim fsVlCR As String
        Dim fsTipoCuenta As String
        Dim vlTipoCuenta As String
        Dim lDescCuenta As String
        Dim lIdProducto As Long
        Dim rst As DataSet
        Dim fldFecha As Date
        Dim fldCorte As Date
        Dim lbExisteCuenta As Boolean
        Dim fldTasaCambio As Double
        Dim fsUsuarioActual As String
        Dim lCodigoTRX As String
        Dim lIdTRX As String

        culture()
        Date.TryParse(isFechaIni, fldFecha)
        Date.TryParse(isFechaFin, fldFecCierre)

        Dim xmlResultado As XmlDocument
        Dim xmlDocumentoError As New XmlDocument()

        Dim ogsql As New GSQL(gsConexion)
        Dim oglo As Globales = Globales.GetInstance

        Dim sSQL As String

        sSQL = "set dateformat ydm; " & _
        "SELECT     Diario.IdDiario, Diario.FechaDia, Diario.FechaEfectiva, TRX.Descripcion, Detalle.debito, Detalle.Credito, Detalle.Valor, " & _
        " 0 as DBCR, Diario.Nombre, Diario.Memo, Diario.Dato1, Diario.Dato2, Diario.IdTrxEstado, Diario.Categoria,  Diario.ref2," & _
        " Detalle.NDocT, Detalle.TDocT, Personas.Nombres as NombreT, ISNULL(vcd.Valor,'') AS Pagaduria  " & _
        " FROM" & _
        " ContaDetalle Detalle with(nolock) "

        If sTipo = "FEFE" Then
            sSQL = sSQL & " INNER JOIN  Diario with(nolock) " & _
            "ON Detalle.IdDiario = Diario.IdDiario AND Diario.FechaEfectiva BETWEEN '" & fldFecha.ToString("yyyy/dd/MM") & " 00:00:00'  AND '" & fldFecCierre.ToString("yyyy/dd/MM") & " 23:59:59' "
        Else
            sSQL = sSQL & " INNER JOIN  Diario with(nolock) " & _
            "ON Detalle.IdDiario = Diario.IdDiario AND Diario.fechaDia BETWEEN '" & fldFecha.ToString("yyyy/dd/MM") & " 00:00:00'  AND '" & fldFecCierre.ToString("yyyy/dd/MM") & " 23:59:59' "
        End If
        sSQL = sSQL & " INNER JOIN  TRX with(nolock) " & _
        "ON Diario.IdTrx = TRX.IdTrx AND Diario.IdKatios = TRX.IdKatios " & _
        " INNER JOIN  Cuentas with(nolock) " & _
        "ON Diario.Cuenta = CAST(Cuentas.IdCuenta AS VARCHAR(50)) AND Diario.IdKatios = Cuentas.IdKatios  " & _
        " LEFT JOIN Personas with(nolock) ON Personas.TDoc=Detalle.TDocT AND Personas.NDoc = Detalle.NDocT AND Personas.IdKatios=Detalle.IdKatios   " & _
        " LEFT JOIN valorescapturasdinamicas vcd WITH(NOLOCK) ON vcd.IdKatios = Detalle.IdKatios AND vcd.Descripcion = 'Pagaduria'" & vbTab & "AND vcd.IDDiario = Diario.IdDiario "
        sSQL = sSQL & " WHERE  detalle.IdCuenta = '" & Replace(isIdCuenta, "'", "''") & "' AND Diario.IdKatios = '" & gsIdKatios & "' "
        sSQL = sSQL & " ORDER BY diario.fechaefectiva desc, diario.IdDiario desc for xml raw,type "
        xmlResultado = ogsql.sql_SeleccionRegistrosXML(sSQL, lCodigoError, lMsgError)

        If lCodigoError = 0 Then
            Return xmlResultado
        Else
            Return oglo.ArmarRtaError("10003", CStr(lCodigoError) & lMsgError)
        End If

    End Function
    Public Function registrarAdicionalesLineaCuenta(xAdicionales As XmlDocument, sIdDiario As String) As XmlDocument
        Dim vXmlRespuesta As New XmlDocument
        Dim vXmlRespuesta1 As New XmlDocument
        Dim vlCodigoError As Long
        Dim vlMsgError As String
        Dim voComandoTRx As System.Data.SqlClient.SqlCommand
        Dim ogsql As New GSQL(gsConexion)
        Dim oglo As Globales = Globales.GetInstance()
        Dim iaxmlnode As Xml.XmlNode
        Dim boparametro As New SqlClient.SqlParameter

        voComandoTRx = ogsql.crearTransaccion(vlCodigoError, vlMsgError)

        If voComandoTRx Is Nothing Then
            ogsql.closeConnection()
            Return Nothing
        End If
        Dim vsIDkatios As String

        voComandoTRx.Parameters.Clear()

        voComandoTRx.CommandType = CommandType.StoredProcedure
        voComandoTRx.CommandText = "SP_DELCapturasDLineaCuenta"

        boparametro = voComandoTRx.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        boparametro.Value = gsIdKatios
        boparametro = voComandoTRx.Parameters.Add("@IdDiario", SqlDbType.VarChar)
        boparametro.Value = sIdDiario


        ogsql.sql_EjecutaSPQuery(voComandoTRx, vlCodigoError, vlMsgError)

        If vlCodigoError = 0 Then

            For Each iaxmlnode In xAdicionales.SelectNodes("//EST/DATA") 'recorremos el xml resultado de la validacion


                voComandoTRx.Parameters.Clear()

                voComandoTRx.CommandType = CommandType.StoredProcedure
                voComandoTRx.CommandText = "SP_ADDCapturasDLineaCuenta"

                boparametro = voComandoTRx.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                boparametro.Value = gsIdKatios
                boparametro = voComandoTRx.Parameters.Add("@IdDiario", SqlDbType.VarChar)
                boparametro.Value = sIdDiario
                boparametro = voComandoTRx.Parameters.Add("@IdCaptura", SqlDbType.VarChar)
                boparametro.Value = iaxmlnode.Attributes.GetNamedItem("IdCaptura").Value.Trim
                boparametro = voComandoTRx.Parameters.Add("@Valor", SqlDbType.VarChar)
                boparametro.Value = iaxmlnode.Attributes.GetNamedItem("Valor").Value
                boparametro = voComandoTRx.Parameters.Add("@Descripcion", SqlDbType.VarChar)
                boparametro.Value = iaxmlnode.Attributes.GetNamedItem("Descripcion").Value


                ogsql.sql_EjecutaSPQuery(voComandoTRx, vlCodigoError, vlMsgError)

                If vlCodigoError <> 0 Then
                    Exit For
                End If
            Next

        End If
        If vlCodigoError = 0 Then

            voComandoTRx.Transaction.Commit()
            ogsql.closeConnection()

            vXmlRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR>OK</RESPUESTA>")
        Else
            voComandoTRx.Transaction.Rollback()
            ogsql.closeConnection()
            vXmlRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(CStr(vlCodigoError) & vlMsgError) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return vXmlRespuesta
    End Function


    'Retorna informacion de configuracion de la empresa en Katios.
    Public Function empresa_Configuracion() As XmlDocument

        Dim vsSQL As String
        Dim vlCodigoError As Long
        Dim vlMsgError As String
        Dim vXmlRta As XmlDocument
        Dim vvXmlRtaError As New XmlDocument
        Dim oglo As Globales

        Dim ogsql As New GSQL(gsConexion)

        vsSQL = " SELECT   * from katios with(nolock) "
        vsSQL = vsSQL & " where IdKatios='" & gsIdKatios & "' for xml raw,type "
        vXmlRta = ogsql.sql_SeleccionRegistrosXML(vsSQL, vlCodigoError, vlMsgError)

        If vlCodigoError = 0 Then
            Return vXmlRta
        Else
            vvXmlRtaError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(CStr(vlCodigoError) & vlMsgError) & "</DESCRIPCION></RESPUESTA>")
            Return vvXmlRtaError
        End If

    End Function

    ''' <summary>
    ''' funcion que retorna la configuracion de la empresa que ingresa
    ''' </summary>
    Public Function empresa_Configuracionv2Trx(ByVal oCmdEjecutar As SqlClient.SqlCommand) As XmlDocument
        Dim vXmlRta As New XmlDocument
        Dim vvXmlRtaError As New XmlDocument
        Dim lCodigoError As Long
        Dim lMsgError As String
        Dim ogsql As New GSQL(gsConexion)
        Dim voParametro As New SqlClient.SqlParameter
        Dim oglo As Globales = Globales.GetInstance()

        If oCmdEjecutar Is Nothing Then
            ogsql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_GETConfiguracionV2"

        voParametro = oCmdEjecutar.Parameters.Add("@IDKatios ", SqlDbType.VarChar)
        voParametro.Value = gsIdKatios

        Dim vsQuery As String
        Dim vXMLResultado As New XmlDocument
        vXMLResultado = ogsql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lCodigoError, vsQuery, False)

        If lCodigoError = 0 Then
            Return vXMLResultado
        Else
            vvXmlRtaError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(CStr(lCodigoError) & vsQuery) & "</DESCRIPCION></RESPUESTA>")
            Return vvXmlRtaError
        End If

    End Function

    'Retorna informacion de configuracion de la empresa en Katios.
    Public Function empresa_Configuracionv2(ByVal oCmdEjecutar As SqlClient.SqlCommand) As XmlDocument
        Dim vXmlRta As New XmlDocument
        Dim vvXmlRtaError As New XmlDocument
        Dim lCodigoError As Long
        Dim lMsgError As String
        Dim ogsql As New GSQL(gsConexion)
        Dim voParametro As New SqlClient.SqlParameter
        Dim oglo As Globales = Globales.GetInstance()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_GETConfiguracionV2"

        voParametro = oCmdEjecutar.Parameters.Add("@IDKatios ", SqlDbType.VarChar)
        voParametro.Value = gsIdKatios

        Dim vsQuery As String
        Dim vXMLResultado As New XmlDocument
        vXMLResultado = ogsql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lCodigoError, vsQuery, False)

        If lCodigoError = 0 Then
            Return vXMLResultado
        Else
            vvXmlRtaError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(CStr(lCodigoError) & vsQuery) & "</DESCRIPCION></RESPUESTA>")
            Return vvXmlRtaError
        End If

    End Function
    'Retorna informacion de configuracion de la empresa en Katios.
    Public Function empresa_Configuracionv2() As XmlDocument
        Dim vXmlRta As New XmlDocument
        Dim vvXmlRtaError As New XmlDocument
        Dim lCodigoError As Long
        Dim lMsgError As String
        Dim ogsql As New GSQL(gsConexion)
        Dim voParametro As New SqlClient.SqlParameter
        Dim oglo As Globales = Globales.GetInstance()

        Dim voComandoTrx As SqlClient.SqlCommand
        Dim vsQuery As String
        voComandoTrx = ogsql.crearComando(lCodigoError, vsQuery)

        If voComandoTrx Is Nothing Then
            ogsql.closeConnection()
            Return Nothing
        End If

        voComandoTrx.CommandType = CommandType.StoredProcedure
        voComandoTrx.CommandText = "SP_GETConfiguracionV2"

        voParametro = voComandoTrx.Parameters.Add("@IDKatios ", SqlDbType.VarChar)
        voParametro.Value = gsIdKatios


        Dim vXMLResultado As New XmlDocument
        vXMLResultado = ogsql.sql_SeleccionRegistrosXMLExplicit(voComandoTrx, lCodigoError, vsQuery, False)

        If lCodigoError = 0 Then
            Try
                ogsql.closeConnection()
                ogsql = Nothing
            Catch ex As Exception

            End Try
            Return vXMLResultado


        Else

            Try
                ogsql.closeConnection()
                ogsql = Nothing
            Catch ex As Exception

            End Try


            vXmlRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(CStr(lCodigoError) & vsQuery) & "</DESCRIPCION></RESPUESTA>")

            Return vXmlRta

        End If

    End Function


    Public Function empresa_getPlanCarga() As XmlDocument

        Dim vsSQL As String
        Dim vlCodigoError As Long
        Dim vlMsgError As String
        Dim vXmlRta As XmlDocument
        Dim vvXmlRtaError As New XmlDocument
        Dim oglo As Globales

        Dim ogsql As New GSQL(gsConexion)

        vsSQL = " SELECT IDPLANTILLA+'-'+DescPlantilla AS NPlantilla FROM " & _
                "PlantillasExcel FOR XML AUTO , TYPE "
        vXmlRta = ogsql.sql_SeleccionRegistrosXML(vsSQL, vlCodigoError, vlMsgError)

        If vlCodigoError = 0 Then
            Return vXmlRta
        Else
            vvXmlRtaError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(CStr(vlCodigoError) & vlMsgError) & "</DESCRIPCION></RESPUESTA>")
            Return vvXmlRtaError
        End If

    End Function


    Public Function empresa_Solicitudes() As XmlDocument

        Dim vsSQL As String
        Dim vlCodigoError As Long
        Dim vlMsgError As String
        Dim vXmlRta As XmlDocument
        Dim vgfdHoy As Date
        Dim vgPrimerDiaMes As String
        Dim oglo As Globales


        Dim ogsql As New GSQL(gsConexion)
        Dim vXmlRtaError As New XmlDocument

        oglo = Globales.GetInstance

        vgfdHoy = Now()
        vgPrimerDiaMes = vgfdHoy.Year & "/" & vgfdHoy.Month & "/01"

        vsSQL = ""

        vsSQL = vsSQL & " SELECT top 100 * "
        vsSQL = vsSQL & " FROM         Solicitudes"
        vsSQL = vsSQL & " WHERE     (IdUsuario = '" & gsUsuarioActual & "')  "
        vsSQL = vsSQL & " ORDER BY Fecha DESC for xml raw, type "
        vXmlRta = ogsql.sql_SeleccionRegistrosXML(vsSQL, vlCodigoError, vlMsgError)

        If vlCodigoError = 0 Then
            Return vXmlRta
        Else
            Return oglo.ArmarRtaError("10003", CStr(vlCodigoError) & vlMsgError)
        End If

    End Function
    Public Function empresa_Fasecolda(ByVal iiCiudad As String,
                                      ByVal iiMarca As String,
                                      ByVal iiModelo As String) As XmlDocument


        Dim vlCodigoError As Long
        Dim vlMsgError As String
        Dim oglo As Globales
        Dim ogsql As New GSQL(gsConexion)
        Dim vsSQL As String
        Dim vXmlRta As New XmlDocument

        oglo = Globales.GetInstance
        vsSQL = ""
        vsSQL = vsSQL & " SELECT VCupo,VLatas,VRMAx,PoliticaLTV,ISNULL(LTVFinal,0) AS LTVFinal, ISNULL(TFC.PrimaMercado,0) AS PrimaMercado,  ISNULL(TFC.Plazo,0) AS Plazo  FROM TBLFasecolda TFC"
        vsSQL = vsSQL & " INNER JOIN TBLParametros TBMa ON TFC.Marca =TBMa.Nivel AND TBMa.Grupo='2' AND TBMa.Descripcion like '%" & Replace(iiMarca, "'", "''") & "%'"
        vsSQL = vsSQL & " INNER JOIN TBLParametros TBMo ON TFC.Modelo =TBMo.Nivel AND TBMo.Grupo='3' AND TBMo.Descripcion like '%" & Replace(iiModelo, "'", "''") & "%'"
        vsSQL = vsSQL & " WHERE TFC.IdKatios='" & gsIdKatios & "' AND TFC.Ciudad='" & Replace(iiCiudad, "'", "''") & "' "
        vsSQL = vsSQL & " FOR XML RAW, TYPE"
        vXmlRta = ogsql.sql_SeleccionRegistrosXML(vsSQL, vlCodigoError, vlMsgError)
        If vlCodigoError = 0 Then
            Return vXmlRta
        Else
            Return oglo.ArmarRtaError("10003", CStr(vlCodigoError) & vlMsgError)
        End If

    End Function
    Public Function upd_SolicitudxFondoColumna(ByVal isSolicitud As String, ByVal columna As String, ByVal valor As String) As String

        Dim vsSQL As String

        Dim vlCodigoError As Long
        Dim vlMsgError As String = ""

        Dim ogsql As New GSQL(gsConexion)

        Dim vvdRetorno As New XmlDocument
        Dim vvdRta As New XmlDocument

        vsSQL = "UPDATE SolicitudesxFondo set "


        vsSQL = vsSQL & NombreColumna(columna) & "= '" & Replace(valor, "'", "''") & "'"
        vsSQL = vsSQL & " where  idSolicitud = '" & Replace(isSolicitud, "'", "''") & "' and idkatios='" & Idkatios & "'"

        Return ogsql.SQL_EjecutaSentencia(vsSQL, vlCodigoError, vlMsgError)

    End Function

    Private Shared Function NombreColumna(ByVal isNombre As String) As String
        Return "[" & Trim(isNombre).Replace("]", "]]") & "]"
    End Function
    'Retorna informacion de solicitudes de la empresa en Katios.
    Public Function empresa_SolicitudID(ByVal isSolicitud As String, Optional ByVal sTipoEntidad As String = "") As XmlDocument

        Dim vXmlRta As New XmlDocument
        Dim vvXmlRtaError As New XmlDocument
        Dim lCodigoError As Long
        Dim lMsgError As String
        Dim ogsql As New GSQL(gsConexion)
        Dim voParametro As New SqlClient.SqlParameter
        Dim oglo As Globales = Globales.GetInstance()


        Dim voComandoTrx As SqlClient.SqlCommand
        Dim vsQuery As String
        voComandoTrx = ogsql.crearComando(lCodigoError, vsQuery)
        Dim iXml As XmlNode

        If voComandoTrx Is Nothing Then
            ogsql.closeConnection()
            Return Nothing
        End If

        voComandoTrx.CommandType = CommandType.StoredProcedure
        voComandoTrx.CommandText = "SP_GETSolicitud"

        voParametro = voComandoTrx.Parameters.Add("@IdSolicitud ", SqlDbType.VarChar)
        voParametro.Value = isSolicitud

        voParametro = voComandoTrx.Parameters.Add("@IDKatios ", SqlDbType.VarChar)
        voParametro.Value = gsIdKatios

        voParametro = voComandoTrx.Parameters.Add("@TipoEntidad", SqlDbType.VarChar)
        voParametro.Value = sTipoEntidad

        Dim vXMLResultado As New XmlDocument
        vXMLResultado = ogsql.sql_SeleccionRegistrosXMLExplicit(voComandoTrx, lCodigoError, vsQuery, False)

        If lCodigoError = 0 Then

            Dim vXMLResulAdicionales As New XmlDocument
            Dim vXMlResulFinal As New XmlDocument

            armarXMLAdicionales(vXMLResultado, "SolicitudesxFondo", vXMLResulAdicionales, iXml)


            If (vXMLResultado.DocumentElement.SelectSingleNode("//RESPUESTA") IsNot Nothing) AndAlso (vXMLResultado.DocumentElement.SelectSingleNode("//RESPUESTA").HasChildNodes = True) Then

                vXMlResulFinal.AppendChild(vXMlResulFinal.ImportNode(vXMLResultado.DocumentElement.SelectSingleNode("SolicitudesxFondo"), True))

                vXMlResulFinal.DocumentElement.SelectSingleNode("//SolicitudesxFondo").AppendChild(vXMlResulFinal.ImportNode(iXml, True))

                iXml = vXMlResulFinal.CreateElement("ADICIONALESGRUPO")
                iXml.AppendChild(vXMlResulFinal.ImportNode(vXMLResulAdicionales.DocumentElement, True))

                vXMlResulFinal.DocumentElement.SelectSingleNode("//SolicitudesxFondo").AppendChild(iXml)


            Else
                vXMlResulFinal.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>NO EXISTE LA SOLICITUD CONSULTADA</DESCRIPCION></RESPUESTA>")
            End If

            Return vXMlResulFinal


        Else

            vXmlRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(CStr(lCodigoError) & vsQuery) & "</DESCRIPCION></RESPUESTA>")

            Return vXmlRta

        End If


    End Function

    'Retorna informacion de solicitudes de la empresa en Katios.
    Public Function empresa_SolicitudIDConsulta(ByVal isSolicitud As String, Optional ByVal sTipoEntidad As String = "") As XmlDocument

        Dim vXmlRta As New XmlDocument
        Dim vvXmlRtaError As New XmlDocument
        Dim lCodigoError As Long
        Dim lMsgError As String
        Dim ogsql As New GSQL(gsConexion)
        Dim voParametro As New SqlClient.SqlParameter
        Dim oglo As Globales = Globales.GetInstance()


        Dim voComandoTrx As SqlClient.SqlCommand
        Dim vsQuery As String
        voComandoTrx = ogsql.crearComando(lCodigoError, vsQuery)
        Dim iXml As XmlNode

        If voComandoTrx Is Nothing Then
            ogsql.closeConnection()
            Return Nothing
        End If

        voComandoTrx.CommandType = CommandType.StoredProcedure
        voComandoTrx.CommandText = "SP_GETSolicitudCons"

        voParametro = voComandoTrx.Parameters.Add("@IdSolicitud ", SqlDbType.VarChar)
        voParametro.Value = isSolicitud

        voParametro = voComandoTrx.Parameters.Add("@IDKatios ", SqlDbType.VarChar)
        voParametro.Value = gsIdKatios

        voParametro = voComandoTrx.Parameters.Add("@TipoEntidad", SqlDbType.VarChar)
        voParametro.Value = sTipoEntidad

        Dim vXMLResultado As New XmlDocument
        vXMLResultado = ogsql.sql_SeleccionRegistrosXMLExplicit(voComandoTrx, lCodigoError, vsQuery, False)

        If lCodigoError = 0 Then

            Dim vXMLResulAdicionales As New XmlDocument
            Dim vXMlResulFinal As New XmlDocument

            armarXMLAdicionales(vXMLResultado, "SolicitudesxFondo", vXMLResulAdicionales, iXml)


            If (vXMLResultado.DocumentElement.SelectSingleNode("//RESPUESTA") IsNot Nothing) AndAlso (vXMLResultado.DocumentElement.SelectSingleNode("//RESPUESTA").HasChildNodes = True) Then

                vXMlResulFinal.AppendChild(vXMlResulFinal.ImportNode(vXMLResultado.DocumentElement.SelectSingleNode("SolicitudesxFondo"), True))

                vXMlResulFinal.DocumentElement.SelectSingleNode("//SolicitudesxFondo").AppendChild(vXMlResulFinal.ImportNode(iXml, True))

                iXml = vXMlResulFinal.CreateElement("ADICIONALESGRUPO")
                iXml.AppendChild(vXMlResulFinal.ImportNode(vXMLResulAdicionales.DocumentElement, True))

                vXMlResulFinal.DocumentElement.SelectSingleNode("//SolicitudesxFondo").AppendChild(iXml)


            Else
                vXMlResulFinal.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>NO EXISTE LA SOLICITUD CONSULTADA</DESCRIPCION></RESPUESTA>")
            End If

            Return vXMlResulFinal

        Else
            vXmlRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(CStr(lCodigoError) & vsQuery) & "</DESCRIPCION></RESPUESTA>")

            Return vXmlRta

        End If

    End Function
End Class
