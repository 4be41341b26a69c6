Imports System.Xml
Imports PrisaDex.Katios
Imports System.Math
Imports System.Web
Imports System.Security.Cryptography

Imports System.Data.SqlClient

Partial Public Class FRNKatios

    Private Sub recorrerCuentasRecursivo(ByRef xNodeCuentas As XmlNode, ByVal xPuc As XmlDocument)
        Dim xAux As New XmlDocument
        Dim xNodeItemActual As XmlNode
        If xNodeCuentas.HasChildNodes Then
            For Each xNodeItemActual In xNodeCuentas.ChildNodes
                Call recorrerCuentasRecursivo(xNodeItemActual, xPuc)
                Call sumaNode(xNodeItemActual, xPuc)
            Next

        End If
    End Sub
    Private Sub sumaNode(ByRef xNode As XmlNode, ByVal xPuc As XmlDocument)

        Try
            Dim xSuma As Double = 0
            Dim xnodeMaestro As XmlAttribute
            Dim xnodeActual As XmlNode = Nothing
            For Each xnodeActual In xNode.ChildNodes
                xSuma = xSuma + xnodeActual.Attributes("Saldo").InnerText
            Next
            If Not xnodeActual Is Nothing Then
                xnodeMaestro = xPuc.CreateAttribute("Saldo")
                xnodeMaestro.Value = xSuma
                If Not xNode.Attributes("Saldo") Is Nothing Then
                    xNode.Attributes.Remove(xNode.Attributes("Saldo"))
                    xNode.Attributes.Append(xnodeMaestro)
                Else
                    xNode.Attributes.Append(xnodeMaestro)
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub
    Private Function renombrar(ByVal sNombre As String) As String
        Return sNombre.Replace("Cuentas", "CCuenta").Replace("IdCuenta", "Codigo").Replace("FechaInicial", "FechaActual").Replace("CuentaConversion", "Conver")
    End Function
    Private Function copiarRenombrado(ByVal xNodo As XmlNode, ByVal xDestino As XmlDocument) As XmlNode
        If xNodo.NodeType <> XmlNodeType.Element Then Return xDestino.ImportNode(xNodo, True)
        Dim xNuevo As XmlElement = xDestino.CreateElement(renombrar(xNodo.Name))
        For Each xAtr As XmlAttribute In xNodo.Attributes
            xNuevo.SetAttribute(renombrar(xAtr.Name), xAtr.Value)
        Next
        For Each xHijo As XmlNode In xNodo.ChildNodes
            xNuevo.AppendChild(copiarRenombrado(xHijo, xDestino))
        Next
        Return xNuevo
    End Function
    Private Function renombrarNodos(ByVal xOrigen As XmlDocument) As String
        If xOrigen.DocumentElement Is Nothing Then Return xOrigen.InnerXml
        Dim xDestino As New XmlDocument
        xDestino.AppendChild(copiarRenombrado(xOrigen.DocumentElement, xDestino))
        Return xDestino.OuterXml
    End Function
    Public Sub generarAtributos(ByVal xCategorAgrupadas As XmlDocument, ByVal sCat As String, ByVal xCategorSumadas As XmlDocument, ByRef xNodeCuentasSum As XmlNode, ByVal tipo As String)
        If xCategorAgrupadas.SelectSingleNode("/CATEGORIAS/GRUPO[@Categoria = '" & sCat & "']/@" & tipo) IsNot Nothing Then
            Dim sDat As String = xCategorAgrupadas.SelectSingleNode("/CATEGORIAS/GRUPO[@Categoria = '" & sCat & "']/@" & tipo).InnerText
            Dim _xnodoMaestro As XmlAttribute = xCategorSumadas.CreateAttribute(tipo)
            _xnodoMaestro.Value = sDat

            xNodeCuentasSum.Attributes.Append(_xnodoMaestro)
        End If

    End Sub
    ''' <param name="idKatios">Espacio de trabajo</param>
    Public Function getPUCCuentas(ByVal idKatios As String) As XmlDocument
        Dim sCod As String
        Dim xPucCuentas As New XmlDocument
        Dim xCategorSumadas As XmlDocument
        Dim xCategorAgrupadas As XmlDocument
        Dim xCategoriasNoIncluidas As XmlDocument
        Dim xNodeCuentas As XmlNode
        Dim xNodeCuentasSum As XmlNode
        xCategorAgrupadas = New XmlDocument()
        xCategorSumadas = New XmlDocument()
        xCategoriasNoIncluidas = New XmlDocument()
        xCategorSumadas.LoadXml("<CATEGORIAS> " & _
             "<GRUPO Categoria='130505' Nombre='Resumen Creditos' Tipo='CTE' Numero='0' FechaActual='2013-07-31T00:00:00' SaldoInicial='0.00' Moneda='COPESO' Conver='' UltTasa='0.00' NDoc='9000604691' Ref1='' Ref2='' Ref3='' Ref4='' Ref5='' Estado='Abierta' CtaContable='13050501'/> " & _
             "<GRUPO Categoria='949505' Nombre='Resumen Cartera Vendida' Tipo='CTE' Numero='0' FechaActual='2013-07-31T00:00:00' SaldoInicial='0.00' Moneda='COPESO' Conver='' UltTasa='0.00' NDoc='9000604691' Ref1='' Ref2='' Ref3='' Ref4='' Ref5='' Estado='Abierta' CtaContable='94950501'/> " & _
             "</CATEGORIAS>")
        ' recuperar puc
        xPucCuentas = get_Cuentas_PUC()

        '' traer cuentas maestra
        xCategoriasNoIncluidas.LoadXml(renombrarNodos(get_Cuentas_Categorias(xCategorSumadas)))

        '' traer cuentas sumadas
        xCategorAgrupadas.LoadXml(renombrarNodos(get_Cuentas_Sum_Categorias(xCategorSumadas)))

        For Each xNodeCuentas In xCategoriasNoIncluidas.SelectNodes("/RESPUESTA/CCuenta")
            sCod = Trim(xNodeCuentas.Attributes("Categoria").InnerText)
            If Not xPucCuentas.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCod & "']") Is Nothing Then
                xPucCuentas.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCod & "']").AppendChild(xPucCuentas.ImportNode(xNodeCuentas, True))
            End If
        Next
        For Each xNodeCuentasSum In xCategorAgrupadas.SelectNodes("/RESPUESTA/CCuenta")
            sCod = Trim(xNodeCuentasSum.Attributes("Categoria").InnerText)
            If Not xPucCuentas.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCod & "']") Is Nothing Then
                generarAtributos(xCategorSumadas, sCod, xCategorAgrupadas, xNodeCuentasSum, "Nombre")
                generarAtributos(xCategorSumadas, sCod, xCategorAgrupadas, xNodeCuentasSum, "Tipo")
                generarAtributos(xCategorSumadas, sCod, xCategorAgrupadas, xNodeCuentasSum, "FechaActual")
                generarAtributos(xCategorSumadas, sCod, xCategorAgrupadas, xNodeCuentasSum, "Moneda")
                generarAtributos(xCategorSumadas, sCod, xCategorAgrupadas, xNodeCuentasSum, "Conver")
                generarAtributos(xCategorSumadas, sCod, xCategorAgrupadas, xNodeCuentasSum, "UltTasa")
                generarAtributos(xCategorSumadas, sCod, xCategorAgrupadas, xNodeCuentasSum, "NDoc")
                generarAtributos(xCategorSumadas, sCod, xCategorAgrupadas, xNodeCuentasSum, "Ref1")
                generarAtributos(xCategorSumadas, sCod, xCategorAgrupadas, xNodeCuentasSum, "Ref2")
                generarAtributos(xCategorSumadas, sCod, xCategorAgrupadas, xNodeCuentasSum, "Ref3")
                generarAtributos(xCategorSumadas, sCod, xCategorAgrupadas, xNodeCuentasSum, "Ref4")
                generarAtributos(xCategorSumadas, sCod, xCategorAgrupadas, xNodeCuentasSum, "Ref5")
                generarAtributos(xCategorSumadas, sCod, xCategorAgrupadas, xNodeCuentasSum, "Estado")
                generarAtributos(xCategorSumadas, sCod, xCategorAgrupadas, xNodeCuentasSum, "CtaContable")
                xPucCuentas.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCod & "']").AppendChild(xPucCuentas.ImportNode(xNodeCuentasSum, True))
            End If
        Next

        recorrer_Sumar_Cuentas(idKatios, xPucCuentas)

        Return xPucCuentas
    End Function

    Public Function get_Cuentas_Sum_Categorias(ByVal xCategoriasNoIncluidas As XmlDocument) As XmlDocument

        Dim bPrimera As Boolean
        Dim gCCDatos As New GSQL(gsConexion)
        Dim xFC_Reporte As New XmlDocument
        Dim sSubCadena As String = ""
        bPrimera = True
        For Each xCat As XmlNode In xCategoriasNoIncluidas.SelectNodes("CATEGORIAS/GRUPO")
            If bPrimera Then
                sSubCadena = sSubCadena & "Categoria ='" & xCat.Attributes("Categoria").InnerText & "' "
                bPrimera = False
            Else
                sSubCadena = sSubCadena & " OR Categoria ='" & xCat.Attributes("Categoria").InnerText & "' "
            End If

        Next
        Dim suQuery As String = "SELECT top 100 SUM(SALDO) AS Saldo, Categoria FROM Cuentas with(nolock) WHERE (" & sSubCadena & ") AND IdKatios= '" & gsIdKatios & "' GROUP BY Categoria  FOR XML AUTO, TYPE "


        Dim lRows As Long, sError As String

        xFC_Reporte = gCCDatos.sql_SeleccionRegistrosXML(suQuery, lRows, sError)

        Return xFC_Reporte

    End Function
    Public Function get_Cuentas_Categorias(ByVal xCategoriasNoIncluidas As XmlDocument) As XmlDocument

        Dim xFC_Reporte As New XmlDocument
        Dim gCCDatos As New GSQL(gsConexion)
        Dim lRows As Long, sError As String
        Dim sSubCadena As String = ""
        For Each xCat As XmlNode In xCategoriasNoIncluidas.SelectNodes("CATEGORIAS/GRUPO")
            sSubCadena = sSubCadena & " AND cue.Categoria <>'" & xCat.Attributes("Categoria").InnerText & "' "
        Next
        sSubCadena = sSubCadena & " AND cue.Categoria <>''"
        Dim suQuery As String = "SELECT TOP 100 cue.*, ISNULL(dp.IDPuente,'-1') AS IdPuente FROM Cuentas cue WITH(NOLOCK) LEFT JOIN DetallePuente dp WITH(NOLOCK) ON dp.IdKatios = cue.Idkatios AND dp.IDCuenta = cue.IdCuenta WHERE cue.IdKatios= '" & gsIdKatios & "' " & sSubCadena & " FOR XML RAW('Cuentas'), TYPE "


        xFC_Reporte = gCCDatos.sql_SeleccionRegistrosXML(suQuery, lRows, sError)

        Return xFC_Reporte

    End Function
    Public Function get_Cuentas_PUC() As XmlDocument
        Dim lRows As Long
        Dim gCCDatos As New GSQL(gsConexion)
        Dim gQuery As String

        Dim xRes As New XmlDocument

        gQuery = "Select Nivel as tag, pre as parent, Clase as [Clase!1!Codigo], Descripcion as [Clase!1!Nombre], "
        gQuery = gQuery & " rtrim(clase)  as [Clase!1!CodCompleto], Nombre1  as [Clase!1!Nombre1] , Nombre2  as [Clase!1!Nombre2] ,Grupo as [Grupo!2!Codigo], Descripcion as [Grupo!2!Nombre], "
        gQuery = gQuery & " rtrim(clase) +rtrim(grupo) as [Grupo!2!CodCompleto], Nombre1 as [Grupo!2!Nombre1], Nombre2 as [Grupo!2!Nombre2], Cuenta as [Cuenta!3!Codigo], "
        gQuery = gQuery & " rtrim(clase) +rtrim(grupo) + rtrim(cuenta) as [Cuenta!3!CodCompleto], Nombre1 as [Cuenta!3!Nombre1], Nombre2 as [Cuenta!3!Nombre2],"
        gQuery = gQuery & " Descripcion as [Cuenta!3!Nombre], SubCuenta as [SubCuenta!4!Codigo], "
        gQuery = gQuery & " rtrim(clase) +rtrim(grupo) + rtrim(cuenta) + + "
        gQuery = gQuery & " rtrim(subcuenta) as [SubCuenta!4!CodCompleto],Nombre1 as [SubCuenta!4!Nombre1], Nombre2 as [SubCuenta!4!Nombre2], Descripcion as [SubCuenta!4!Nombre], "
        gQuery = gQuery & " 0 AS [SubCuenta!4!Saldo] "
        gQuery = gQuery & " from PUC1 where Nombre = '" & gsIdKatios & "' order by clase, grupo, cuenta for xml EXPLICIT"

        Dim sError As String

        xRes = gCCDatos.sql_SeleccionRegistros(gQuery, lRows, sError)

        Return xRes

    End Function

    Public Function TraerValoresGenericos(ByVal IdTabla As String) As String
        Dim lRows As Long
        Dim sRespuesta As String = ""
        Dim xmlResultado As New XmlDocument
        Dim sRes As String = ""
        Dim gGerDatos As New GSQL(gsConexion)
        Dim sErr As String
        Dim gQuery As String = " SELECT TABLA,DESCRIPCION,VALOR,ISNULL(FILTRO,'') as FILTRO , QUERY from  CONTROLBUSQUEDA where ID ='" & Replace(IdTabla, "'", "''") & "' AND IDKATIOS=  '" & gsIdKatios & "' FOR XML AUTO,TYPE"
        xmlResultado = gGerDatos.sql_SeleccionRegistrosXML(gQuery, lRows, sErr)
        If Not xmlResultado.SelectSingleNode("RESPUESTA/CONTROLBUSQUEDA") Is Nothing Then
            sRespuesta = xmlResultado.SelectSingleNode("RESPUESTA/CONTROLBUSQUEDA").Attributes("TABLA").InnerText.Trim
            If Not xmlResultado.SelectSingleNode("RESPUESTA/CONTROLBUSQUEDA").Attributes("DESCRIPCION") Is Nothing Then
                sRespuesta = sRespuesta & "*" & xmlResultado.SelectSingleNode("RESPUESTA/CONTROLBUSQUEDA").Attributes("DESCRIPCION").InnerText.Trim
                sRespuesta = sRespuesta & "*" & xmlResultado.SelectSingleNode("RESPUESTA/CONTROLBUSQUEDA").Attributes("VALOR").InnerText.Trim
                sRespuesta = sRespuesta & "*" & xmlResultado.SelectSingleNode("RESPUESTA/CONTROLBUSQUEDA").Attributes("FILTRO").InnerText.Trim
                sRespuesta = sRespuesta & "*"
            Else
                sRespuesta = sRespuesta & "*"
                sRespuesta = sRespuesta & "*"
                sRespuesta = sRespuesta & "*"
                sRespuesta = sRespuesta & "*" & xmlResultado.SelectSingleNode("RESPUESTA/CONTROLBUSQUEDA").Attributes("QUERY").InnerText.Trim

            End If
        End If

        Return sRespuesta
    End Function
    Public Function ejecutarQueryGenerico(ByVal sQuery As String, Optional ByVal tipo As String = "1", Optional ByVal respuesta As String = "0") As Object
        Dim sRespuesta As String = Nothing
        Dim lRows As Long
        Dim sRes As String
        Dim xmlResultado As New XmlDocument
        Dim gGerDatos As New GSQL(gsConexion)
        Dim sErr As String
        sRespuesta = sQuery
        If tipo = "1" Then
            xmlResultado = gGerDatos.sql_SeleccionRegistrosXML(sRespuesta, lRows, sErr)
            If respuesta = 1 Then
                xmlResultado = New XmlDocument
                xmlResultado.LoadXml("<RESPUESTA><ERROR>" & lRows & "</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(sErr) & "</DESCRIPCION></RESPUESTA>")
            End If
            gGerDatos.closeConnection()
            Return xmlResultado
        Else
            sRes = gGerDatos.sql_SeleccionValor(sRespuesta, lRows, sErr)
            gGerDatos.closeConnection()
            Return sRes
        End If
    End Function
    Public Function buscadorGenericoGetFiltrosUsuario(ByVal sTDoc As String, ByVal sNDoc As String, ByVal sPERFiltros As String, ByVal sIdControl As String) As XmlDocument

        Dim _lIDMotor As Long
        Dim xRespuesta As XmlDocument
        Dim xConsulta As New XmlDocument
        Dim oDataManager As New GSQL(gsConexion)
        Dim cmComandoSql As SqlCommand
        Dim prmDinamico As New SqlParameter
        Dim sError As String = String.Empty

        cmComandoSql = oDataManager.crearComando(_lIDMotor, sError)

        If cmComandoSql Is Nothing Then
            oDataManager.closeConnection()
            Return Nothing
        End If
        cmComandoSql.CommandType = CommandType.StoredProcedure
        cmComandoSql.CommandText = "SP_GetFiltrosGenericoUsuario"
        prmDinamico = cmComandoSql.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        prmDinamico.Value = gsIdKatios

        prmDinamico = cmComandoSql.Parameters.Add("@TDoc", SqlDbType.VarChar)
        prmDinamico.Value = sTDoc

        prmDinamico = cmComandoSql.Parameters.Add("@NDoc", SqlDbType.VarChar)
        prmDinamico.Value = sNDoc

        prmDinamico = cmComandoSql.Parameters.Add("@NomPerfil", SqlDbType.VarChar)
        prmDinamico.Value = sPERFiltros

        prmDinamico = cmComandoSql.Parameters.Add("@IdControl", SqlDbType.VarChar)
        prmDinamico.Value = sIdControl

        xRespuesta = New XmlDocument

        xRespuesta = oDataManager.sql_SeleccionRegistrosXMLExplicit(cmComandoSql, _lIDMotor, sError, True)
        If _lIDMotor <> 0 Then
            xRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>ERROR EJECUTANDO BUSQUEDA GENERICA</DESCRIPCION></RESPUESTA>")
        End If

        Return xRespuesta

    End Function
    Public Function buscadorGenericoGetFiltros(ByVal sIdControl As String) As XmlDocument

        Dim _lIDMotor As Long
        Dim xRespuesta As XmlDocument
        Dim xConsulta As New XmlDocument
        Dim oDataManager As New GSQL(gsConexion)
        Dim cmComandoSql As SqlCommand
        Dim prmDinamico As New SqlParameter
        Dim sError As String = String.Empty

        cmComandoSql = oDataManager.crearComando(_lIDMotor, sError)
        If cmComandoSql Is Nothing Then
            oDataManager.closeConnection()
            Return Nothing
        End If

        cmComandoSql.CommandType = CommandType.StoredProcedure
        cmComandoSql.CommandText = "SP_GetFiltrosGenerico"
        prmDinamico = cmComandoSql.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        prmDinamico.Value = gsIdKatios

        prmDinamico = cmComandoSql.Parameters.Add("@IdControl", SqlDbType.VarChar)
        prmDinamico.Value = sIdControl

        xRespuesta = New XmlDocument

        xRespuesta = oDataManager.sql_SeleccionRegistrosXMLExplicit(cmComandoSql, _lIDMotor, sError, True)
        If _lIDMotor <> 0 Then
            xRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>ERROR EJECUTANDO BUSQUEDA GENERICA</DESCRIPCION></RESPUESTA>")
        End If

        Return xRespuesta

    End Function
    Public Function addFiltroGenericoAvanzado(ByVal sIdFiltro As String, ByVal sTDoc As String, ByVal sNDoc As String, ByVal isNombreFiltro As String _
                                              , ByVal isDescripcionFiltro As String, ByVal xXmlFiltro As XmlDocument) As XmlDocument

        Dim bRes, bError As Boolean
        Dim xRespuesta As New XmlDocument
        Dim gCDatos As New GSQL(gsConexion)
        Dim prmDinamico As New SqlParameter


        Dim cmComandoSql As SqlCommand
        Dim lIdMotor As Long
        Dim sMsgError As String

        '>>>>>>>>>>>>>>>validar parametros<<<<<<<<<<
        cmComandoSql = gCDatos.crearTransaccion(lIdMotor, sMsgError)

        If cmComandoSql Is Nothing Then
            gCDatos.closeConnection()
            Return Nothing
        End If
        If sIdFiltro.Trim.Equals(String.Empty) Then
            Dim salida As String = get_CtivoFondondeador("10015", cmComandoSql)
            sIdFiltro = salida.Split("-").GetValue(1)
        End If

        cmComandoSql.CommandType = CommandType.StoredProcedure
        cmComandoSql.CommandText = "SP_ADDMODFilGenAvz"

        prmDinamico = cmComandoSql.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        prmDinamico.Value = Idkatios

        prmDinamico = cmComandoSql.Parameters.Add("@IdFiltro", SqlDbType.VarChar)
        prmDinamico.Value = sIdFiltro

        prmDinamico = cmComandoSql.Parameters.Add("@TDoc", SqlDbType.VarChar)
        prmDinamico.Value = sTDoc

        prmDinamico = cmComandoSql.Parameters.Add("@NDoc", SqlDbType.VarChar)
        prmDinamico.Value = sNDoc

        prmDinamico = cmComandoSql.Parameters.Add("@NomFiltro", SqlDbType.VarChar)
        prmDinamico.Value = isNombreFiltro

        prmDinamico = cmComandoSql.Parameters.Add("@DescFiltro", SqlDbType.VarChar)
        prmDinamico.Value = isDescripcionFiltro

        prmDinamico = cmComandoSql.Parameters.Add("@Filtro", SqlDbType.Xml)
        prmDinamico.Value = xXmlFiltro.OuterXml

        bError = gCDatos.sql_EjecutarProcedimientoXTransaccion(cmComandoSql, lIdMotor, sMsgError)
        If lIdMotor = 0 Then

            cmComandoSql.Transaction.Commit()
            gCDatos.closeConnection()
            xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><IDFILTRO>" & sIdFiltro & "</IDFILTRO></RESPUESTA>")


        Else
            cmComandoSql.Transaction.Rollback()
            gCDatos.closeConnection()
            xRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lIdMotor & sMsgError) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return xRespuesta


    End Function
    Public Function buscadorGenericoFiltrosBuscar(ByVal sIdControl As String, ByVal sTextoABuscar As String, ByVal sWhere As String) As XmlDocument

        Dim _lIDMotor As Long
        Dim xRespuesta As XmlDocument
        Dim xConsulta As New XmlDocument
        Dim oDataManager As New GSQL(gsConexion)
        Dim cmComandoSql As SqlCommand
        Dim prmDinamico As New SqlParameter
        Dim sError As String = String.Empty

        cmComandoSql = oDataManager.crearComando(_lIDMotor, sError)

        If cmComandoSql Is Nothing Then
            oDataManager.closeConnection()
            Return Nothing
        End If

        cmComandoSql.CommandType = CommandType.StoredProcedure
        cmComandoSql.CommandText = "SP_BuscadorGenerico"
        prmDinamico = cmComandoSql.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        prmDinamico.Value = gsIdKatios

        prmDinamico = cmComandoSql.Parameters.Add("@IdControl", SqlDbType.VarChar)
        prmDinamico.Value = sIdControl

        prmDinamico = cmComandoSql.Parameters.Add("@TextoABuscar", SqlDbType.VarChar)
        prmDinamico.Value = sTextoABuscar

        prmDinamico = cmComandoSql.Parameters.Add("@WhereIn", SqlDbType.VarChar)
        prmDinamico.Value = sWhere

        xRespuesta = New XmlDocument

        xRespuesta = oDataManager.sql_SeleccionRegistrosXMLExplicit(cmComandoSql, _lIDMotor, sError, True)
        If _lIDMotor <> 0 Then
            xRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>ERROR EJECUTANDO BUSQUEDA GENERICA</DESCRIPCION></RESPUESTA>")
        End If

        Return xRespuesta

    End Function
    Public Function PortalTraerGenerico(ByVal IdTabla As String, ByVal texto As String, ByVal sData1 As String) As XmlDocument
        Try
            Dim lrows As Long
            Dim serr As String
            Dim sNomTabla As String
            Dim sNomCampoDescripcion As String
            Dim sNomCampoValor As String
            Dim sQuery As String = Nothing
            Dim sQueryBase As String
            Dim sNomFiltro As String
            Dim xRespuesta_ As New XmlDocument
            Dim gDatos As New GSQL(gsConexion)
            Dim sQueryGenerico As String = TraerValoresGenericos(IdTabla)
            Dim sTexto As String = Replace(texto, "'", "''")
            Dim sDato1 As String = Replace(sData1, "'", "''")
            sNomTabla = sQueryGenerico.Split("*")(0)
            sNomCampoDescripcion = sQueryGenerico.Split("*")(1)
            sNomCampoValor = sQueryGenerico.Split("*")(2)
            sNomFiltro = sQueryGenerico.Split("*")(3)
            sQueryBase = sQueryGenerico.Split("*")(4)
            Dim filtro As String = String.Empty
            If sNomCampoDescripcion = String.Empty AndAlso sNomCampoValor = String.Empty Then

                sQuery = sQueryBase.Replace("?", sTexto).Replace("#", gsIdKatios)
                If (Not sData1.Trim = "") Then
                    sQuery = sQueryBase.Replace("?", sTexto).Replace("#", gsIdKatios).Replace("&", sDato1)
                End If
                xRespuesta_ = gDatos.sql_SeleccionRegistrosXML(sQuery, lrows, serr)


            Else

                If sNomFiltro <> String.Empty Then
                    filtro = filtro & "AND ("
                    Dim valores() As String = sNomFiltro.Split(",")
                    For Each campo As String In valores
                        filtro = filtro & campo & " LIKE '%" & sTexto & "%' OR "
                    Next
                    filtro = filtro.Substring(0, filtro.Length - 3)
                    filtro = filtro & ")"
                End If


                If IdTabla = "150" And Not sData1 = "" Then
                    filtro = filtro & " AND CAST(Productos AS VARCHAR(MAX)) LIKE '%""" & sDato1 & """%'"
                End If
                sQuery = "SELECT " & sNomCampoDescripcion & " As descrip," & sNomCampoValor & " As valor FROM " & sNomTabla & " As NomTabla WITH(NOLOCK) WHERE IDKATIOS='" & gsIdKatios & "' " & filtro & " FOR XML AUTO,TYPE"
                xRespuesta_ = gDatos.sql_SeleccionRegistrosXML(sQuery, lrows, serr)
            End If

            Return xRespuesta_
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
