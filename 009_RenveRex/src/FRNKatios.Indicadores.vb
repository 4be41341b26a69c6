Imports System.Xml
Imports RenveRex.F
Imports PrisaDex.E

Partial Public Class FRNKatios

#Region "Indicadores"
    Public Function addIndicador(ByVal tipoIndicador As String, ByVal sIndicador As String) As XmlDocument
        Dim verificando As Boolean
        Dim cantidad As String = 0
        Dim nerror As Long
        Dim derror As String
        Dim xmlDatosPagare As New XmlDocument()
        xmlDatosPagare.LoadXml(sIndicador)

        Dim strEmpresaBD As String = getEmpresaBDat()
        Dim gsql As New GSQL(strEmpresaBD)
        Dim strSQL As String
        Dim sTabla As String = ""

        If tipoIndicador.Trim.Equals("FSCD") Then
            sTabla = "TBL_INDXVALOR"
        Else
            If tipoIndicador.Trim.Equals("USURA") Then
                sTabla = "Usura"
            Else
                If tipoIndicador.Trim.Equals("DTF") Then
                    sTabla = "DTFHISTORICO"
                Else
                    sTabla = "NULL"
                End If
            End If
        End If

        If (Not sTabla.Trim.Equals("NULL")) Then
            'VERIFICAR QUE LAS FECHAS ESTEN DENTRO DE UN RANGO YA DEFINIDO
            If (Not tipoIndicador.Trim.Equals("FSCD")) Then
                strSQL = "SELECT COUNT(1) AS Cantidad FROM " & sTabla & " WITH(NOLOCK) WHERE  '" & Replace(xmlDatosPagare.SelectSingleNode("//FechaI").InnerText, "'", "''") & "' BETWEEN FechaI AND FechaF AND IdLorrinix='" & Idkatios & "'"
                cantidad = gsql.sql_SeleccionValor(strSQL, nerror, derror)

                If nerror = 0 Then
                    If Not cantidad.Trim.Equals("0") Then
                        Dim xml As New XmlDocument
                        xml.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Fecha Inicial ya existe en BD</DESCRIPCION></RESPUESTA>")
                        Return xml
                    End If
                Else
                    Dim xml As New XmlDocument
                    xml.LoadXml("<RESPUESTA><ERROR>" & nerror & "</ERROR><DESCRIPCION>" & derror & "</DESCRIPCION></RESPUESTA>")
                    Return xml
                End If

                strSQL = "SELECT COUNT(1) AS Cantidad FROM " & sTabla & " WITH(NOLOCK) WHERE '" & Replace(xmlDatosPagare.SelectSingleNode("//FechaF").InnerText, "'", "''") & "' BETWEEN FechaI AND FechaF AND IdLorrinix='" & Idkatios & "'"
                cantidad = gsql.sql_SeleccionValor(strSQL, nerror, derror)

                If nerror = 0 Then
                    If Not cantidad.Trim.Equals("0") Then
                        Dim xml As New XmlDocument
                        xml.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Fecha Final ya existe en BD</DESCRIPCION></RESPUESTA>")
                        Return xml
                    End If
                Else
                    Dim xml As New XmlDocument
                    xml.LoadXml("<RESPUESTA><ERROR>" & nerror & "</ERROR><DESCRIPCION>" & derror & "</DESCRIPCION></RESPUESTA>")
                    Return xml
                End If

                strSQL = "SELECT COUNT(1) AS Cantidad FROM TBL_INDXVALOR WITH(NOLOCK) WHERE  '" & Replace(xmlDatosPagare.SelectSingleNode("//FechaI").InnerText, "'", "''") & "' BETWEEN VigenciaI AND VigenciaF AND IdLorrinix='" & Idkatios & "' AND Indicador='" & tipoIndicador & "' "
                cantidad = gsql.sql_SeleccionValor(strSQL, nerror, derror)

                If nerror = 0 Then
                    If Not cantidad.Trim.Equals("0") Then
                        Dim xml As New XmlDocument
                        xml.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Fecha Inicial ya existe en BD</DESCRIPCION></RESPUESTA>")
                        Return xml
                    End If
                Else
                    Dim xml As New XmlDocument
                    xml.LoadXml("<RESPUESTA><ERROR>" & nerror & "</ERROR><DESCRIPCION>" & derror & "</DESCRIPCION></RESPUESTA>")
                    Return xml
                End If

                strSQL = "SELECT COUNT(1) AS Cantidad FROM TBL_INDXVALOR WITH(NOLOCK) WHERE '" & Replace(xmlDatosPagare.SelectSingleNode("//FechaF").InnerText, "'", "''") & "' BETWEEN VigenciaI AND VigenciaF AND IdLorrinix='" & Idkatios & "' AND Indicador='" & tipoIndicador & "' "
                cantidad = gsql.sql_SeleccionValor(strSQL, nerror, derror)

                If nerror = 0 Then
                    If Not cantidad.Trim.Equals("0") Then
                        Dim xml As New XmlDocument
                        xml.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Fecha Final ya existe en BD</DESCRIPCION></RESPUESTA>")
                        Return xml
                    End If
                Else
                    Dim xml As New XmlDocument
                    xml.LoadXml("<RESPUESTA><ERROR>" & nerror & "</ERROR><DESCRIPCION>" & derror & "</DESCRIPCION></RESPUESTA>")
                    Return xml
                End If

                'PARA LOS INDICADORES DTF Y USURA

                strSQL = "SELECT COUNT(1) AS Cantidad FROM TBL_INDXVALOR WITH(NOLOCK) WHERE CODIGO='" & Replace(xmlDatosPagare.SelectSingleNode("//Codigo").InnerText, "'", "''") & "' AND IdLorrinix='" & Idkatios & "' AND Indicador='" & tipoIndicador & "' "
                cantidad = gsql.sql_SeleccionValor(strSQL, nerror, derror)

                If nerror = 0 Then
                    If Not cantidad.Trim.Equals("0") Then
                        Dim xml As New XmlDocument
                        xml.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Codigo ya existe en BD</DESCRIPCION></RESPUESTA>")
                        Return xml
                    End If
                Else
                    Dim xml As New XmlDocument
                    xml.LoadXml("<RESPUESTA><ERROR>" & nerror & "</ERROR><DESCRIPCION>" & derror & "</DESCRIPCION></RESPUESTA>")
                    Return xml
                End If

                strSQL = "INSERT INTO " & sTabla & " (IdLorrinix, FechaI, FechaF, Valor) VALUES ("
                strSQL = strSQL & "'" & Idkatios & "', "
                strSQL = strSQL & "'" & Replace(xmlDatosPagare.SelectSingleNode("//FechaI").InnerText, "'", "''") & "', "
                strSQL = strSQL & "'" & Replace(xmlDatosPagare.SelectSingleNode("//FechaF").InnerText, "'", "''") & "', "
                strSQL = strSQL & "'" & Replace(xmlDatosPagare.SelectSingleNode("//Valor").InnerText, "'", "''") & "')"

                Dim oCmdTrx As SqlClient.SqlCommand = gsql.crearTransaccion(nerror, derror)
                verificando = oCmdTrx IsNot Nothing AndAlso gsql.SQL_EjecutaSentencia(strSQL, oCmdTrx, nerror, derror)


                If verificando Then
                    strSQL = "INSERT INTO TBL_INDXVALOR (IdLorrinix, Indicador, Codigo, VigenciaI, VigenciaF, ValorN1) VALUES ("
                    strSQL = strSQL & "'" & Idkatios & "', "
                    strSQL = strSQL & "'" & tipoIndicador & "', "
                    strSQL = strSQL & "'" & Replace(xmlDatosPagare.SelectSingleNode("//Codigo").InnerText, "'", "''") & "', "
                    strSQL = strSQL & "'" & Replace(xmlDatosPagare.SelectSingleNode("//FechaI").InnerText, "'", "''") & "', "
                    strSQL = strSQL & "'" & Replace(xmlDatosPagare.SelectSingleNode("//FechaF").InnerText, "'", "''") & "', "
                    strSQL = strSQL & "'" & Replace(xmlDatosPagare.SelectSingleNode("//Valor").InnerText, "'", "''") & "')"
                    verificando = gsql.SQL_EjecutaSentencia(strSQL, oCmdTrx, nerror, derror)
                    If verificando Then
                        oCmdTrx.Transaction.Commit()
                        gsql.closeConnection()
                        Dim xml As New XmlDocument
                        xml.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                        Return xml
                    Else
                        deshacerTransaccion(oCmdTrx)
                        Dim xml As New XmlDocument
                        xml.LoadXml("<RESPUESTA><ERROR>" & nerror & "</ERROR><DESCRIPCION>" & derror & "</DESCRIPCION></RESPUESTA>")
                        Return xml
                    End If
                Else
                    deshacerTransaccion(oCmdTrx)
                    Dim xml As New XmlDocument
                    xml.LoadXml("<RESPUESTA><ERROR>" & nerror & "</ERROR><DESCRIPCION>" & derror & "</DESCRIPCION></RESPUESTA>")
                    Return xml
                End If

            Else
                'PARA EL FSCD

                strSQL = "SELECT COUNT(1) AS Cantidad FROM " & sTabla & " WITH(NOLOCK) WHERE  '" & Replace(xmlDatosPagare.SelectSingleNode("//FechaI").InnerText, "'", "''") & "' BETWEEN VigenciaI AND VigenciaF AND IdLorrinix='" & Idkatios & "' AND Indicador='" & tipoIndicador & "' "
                cantidad = gsql.sql_SeleccionValor(strSQL, nerror, derror)

                If nerror = 0 Then
                    If Not cantidad.Trim.Equals("0") Then
                        Dim xml As New XmlDocument
                        xml.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Fecha Inicial ya existe en BD</DESCRIPCION></RESPUESTA>")
                        Return xml
                    End If
                Else
                    Dim xml As New XmlDocument
                    xml.LoadXml("<RESPUESTA><ERROR>" & nerror & "</ERROR><DESCRIPCION>" & derror & "</DESCRIPCION></RESPUESTA>")
                    Return xml
                End If

                strSQL = "SELECT COUNT(1) AS Cantidad FROM " & sTabla & " WITH(NOLOCK) WHERE '" & Replace(xmlDatosPagare.SelectSingleNode("//FechaF").InnerText, "'", "''") & "' BETWEEN VigenciaI AND VigenciaF AND IdLorrinix='" & Idkatios & "' AND Indicador='" & tipoIndicador & "' "
                cantidad = gsql.sql_SeleccionValor(strSQL, nerror, derror)

                If nerror = 0 Then
                    If Not cantidad.Trim.Equals("0") Then
                        Dim xml As New XmlDocument
                        xml.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Fecha Final ya existe en BD</DESCRIPCION></RESPUESTA>")
                        Return xml
                    End If
                Else
                    Dim xml As New XmlDocument
                    xml.LoadXml("<RESPUESTA><ERROR>" & nerror & "</ERROR><DESCRIPCION>" & derror & "</DESCRIPCION></RESPUESTA>")
                    Return xml
                End If

                strSQL = "SELECT COUNT(1) AS Cantidad FROM TBL_INDXVALOR WITH(NOLOCK) WHERE CODIGO='" & Replace(xmlDatosPagare.SelectSingleNode("//Codigo").InnerText, "'", "''") & "' AND IdLorrinix='" & Idkatios & "' AND Indicador='" & tipoIndicador & "' "
                cantidad = gsql.sql_SeleccionValor(strSQL, nerror, derror)

                If nerror = 0 Then
                    If Not cantidad.Trim.Equals("0") Then
                        Dim xml As New XmlDocument
                        xml.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Codigo ya existe en BD</DESCRIPCION></RESPUESTA>")
                        Return xml
                    End If
                Else
                    Dim xml As New XmlDocument
                    xml.LoadXml("<RESPUESTA><ERROR>" & nerror & "</ERROR><DESCRIPCION>" & derror & "</DESCRIPCION></RESPUESTA>")
                    Return xml
                End If

                strSQL = "INSERT INTO TBL_INDXVALOR (IdLorrinix, Indicador, Codigo, VigenciaI, VigenciaF, ValorN1) VALUES ("
                strSQL = strSQL & "'" & Idkatios & "', "
                strSQL = strSQL & "'" & tipoIndicador & "', "
                strSQL = strSQL & "'" & Replace(xmlDatosPagare.SelectSingleNode("//Codigo").InnerText, "'", "''") & "', "
                strSQL = strSQL & "'" & Replace(xmlDatosPagare.SelectSingleNode("//FechaI").InnerText, "'", "''") & "', "
                strSQL = strSQL & "'" & Replace(xmlDatosPagare.SelectSingleNode("//FechaF").InnerText, "'", "''") & "', "
                strSQL = strSQL & "'" & Replace(xmlDatosPagare.SelectSingleNode("//Valor").InnerText, "'", "''") & "')"

                verificando = gsql.SQL_EjecutaSentencia(strSQL, nerror, derror)

                If verificando Then
                    Dim xml As New XmlDocument
                    xml.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                    Return xml

                Else
                    Dim xml As New XmlDocument
                    xml.LoadXml("<RESPUESTA><ERROR>" & nerror & "</ERROR><DESCRIPCION>" & derror & "</DESCRIPCION></RESPUESTA>")
                    Return xml
                End If

            End If

        End If

        Dim xmlNoValido As New XmlDocument
        xmlNoValido.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Tipo de indicador no valido</DESCRIPCION></RESPUESTA>")
        Return xmlNoValido
    End Function
    Public Function getIndicador(ByVal tipoIndicador As String) As XmlDocument
        Dim strEmpresaBD As String = getEmpresaBDat()
        Dim gsql As New GSQL(strEmpresaBD)
        Dim sqlConsulta As String
        Dim xmlIndicadores As New XmlDocument()

        Dim nerror As Long
        Dim derror As String

        sqlConsulta = "SELECT TOP 1000 ISNULL(IDKATIOS, '') as IDKATIOS, "
        sqlConsulta = sqlConsulta & "ISNULL(INDICADOR, '') as INDICADOR, "
        sqlConsulta = sqlConsulta & "ISNULL(CODIGO, -1) as CODIGO, "
        sqlConsulta = sqlConsulta & "ISNULL(VIGENCIAI, '') as FECHAI, "
        sqlConsulta = sqlConsulta & "ISNULL(VIGENCIAF, '') as FECHAF, "
        sqlConsulta = sqlConsulta & "ISNULL(VALORN1, 0) as VALOR "
        sqlConsulta = sqlConsulta & "FROM TBL_INDXVALOR WITH(NOLOCK) "
        sqlConsulta = sqlConsulta & "WHERE IdLorrinix = '" & Idkatios & "' AND INDICADOR = '" & Replace(tipoIndicador, "'", "''") & "' "
        sqlConsulta = sqlConsulta & "FOR XML AUTO, TYPE "
        xmlIndicadores = gsql.sql_SeleccionRegistrosXML(sqlConsulta, nerror, derror)
        If nerror <> 0 AndAlso nerror <> 1 Then
            xmlIndicadores = New XmlDocument()
            xmlIndicadores.LoadXml("<RESPUESTA><ERROR>" & nerror & "</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(derror) & "</DESCRIPCION></RESPUESTA>")
        End If

        Try
            gsql.closeConnection()
            gsql = Nothing
        Catch ex As Exception

        End Try
        Return xmlIndicadores
    End Function
#End Region

End Class
