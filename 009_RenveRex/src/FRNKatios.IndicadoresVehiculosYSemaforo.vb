Imports PrisaDex
Imports System.Security.Cryptography
Imports WE7EncCLV
Imports System.Data.SqlClient

Partial Public Class FRNKatios


    Public Function eliminarRL(ByVal SLRepresentanteL As String) As System.Xml.XmlDocument

        Dim oXmlDoc As New System.Xml.XmlDocument
        Dim lFilasInsertadas As Long
        Dim oGSQL As New GSQL(Me.gsConexion)
        Dim sError As String = ""

        Dim sQuery As String = ""
        Dim TdocR As String
        Dim NdocR As String
        Dim Tdoc As String
        Dim Ndoc As String


        Dim xmlDocResp As New System.Xml.XmlDocument
        oXmlDoc.LoadXml(SLRepresentanteL)

        Dim oGlobales As Globales = Globales.GetInstance()

        If oXmlDoc.SelectSingleNode("/RESPUESTA/REPRESENTANTE/@TdocRep") Is Nothing = False Then
            TdocR = oXmlDoc.SelectSingleNode("/RESPUESTA/REPRESENTANTE/@TdocRep").Value
        End If

        If oXmlDoc.SelectSingleNode("/RESPUESTA/REPRESENTANTE/@NdocRep") Is Nothing = False Then
            NdocR = oXmlDoc.SelectSingleNode("/RESPUESTA/REPRESENTANTE/@NdocRep").Value
        End If

        If oXmlDoc.SelectSingleNode("/RESPUESTA/REPRESENTANTE/@Tdoc") Is Nothing = False Then
            Tdoc = oXmlDoc.SelectSingleNode("/RESPUESTA/REPRESENTANTE/@Tdoc").Value
        End If
        If oXmlDoc.SelectSingleNode("/RESPUESTA/REPRESENTANTE/@Ndoc") Is Nothing = False Then
            Ndoc = oXmlDoc.SelectSingleNode("/RESPUESTA/REPRESENTANTE/@Ndoc").Value
        End If

        sQuery = "DELETE  FROM TREPRESENTANTELEGALPJ WHERE IdKatios = '" & Idkatios & "' AND TDOCREP = '" & Replace(TdocR, "'", "''") & "' AND NDOCREP = '" & Replace(NdocR, "'", "''") & "' AND TDOC = '" & Replace(Tdoc, "'", "''") & "' AND NDOC = '" & Replace(Ndoc, "'", "''") & "'"
        If oGSQL.SQL_EjecutaSentencia(sQuery, lFilasInsertadas, sError) = True Then
            xmlDocResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return xmlDocResp
        Else
            Return oGlobales.ArmarRtaError("10003", lFilasInsertadas & sError)
        End If

    End Function

#Region "Indicadores vehiculos"
    Public Function GetIndicadoresVehiculos(ByVal iTipoEjecucion As Integer, ByVal sIndicador As String, ByVal sCodigo As String, ByVal bSyncEmpresa As Boolean) As System.Xml.XmlDocument
        Dim iFilas As Long
        Dim sError As String
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim oSQLCMD As System.Data.SqlClient.SqlCommand
        Dim oGSQL As New GSQL(Me.gsConexion)
        Dim oParam As New System.Data.SqlClient.SqlParameter

        oSQLCMD = oGSQL.crearTransaccion(iFilas, sError)
        If oSQLCMD Is Nothing = True Then
            oGSQL.closeConnection()
            Return Nothing
        End If

        oSQLCMD.Parameters.Clear()
        oSQLCMD.CommandType = CommandType.StoredProcedure
        oSQLCMD.CommandText = "SP_GetIndicadoresVehiculos"
        oParam = oSQLCMD.Parameters.Add("@TipoEjecucion", SqlDbType.Int)
        oParam.Value = iTipoEjecucion
        oParam = oSQLCMD.Parameters.Add("@Indicador", SqlDbType.VarChar)
        oParam.Value = sIndicador
        oParam = oSQLCMD.Parameters.Add("@Codigo", SqlDbType.VarChar)
        oParam.Value = sCodigo
        oParam = oSQLCMD.Parameters.Add("@SyncEmpresa", SqlDbType.Bit)
        oParam.Value = bSyncEmpresa

        xmlDoc = oGSQL.sql_SeleccionRegistrosXMLExplicit(oSQLCMD, iFilas, sError, False)

        If iFilas = 0 Then
            'Commit
            oSQLCMD.Transaction.Commit()
        Else
            'Rollback
            oSQLCMD.Transaction.Rollback()
            xmlDoc.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
        End If

        oGSQL.closeConnection()
        Return xmlDoc
    End Function

    Public Function GetSyncIndicador() As String
        Dim iFilas As Long
        Dim sError As String
        Dim oGSQL As New GSQL(gsConexion)
        Dim oSQLCMD As System.Data.SqlClient.SqlCommand
        Dim oParam As New System.Data.SqlClient.SqlParameter
        Dim sSQL, sResultado As String
        oSQLCMD = oGSQL.crearTransaccion(iFilas, sError)

        If oSQLCMD Is Nothing = True Then
            'NO pudo crear la transacción
            oGSQL.closeConnection()
            Return Nothing
        End If

        sSQL = "SELECT SyncEmpresa FROM TBL_Indicador WHERE IdKatios = '" & gsIdKatios & "'"

        oSQLCMD.CommandText = sSQL
        sResultado = oGSQL.sql_SeleccionValor(sSQL, oSQLCMD, iFilas, sError)

        If iFilas = 0 Then
            oSQLCMD.Transaction.Commit()
        Else
            oSQLCMD.Transaction.Rollback()
        End If

        oGSQL.closeConnection()

        Return sResultado
    End Function

    Public Function GetNombreIndicador(ByVal sIndicador As String, ByVal bSyncEmpresa As Boolean) As String
        Dim iFilas As Long
        Dim sError As String
        Dim oGSQL As New GSQL(gsConexion)
        Dim oSQLCMD As System.Data.SqlClient.SqlCommand
        Dim oParam As New System.Data.SqlClient.SqlParameter
        Dim sSQL, sResultado As String

        oSQLCMD = oGSQL.crearTransaccion(iFilas, sError)

        If oSQLCMD Is Nothing = True Then
            'NO pudo crear la transacción
            oGSQL.closeConnection()
            Return Nothing
        End If
        If bSyncEmpresa = True Then
            sSQL = "SELECT Nombre FROM TBL_Indicador WHERE Indicador = '" & Replace(sIndicador, "'", "''") & "'"
        Else
            sSQL = "SELECT Nombre FROM K012005.dbo.TBL_Indicador WHERE Indicador = '" & Replace(sIndicador, "'", "''") & "'"
        End If

        oSQLCMD.CommandText = sSQL
        sResultado = oGSQL.sql_SeleccionValor(sSQL, oSQLCMD, iFilas, sError)

        If iFilas = 0 Then
            oSQLCMD.Transaction.Commit()
        Else
            oSQLCMD.Transaction.Rollback()
        End If

        oGSQL.closeConnection()

        Return sResultado
    End Function

#End Region

#Region "Semaforo de cuentas"
    Public Function GetInfoSemaforoCuenta(ByVal sIdCuenta As String, Optional ByVal sParamBusqueda As String = "", Optional ByVal isConsultarTodo As Boolean = False, Optional ByVal iTop As Integer = 0) As System.Xml.XmlDocument
        Dim iFilas As Long
        Dim sError As String
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim oSQLCMD As System.Data.SqlClient.SqlCommand
        Dim oGSQL As New GSQL(Me.gsConexion)
        Dim oParam As New System.Data.SqlClient.SqlParameter

        oSQLCMD = oGSQL.crearTransaccion(iFilas, sError)
        If oSQLCMD Is Nothing = True Then
            oGSQL.closeConnection()
            Return Nothing
        End If

        oSQLCMD.Parameters.Clear()
        oSQLCMD.CommandType = CommandType.Text
        If isConsultarTodo = True Then
            If iTop > 0 Then
                oSQLCMD.CommandText &= "SELECT TOP " & iTop.ToString & " C.Nombre, VXC.* FROM ValorXCuenta VXC WITH(NOLOCK) "
            Else
                oSQLCMD.CommandText &= "SELECT C.Nombre, VXC.* FROM ValorXCuenta VXC WITH(NOLOCK) "
            End If
            oSQLCMD.CommandText &= "INNER JOIN Cuentas C WITH(NOLOCK) ON C.IdKatios = VXC.IdKatios AND C.IdCuenta = VXC.IdCuenta "
            oSQLCMD.CommandText &= "WHERE VXC.IdKatios = '" & gsIdKatios & "' "
            oSQLCMD.CommandText &= "FOR XML RAW ('SEMAFORO_CUENTA'), ROOT('ValorXCuenta')"
        Else
            If sParamBusqueda = "" = False Then
                If iTop > 0 Then
                    oSQLCMD.CommandText &= "SELECT TOP " & iTop.ToString & " C.Nombre, VXC.* FROM ValorXCuenta VXC WITH(NOLOCK) "
                    oSQLCMD.CommandText &= "INNER JOIN Cuentas C WITH(NOLOCK) ON C.IdKatios = VXC.IdKatios AND C.IdCuenta = VXC.IdCuenta "
                    oSQLCMD.CommandText &= "WHERE VXC.IdKatios = '" & gsIdKatios & "' AND (VXC.IdCuenta LIKE '%" & Replace(sParamBusqueda, "'", "''") & "%' OR C.Nombre LIKE '%" & Replace(sParamBusqueda, "'", "''") & "%') "
                    oSQLCMD.CommandText &= "FOR XML RAW ('SEMAFORO_CUENTA'), ROOT('ValorXCuenta')"
                Else
                    oSQLCMD.CommandText &= "SELECT C.Nombre, VXC.* FROM ValorXCuenta VXC WITH(NOLOCK) "
                    oSQLCMD.CommandText &= "INNER JOIN Cuentas C WITH(NOLOCK) ON C.IdKatios = VXC.IdKatios AND C.IdCuenta = VXC.IdCuenta "
                    oSQLCMD.CommandText &= "WHERE VXC.IdKatios = '" & gsIdKatios & "' AND (VXC.IdCuenta LIKE '%" & Replace(sParamBusqueda, "'", "''") & "%' OR C.Nombre LIKE '%" & Replace(sParamBusqueda, "'", "''") & "%') "
                    oSQLCMD.CommandText &= "FOR XML RAW ('SEMAFORO_CUENTA'), ROOT('ValorXCuenta')"
                End If
            Else
                oSQLCMD.CommandText &= "SELECT C.Nombre, VXC.* FROM ValorXCuenta VXC WITH(NOLOCK) "
                oSQLCMD.CommandText &= "INNER JOIN Cuentas C WITH(NOLOCK) ON C.IdKatios = VXC.IdKatios AND C.IdCuenta = VXC.IdCuenta "
                oSQLCMD.CommandText &= "WHERE VXC.IdKatios = '" & gsIdKatios & "' AND VXC.IdCuenta = '" & Replace(sIdCuenta, "'", "''") & "' "
                oSQLCMD.CommandText &= "FOR XML RAW ('SEMAFORO_CUENTA'), ROOT('ValorXCuenta')"
            End If
        End If

        xmlDoc = oGSQL.sql_SeleccionRegistrosXMLExplicit(oSQLCMD, iFilas, sError, False)

        If iFilas = 0 Then
            'Commit
            oSQLCMD.Transaction.Commit()
        Else
            'Rollback
            oSQLCMD.Transaction.Rollback()
            xmlDoc.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
        End If

        oGSQL.closeConnection()
        Return xmlDoc
    End Function

    Public Function GetEstadoSemaforoCuenta(ByVal sIndicador As String) As String
        Dim iFilas As Long
        Dim sError As String
        Dim oGSQL As New GSQL(gsConexion)
        Dim oSQLCMD As System.Data.SqlClient.SqlCommand
        Dim oParam As New System.Data.SqlClient.SqlParameter
        Dim sSQL, sResultado As String
        oSQLCMD = oGSQL.crearTransaccion(iFilas, sError)

        If oSQLCMD Is Nothing = True Then
            'NO pudo crear la transacción
            oGSQL.closeConnection()
            Return Nothing
        End If

        sSQL = "SELECT CASE WHEN ISNULL(Estado,0) = 0 THEN 'FALSE' ELSE 'TRUE' END AS 'Estado' "
        sSQL &= "FROM ValorXCuenta WHERE IdKatios = '" & gsIdKatios & "' AND IdCuenta = '" & Replace(sIndicador, "'", "''") & "'"

        oSQLCMD.CommandText = "SELECT CASE WHEN ISNULL(Estado,0) = 0 THEN 'FALSE' ELSE 'TRUE' END AS 'Estado' "
        oSQLCMD.CommandText &= "FROM ValorXCuenta WHERE IdKatios = '" & gsIdKatios & "' AND IdCuenta = '" & Replace(sIndicador, "'", "''") & "'"
        sResultado = oGSQL.sql_SeleccionValor(sSQL, oSQLCMD, iFilas, sError)

        If iFilas = 0 Then
            oSQLCMD.Transaction.Commit()
        Else
            oSQLCMD.Transaction.Rollback()
        End If

        oGSQL.closeConnection()

        Return sResultado
    End Function
    Public Function SemaforoCuenta_InsertUpdate(ByVal iTipoEjecucion As Integer, ByVal oSemaforo As PrisaDex.Semaforo) As System.Xml.XmlDocument
        Dim lFilasInsertadas As Long
        Dim oXmlDoc As New System.Xml.XmlDocument
        Dim oGSQL As New GSQL(Me.gsConexion) 'Nuestro objeto para las conexiones a la base de datos      
        Dim oSQLCMD As System.Data.SqlClient.SqlCommand
        Dim sError As String = ""
        Dim oParam As New System.Data.SqlClient.SqlParameter
        If oSemaforo IsNot Nothing Then
            If oSemaforo.IdCuenta = "" Then
                oXmlDoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>El objeto no trae un IdCuenta valido</DESCRIPCION></RESPUESTA>")
                Return oXmlDoc
            End If
        Else
            oXmlDoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>El objeto no es valido</DESCRIPCION></RESPUESTA>")
            Return oXmlDoc
        End If

        Dim iIdCuenta As Integer = CInt(oSemaforo.IdCuenta.Trim)
        oSQLCMD = oGSQL.crearTransaccion(lFilasInsertadas, sError)
        If oSQLCMD Is Nothing = True Then
            oGSQL.closeConnection()
            Return Nothing
        End If

        oSQLCMD.Parameters.Clear()
        oSQLCMD.CommandType = CommandType.StoredProcedure
        oSQLCMD.CommandText = "SP_INSUPDValorXCuenta"

        oParam = oSQLCMD.Parameters.Add("@TipoEjecucion", SqlDbType.Int)
        oParam.Value = iTipoEjecucion
        oParam = oSQLCMD.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = Me.gsIdKatios
        oParam = oSQLCMD.Parameters.Add("@IdCuenta", SqlDbType.Int)
        oParam.Value = iIdCuenta
        oParam = oSQLCMD.Parameters.Add("@ValorLimite", SqlDbType.Float)
        oParam.Value = oSemaforo.ValorLimite
        oParam = oSQLCMD.Parameters.Add("@SaldoActual", SqlDbType.Float)
        oParam.Value = oSemaforo.SaldoActual
        oParam = oSQLCMD.Parameters.Add("@Estado", SqlDbType.Bit)
        oParam.Value = oSemaforo.Estado
        oParam = oSQLCMD.Parameters.Add("@PLimiteVerde", SqlDbType.Float)
        oParam.Value = oSemaforo.PLimiteVerde
        oParam = oSQLCMD.Parameters.Add("@Plimiteamarillo", SqlDbType.Float)
        oParam.Value = oSemaforo.PLimiteAmarillo

        oGSQL.sql_EjecutarProcedimientoXTransaccion(oSQLCMD, lFilasInsertadas, sError)
        If lFilasInsertadas = 0 Then
            oXmlDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            oSQLCMD.Transaction.Commit()
            oSQLCMD.Connection.Close()
        Else
            oSQLCMD.Transaction.Rollback()
            oSQLCMD.Connection.Close()
            oXmlDoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lFilasInsertadas & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return oXmlDoc
    End Function
#End Region

#Region "Adicionales Cuenta"
    Public Function GetCDinamicas_UploadDocumentos(ByVal sTipo As String) As System.Xml.XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim sError As String
        Dim iFilas As Long
        Dim sSQL As Object = " SELECT * FROM CaptDinamicasXFondo CDF " &
            " LEFT JOIN EstructuraXCapturas EXC ON CDF.ESCodigo =EXC.ESCodigo " &
            " WHERE CDF.idkatios='" & gsIdKatios & "' and (not CDF.CDGrupos is null or not CDF.ESCodigo is null) and CDF.tipo='" & Replace(sTipo, "'", "''") & "' ORDER BY CDF.Orden FOR XML AUTO,TYPE"

        xmlDoc = oGSQL.sql_SeleccionRegistrosXML(sSQL, iFilas, sError)

        Dim xmlDocResult As New System.Xml.XmlDocument
        Dim xmlGrupo As System.Xml.XmlNode
        Dim xmlAtributo As System.Xml.XmlNode
        Dim xmlCDinamica As System.Xml.XmlNode
        Dim xmlnode As System.Xml.XmlNode
        Dim sNombreGrupo As String
        Dim sNombreTabla As String
        Dim sEstructura As String
        Dim sEstructuraLabel As String
        Dim sMaxRegistros As String

        xmlDocResult.LoadXml("<ADICIONALES/>")

        For Each xmlnode In xmlDoc.DocumentElement.ChildNodes

            If xmlnode.Attributes.GetNamedItem("CDGrupos") Is Nothing = False Then
                sNombreGrupo = xmlnode.Attributes.GetNamedItem("CDGrupos").Value
                sNombreTabla = String.Empty
                If xmlnode.Attributes.GetNamedItem("TABNombre") Is Nothing = False Then
                    sNombreTabla = xmlnode.Attributes.GetNamedItem("TABNombre").Value
                End If
                If xmlDocResult.DocumentElement.SelectSingleNode("GRUPO[@ID=" + LiteralXPath(sNombreGrupo) + "]") Is Nothing = False Then
                    xmlGrupo = xmlDocResult.DocumentElement.SelectSingleNode("GRUPO[@ID=" + LiteralXPath(sNombreGrupo) + "]")
                Else
                    xmlGrupo = xmlDocResult.CreateElement("GRUPO")
                    'atributos
                    xmlAtributo = xmlDocResult.CreateAttribute("DESCRIPCION")
                    xmlAtributo.Value = sNombreGrupo
                    xmlGrupo.Attributes.Append(xmlAtributo)
                    xmlAtributo = xmlDocResult.CreateAttribute("ID")
                    xmlAtributo.Value = sNombreGrupo
                    xmlGrupo.Attributes.Append(xmlAtributo)
                    xmlAtributo = xmlDocResult.CreateAttribute("TABNombre")
                    xmlAtributo.Value = sNombreTabla
                    xmlGrupo.Attributes.Append(xmlAtributo)
                    xmlDocResult.DocumentElement.AppendChild(xmlGrupo) 'TENGO EL GRUPO
                End If
            Else
                If xmlnode.Attributes.GetNamedItem("ESCodigo") Is Nothing = False Then
                    sEstructura = xmlnode.Attributes.GetNamedItem("ESCodigo").Value
                    sEstructuraLabel = xmlnode.SelectSingleNode("EXC").Attributes.GetNamedItem("ESLabel").Value
                    sMaxRegistros = xmlnode.SelectSingleNode("EXC").Attributes.GetNamedItem("ESMaxRegistros").Value
                    If xmlDocResult.DocumentElement.SelectSingleNode("ESTRUCTURA[@ID='" + sEstructura + "']") Is Nothing = False Then
                        xmlGrupo = xmlDocResult.DocumentElement.SelectSingleNode("ESTRUCTURA[@ID='" + sEstructura + "']")
                    Else
                        xmlGrupo = xmlDocResult.CreateElement("ESTRUCTURA")
                        'atributos
                        xmlAtributo = xmlDocResult.CreateAttribute("ID")
                        xmlAtributo.Value = sEstructura
                        xmlGrupo.Attributes.Append(xmlAtributo)
                        xmlAtributo = xmlDocResult.CreateAttribute("DESCRIPCION")
                        xmlAtributo.Value = sEstructuraLabel
                        xmlGrupo.Attributes.Append(xmlAtributo)
                        xmlAtributo = xmlDocResult.CreateAttribute("MREGISTROS")
                        xmlAtributo.Value = sMaxRegistros
                        xmlGrupo.Attributes.Append(xmlAtributo)
                        xmlDocResult.DocumentElement.AppendChild(xmlGrupo) 'TENGO EL GRUPO
                    End If
                End If
            End If

            xmlCDinamica = xmlDocResult.CreateElement("ADCN")
            'atributos
            xmlAtributo = xmlDocResult.CreateAttribute("TIPO")
            xmlAtributo.Value = xmlnode.Attributes.GetNamedItem("Nombre").Value.Split("_").GetValue(0)
            xmlCDinamica.Attributes.Append(xmlAtributo)
            xmlAtributo = xmlDocResult.CreateAttribute("codigo")
            xmlAtributo.Value = xmlnode.Attributes.GetNamedItem("Nombre").Value.Split("_").GetValue(1)
            xmlCDinamica.Attributes.Append(xmlAtributo)
            xmlAtributo = xmlDocResult.CreateAttribute("descripcion")
            xmlAtributo.Value = xmlnode.Attributes.GetNamedItem("Descripcion").Value
            xmlCDinamica.Attributes.Append(xmlAtributo)
            xmlAtributo = xmlDocResult.CreateAttribute("DataT")
            xmlAtributo.Value = xmlnode.Attributes.GetNamedItem("TipoDato").Value
            xmlCDinamica.Attributes.Append(xmlAtributo)

            If xmlnode.Attributes.GetNamedItem("Opciones") Is Nothing = False Then
                xmlAtributo = xmlDocResult.CreateAttribute("Opciones")
                xmlAtributo.Value = xmlnode.Attributes.GetNamedItem("Opciones").Value
                xmlCDinamica.Attributes.Append(xmlAtributo)
            End If
            If xmlnode.Attributes.GetNamedItem("ComOrd") Is Nothing = False Then
                xmlAtributo = xmlDocResult.CreateAttribute("ComOrd")
                xmlAtributo.Value = xmlnode.Attributes.GetNamedItem("ComOrd").Value
                xmlCDinamica.Attributes.Append(xmlAtributo)
            End If
            If xmlnode.Attributes.GetNamedItem("CapHija") Is Nothing = False Then
                xmlAtributo = xmlDocResult.CreateAttribute("CapHija")
                xmlAtributo.Value = xmlnode.Attributes.GetNamedItem("CapHija").Value
                xmlCDinamica.Attributes.Append(xmlAtributo)
            End If

            xmlAtributo = xmlDocResult.CreateAttribute("CDRequerido")

            If xmlnode.Attributes.GetNamedItem("CDRequerido") Is Nothing = False Then
                xmlAtributo.Value = CStr(CInt(CBool(xmlnode.Attributes.GetNamedItem("CDRequerido").Value)))
            Else
                xmlAtributo.Value = "0"
            End If

            xmlCDinamica.Attributes.Append(xmlAtributo)

            xmlGrupo.AppendChild(xmlCDinamica)

        Next
        Return xmlDocResult
    End Function
    Public Function asociarConceptosProYPago(ByVal sIdProyecto As String, ByVal sOtrosConceptos As String, ByVal sOtrosDescuentos As String) As System.Xml.XmlDocument

        Dim lFilasInsertadas As Long
        Dim xmlDocResult As New System.Xml.XmlDocument
        Dim oXmlDoc As New System.Xml.XmlDocument

        Dim oGSQL As New GSQL(Me.gsConexion)
        Dim sError As String = ""
        Dim oSQLcmd As SqlCommand
        Dim oParam As New System.Data.SqlClient.SqlParameter
        Dim sSQL As String
        Dim sxmlResp As String = ""
        Dim iTotal As Integer

        oSQLcmd = oGSQL.crearTransaccion(lFilasInsertadas, sError)
        If oSQLcmd Is Nothing = True Then
            oGSQL.closeConnection()
            Return Nothing
        End If

        sSQL = ""
        iTotal = 0
        oSQLcmd.Parameters.Clear()
        oSQLcmd.CommandType = CommandType.Text
        oSQLcmd.CommandText = "UPDATE ProyPagos SET XMLConceptos='" & Replace(sOtrosConceptos, "'", "''") & "', XMLDescuentos='" & Replace(sOtrosDescuentos, "'", "''") & "' WHERE Proyecto='" & Replace(sIdProyecto, "'", "''") & "'"

        oGSQL.sql_EjecutarProcedimientoXTransaccion(oSQLcmd, lFilasInsertadas, sError)

        If lFilasInsertadas = 0 Then

            oSQLcmd.Transaction.Commit()
            oSQLcmd.Connection.Close()
            xmlDocResult.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

        Else
            oSQLcmd.Transaction.Rollback()
            oSQLcmd.Connection.Close()

            xmlDocResult.LoadXml("<RESPUESTA><ERROR>" & lFilasInsertadas & "</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return xmlDocResult

    End Function
#End Region

End Class
