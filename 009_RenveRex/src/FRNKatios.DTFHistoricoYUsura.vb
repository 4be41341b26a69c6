Partial Public Class FRNKatios

    Public Function UPDOficinas(ByVal sOficinas As String) As System.Xml.XmlDocument
        Dim lContinua As Long
        Dim bResultado As Boolean
        Dim sSQL, sMsgError As String
        Dim MDRespuesta As New System.Xml.XmlDocument
        Dim sValor As String = String.Empty
        Dim XMLOficina As New System.Xml.XmlDocument

        XMLOficina.LoadXml(sOficinas)
        Dim sData As String
        sData = getEmpresaBDat()
        Dim sql As New GSQL(sData)

        If XMLOficina.SelectSingleNode("/RESPUESTA/OFCodigo") IsNot Nothing AndAlso XMLOficina.SelectSingleNode("/RESPUESTA/OFEstado") IsNot Nothing AndAlso Not XMLOficina.SelectSingleNode("/RESPUESTA/OFEstado").InnerText = String.Empty AndAlso Not CBool(XMLOficina.SelectSingleNode("/RESPUESTA/OFEstado").InnerText) Then
            'Se valida la inactivacion de Oficinas con Usuarios o Comerciales asociados
            sSQL = " select count(*) from Oficinas ofi "
            sSQL &= " left join usuariossistema us with(nolock) on ofi.OFCODIGO=us.OFICINA and ofi.IdKatios=us.IdKatios "
            sSQL &= " left join oficinasxusuario oxu with(nolock) on ofi.OFCODIGO=oxu.OFCODIGO and ofi.IdKatios=oxu.IdKatios "
            sSQL &= " left join comerciales cmr with(nolock) on ofi.OFCODIGO=cmr.codOficina and ofi.IdKatios=cmr.IdKatios "
            sSQL &= " left join oficinaxcomercial oxc with(nolock) on ofi.OFCODIGO=oxc.OFCODIGO and ofi.IdKatios=oxc.IdKatios"
            sSQL &= " where ofi.ofcodigo='" & XMLOficina.SelectSingleNode("/RESPUESTA/OFCodigo").InnerText.Trim().Replace("'", "''") & "' and (us.OFICINA is not null " _
                    & " or oxu.OFCODIGO is not null or cmr.codOficina is not null or oxc.OFCODIGO is not null) and ofi.IdKatios='" & gsIdKatios.Trim() & "'"
            sValor = sql.sql_SeleccionValor(sSQL, lContinua, sMsgError)
            If CInt(sValor) > 0 Then
                Dim MDResp As New System.Xml.XmlDocument
                MDResp.LoadXml("<RESPUESTA><ERROR>" & 1000 & "</ERROR><DESCRIPCION>" & "La oficina posee Usuarios ó Comerciales asociados por favor validar" & "</DESCRIPCION></RESPUESTA>")
                Return MDResp
            End If
        End If
        sSQL = "UPDATE Oficinas SET OFUbicacion ='" & XMLOficina.SelectSingleNode("/RESPUESTA/OFUbicacion").InnerText.Replace("'", "''") & "',  "
        sSQL += "OFNDocGerente='" & XMLOficina.SelectSingleNode("/RESPUESTA/OFNDocGerente").InnerText.Replace("'", "''") & "', "
        sSQL += "OFTDocGerente='" & XMLOficina.SelectSingleNode("/RESPUESTA/OFTDocGerente").InnerText.Replace("'", "''") & "',"
        sSQL += "OFTelefono ='" & XMLOficina.SelectSingleNode("/RESPUESTA/OFTelefono").InnerText.Replace("'", "''") & "', "
        sSQL += "OFNombre ='" & XMLOficina.SelectSingleNode("/RESPUESTA/OFNombre").InnerText.Replace("'", "''") & "', "
        sSQL += "OFDireccion ='" & XMLOficina.SelectSingleNode("/RESPUESTA/OFDireccion").InnerText.Replace("'", "''") & "',  "
        sSQL += "Nivel1 ='" & XMLOficina.SelectSingleNode("/RESPUESTA/Nivel1").InnerText.Replace("'", "''") & "',  "
        sSQL += "Nivel2 ='" & XMLOficina.SelectSingleNode("/RESPUESTA/Nivel2").InnerText.Replace("'", "''") & "',  "
        sSQL += "Nivel3 ='" & XMLOficina.SelectSingleNode("/RESPUESTA/Nivel3").InnerText.Replace("'", "''") & "',  "
        sSQL += "OFEstado ='" & XMLOficina.SelectSingleNode("/RESPUESTA/OFEstado").InnerText.Replace("'", "''") & "'  "
        sSQL += " WHERE IdKatios ='" & Idkatios & "' AND OFCodigo ='" & XMLOficina.SelectSingleNode("/RESPUESTA/OFCodigo").InnerText.Replace("'", "''") & "'"
        bResultado = sql.SQL_EjecutaSentencia(sSQL, lContinua, sMsgError)

        If bResultado Then
            Dim MDResp As New System.Xml.XmlDocument
            MDResp.LoadXml("<RESPUESTA><ERROR>" & 0 & "</ERROR></RESPUESTA>")
            Return MDResp
        Else
            Dim MDResp2 As New System.Xml.XmlDocument
            MDResp2.LoadXml("<RESPUESTA><ERROR>" & lContinua & "</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(sMsgError) & "</DESCRIPCION></RESPUESTA>")
            Return MDResp2
        End If

    End Function

#Region "Tab Historico Dtfs"
    Public Function get4UltimosDTFHistorico() As System.Xml.XmlDocument
        Dim lContinua As Long
        Dim bResultado As Boolean
        Dim sSQL As String
        Dim sMsgError As String

        Dim sData As String
        sData = getEmpresaBDat()
        Dim sql As New GSQL(sData)
        Dim XMLDoc As New System.Xml.XmlDocument
        sSQL = " select TOP 4 ISNULL(FechaI, '') AS FechaI, ISNULL(FechaF,'') AS FechaF, ISNULL(valor, 0) as Valor "
        sSQL &= " from DTFHistorico where IdKatios = '" & Idkatios & "' order by FechaF desc "
        sSQL &= " FOR XML AUTO, TYPE "
        XMLDoc = sql.sql_SeleccionRegistrosXML(sSQL, lContinua, sMsgError)
        Return XMLDoc
    End Function
    Public Function addDTFHistorico(ByVal sDTFHistorico As String) As System.Xml.XmlDocument
        Dim lContinua As Long
        Dim bResultado As Boolean
        Dim sSQL As String
        Dim sExistente As String = 0
        Dim sMsgError As String


        Dim xmlTercero As New System.Xml.XmlDocument

        xmlTercero.LoadXml(sDTFHistorico)

        Dim sData As String
        sData = getEmpresaBDat()

        Dim sql As New GSQL(sData)
        Dim DDatos As New System.Xml.XmlDocument
        sSQL = "SELECT COUNT(1) AS Cantidad FROM DTFHistorico WITH(NOLOCK) WHERE (" _
        & " '" & xmlTercero.SelectSingleNode("//FechaI").InnerText.Replace("'", "''") & "'" _
        & " BETWEEN FechaI AND FechaF OR FechaI BETWEEN '" & xmlTercero.SelectSingleNode("//FechaI").InnerText.Replace("'", "''") & "' AND '" & xmlTercero.SelectSingleNode("//FechaF").InnerText.Replace("'", "''") & "') AND IdKatios='" & Idkatios & "'"
        sExistente = sql.sql_SeleccionValor(sSQL, lContinua, sMsgError)

        If lContinua = 0 Then
            If Not sExistente.Trim.Equals("0") Then
                DDatos.LoadXml("<RESPUESTA><ERROR>" & "1" & "</ERROR><DESCRIPCION>" & "Fecha Inicial ya existe en BD" & "</DESCRIPCION></RESPUESTA>")
                Return DDatos
            End If
        Else
            Dim MDResp1 As New System.Xml.XmlDocument
            MDResp1.LoadXml("<RESPUESTA><ERROR>" & lContinua & "</ERROR><DESCRIPCION>" & sMsgError & "</DESCRIPCION></RESPUESTA>")
            Return MDResp1
        End If

        sSQL = "SELECT COUNT(1) AS Cantidad FROM DTFHistorico WITH(NOLOCK) WHERE " _
        & "'" & xmlTercero.SelectSingleNode("//FechaF").InnerText.Replace("'", "''") & "'" _
        & " BETWEEN FechaI AND FechaF AND IdKatios='" & Idkatios & "'"
        sExistente = sql.sql_SeleccionValor(sSQL, lContinua, sMsgError)

        If lContinua = 0 Then
            If Not sExistente.Trim.Equals("0") Then
                DDatos.LoadXml("<RESPUESTA><ERROR>" & "1" & "</ERROR><DESCRIPCION>" & "Fecha Final ya existe en BD" & "</DESCRIPCION></RESPUESTA>")
                Return DDatos
            End If
        Else
            Dim MDResp1 As New System.Xml.XmlDocument
            MDResp1.LoadXml("<RESPUESTA><ERROR>" & lContinua & "</ERROR><DESCRIPCION>" & sMsgError & "</DESCRIPCION></RESPUESTA>")
            Return MDResp1
        End If


        sSQL = "INSERT INTO DTFHistorico (IdKatios, FechaI, FechaF, Valor) VALUES ("
        sSQL += "'" & Idkatios & "',"
        sSQL += "'" & xmlTercero.SelectSingleNode("//FechaI").InnerText.Replace("'", "''") & "',"
        sSQL += "'" & xmlTercero.SelectSingleNode("//FechaF").InnerText.Replace("'", "''") & "',"
        sSQL += "'" & xmlTercero.SelectSingleNode("//Valor").InnerText.Replace("'", "''") & "')"

        bResultado = sql.SQL_EjecutaSentencia(sSQL, lContinua, sMsgError)
        If bResultado Then
            Dim MDResp As New System.Xml.XmlDocument
            MDResp.LoadXml("<RESPUESTA><ERROR>" & 0 & "</ERROR></RESPUESTA>")
            Return MDResp
        Else
            Dim MDResp1 As New System.Xml.XmlDocument
            MDResp1.LoadXml("<RESPUESTA><ERROR>" & lContinua & "</ERROR><DESCRIPCION>" & sMsgError & "</DESCRIPCION></RESPUESTA>")
            Return MDResp1
        End If

    End Function
    Public Function getDTFHistorico() As System.Xml.XmlDocument
        Dim lContinua As Long
        Dim bResultado As Boolean
        Dim sSQL As String
        Dim sMsgError As String

        Dim sData As String
        sData = getEmpresaBDat()

        Dim sql As New GSQL(sData)
        Dim XMLDoc As New System.Xml.XmlDocument
        sSQL = "SELECT ISNULL(dtf.IdKatios ,'') AS IdKatios ,ISNULL(FechaI, CONVERT(VARCHAR(10),GETDATE(),111)) AS FechaI, "
        sSQL &= "ISNULL(FechaF, CONVERT(VARCHAR(10),GETDATE(),111)) AS FechaF, "
        sSQL &= "ISNULL(Valor,'0.00') AS Valor "
        sSQL &= "FROM DTFHistorico dtf WITH(NOLOCK) "
        sSQL += "WHERE dtf.IdKatios = '" & Idkatios & "' ORDER BY dtf.FechaI DESC "
        sSQL &= "FOR XML AUTO, TYPE "
        XMLDoc = sql.sql_SeleccionRegistrosXML(sSQL, lContinua, sMsgError)
        Return XMLDoc
    End Function
    Public Function UPDDTFHistorico(ByVal sDTFHistorico As String) As System.Xml.XmlDocument
        Dim lContinua As Long
        Dim bResultado As Boolean
        Dim sSQL As String
        Dim sExistente As String
        Dim sMsgError As String


        Dim xmlTercero As New System.Xml.XmlDocument

        xmlTercero.LoadXml(sDTFHistorico)

        Dim sData As String
        sData = getEmpresaBDat()

        Dim sql As New GSQL(sData)
        Dim DDatos As New System.Xml.XmlDocument
        Dim DFechaIP As DateTime = xmlTercero.SelectSingleNode("//FechaI").InnerText
        Dim DFechaIA As DateTime = xmlTercero.SelectSingleNode("//FechaIA").InnerText
        Dim DFechaFP As DateTime = xmlTercero.SelectSingleNode("//FechaF").InnerText
        Dim DFechaFA As DateTime = xmlTercero.SelectSingleNode("//FechaFA").InnerText

        If Not xmlTercero.SelectSingleNode("//FechaI").InnerText.Trim.Equals(xmlTercero.SelectSingleNode("//FechaIA").InnerText.Trim) Then
            If (DFechaIP >= DFechaIA AndAlso DFechaIP <= DFechaFA) = False Then
                sSQL = "SELECT COUNT(1) AS Cantidad FROM DTFHistorico WITH(NOLOCK) WHERE IdKatios = '" & gsIdKatios _
                & "' AND '" & xmlTercero.SelectSingleNode("//FechaI").InnerText.Replace("'", "''") & "'" _
                & " BETWEEN FechaI AND FechaF "
                sExistente = sql.sql_SeleccionValor(sSQL, lContinua, sMsgError)

                If lContinua = 0 Then
                    If Not sExistente.Trim.Equals("0") Then
                        DDatos.LoadXml("<RESPUESTA><ERROR>" & "1" & "</ERROR><DESCRIPCION>" & "Fecha Inicial ya existe en BD" & "</DESCRIPCION></RESPUESTA>")
                        Return DDatos
                    End If
                Else
                    Dim MDResp1 As New System.Xml.XmlDocument
                    MDResp1.LoadXml("<RESPUESTA><ERROR>" & lContinua & "</ERROR><DESCRIPCION>" & sMsgError & "</DESCRIPCION></RESPUESTA>")
                    Return MDResp1
                End If
            End If
        End If
        If Not xmlTercero.SelectSingleNode("//FechaF").InnerText.Trim.Equals(xmlTercero.SelectSingleNode("//FechaFA").InnerText.Trim) Then
            If (DFechaFP >= DFechaIA AndAlso DFechaFP <= DFechaFA) = False Then
                sSQL = "SELECT COUNT(1) AS Cantidad FROM DTFHistorico WITH(NOLOCK) WHERE IdKatios = '" & gsIdKatios _
                & "' AND '" & xmlTercero.SelectSingleNode("//FechaF").InnerText.Replace("'", "''") & "'" _
                & " BETWEEN FechaI AND FechaF "
                sExistente = sql.sql_SeleccionValor(sSQL, lContinua, sMsgError)

                If lContinua = 0 Then
                    If Not sExistente.Trim.Equals("0") Then
                        DDatos.LoadXml("<RESPUESTA><ERROR>" & "1" & "</ERROR><DESCRIPCION>" & "Fecha Final ya existe en BD" & "</DESCRIPCION></RESPUESTA>")
                        Return DDatos
                    End If
                Else
                    Dim MDResp1 As New System.Xml.XmlDocument
                    MDResp1.LoadXml("<RESPUESTA><ERROR>" & lContinua & "</ERROR><DESCRIPCION>" & sMsgError & "</DESCRIPCION></RESPUESTA>")
                    Return MDResp1
                End If
            End If
        End If

        sSQL = "UPDATE DTFHistorico SET FechaI ='" & xmlTercero.SelectSingleNode("//FechaI").InnerText.Replace("'", "''") & "',  "
        sSQL += "FechaF='" & xmlTercero.SelectSingleNode("//FechaF").InnerText.Replace("'", "''") & "', "
        sSQL += "Valor='" & xmlTercero.SelectSingleNode("//Valor").InnerText.Replace("'", "''") & "'"

        sSQL += " WHERE IdKatios ='" & Idkatios & "' AND FechaI ='" & xmlTercero.SelectSingleNode("//FechaIA").InnerText.Replace("'", "''") & "' AND FechaF ='" & xmlTercero.SelectSingleNode("//FechaFA").InnerText.Replace("'", "''") & "'"
        bResultado = sql.SQL_EjecutaSentencia(sSQL, lContinua, sMsgError)

        If bResultado Then
            Dim MDResp As New System.Xml.XmlDocument
            MDResp.LoadXml("<RESPUESTA><ERROR>" & 0 & "</ERROR></RESPUESTA>")
            Return MDResp
        Else
            Dim MDResp2 As New System.Xml.XmlDocument
            MDResp2.LoadXml("<RESPUESTA><ERROR>" & lContinua & "</ERROR><DESCRIPCION>" & sMsgError & "</DESCRIPCION></RESPUESTA>")
            Return MDResp2
        End If

    End Function
#End Region

#Region "Tab Usura"
    Public Function addUsura(ByVal sUsura As String) As System.Xml.XmlDocument
        Dim lContinua As Long
        Dim bResultado As Boolean
        Dim sSQL As String
        Dim sExistente As String = 0
        Dim sMsgError As String


        Dim xmlTercero As New System.Xml.XmlDocument

        xmlTercero.LoadXml(sUsura)

        Dim sData As String
        sData = getEmpresaBDat()

        Dim sql As New GSQL(sData)
        Dim DDatos As New System.Xml.XmlDocument
        sSQL = "SELECT COUNT(1) AS Cantidad FROM Usura WITH(NOLOCK) WHERE " _
        & " '" & xmlTercero.SelectSingleNode("//FechaI").InnerText.Replace("'", "''") & "'" _
        & " BETWEEN FechaI AND FechaF AND IdKatios='" & Idkatios & "'"
        sExistente = sql.sql_SeleccionValor(sSQL, lContinua, sMsgError)

        If lContinua = 0 Then
            If Not sExistente.Trim.Equals("0") Then
                DDatos.LoadXml("<RESPUESTA><ERROR>" & "1" & "</ERROR><DESCRIPCION>" & "Fecha Inicial ya existe en BD" & "</DESCRIPCION></RESPUESTA>")
                Return DDatos
            End If
        Else
            Dim MDResp1 As New System.Xml.XmlDocument
            MDResp1.LoadXml("<RESPUESTA><ERROR>" & lContinua & "</ERROR><DESCRIPCION>" & sMsgError & "</DESCRIPCION></RESPUESTA>")
            Return MDResp1
        End If

        sSQL = "SELECT COUNT(1) AS Cantidad FROM Usura WITH(NOLOCK) WHERE " _
        & "'" & xmlTercero.SelectSingleNode("//FechaF").InnerText.Replace("'", "''") & "'" _
        & " BETWEEN FechaI AND FechaF AND IdKatios='" & Idkatios & "'"
        sExistente = sql.sql_SeleccionValor(sSQL, lContinua, sMsgError)

        If lContinua = 0 Then
            If Not sExistente.Trim.Equals("0") Then
                DDatos.LoadXml("<RESPUESTA><ERROR>" & "1" & "</ERROR><DESCRIPCION>" & "Fecha Final ya existe en BD" & "</DESCRIPCION></RESPUESTA>")
                Return DDatos
            End If
        Else
            Dim MDResp1 As New System.Xml.XmlDocument
            MDResp1.LoadXml("<RESPUESTA><ERROR>" & lContinua & "</ERROR><DESCRIPCION>" & sMsgError & "</DESCRIPCION></RESPUESTA>")
            Return MDResp1
        End If


        sSQL = "INSERT INTO Usura (IdKatios, FechaI, FechaF, Valor) VALUES ("
        sSQL += "'" & Idkatios & "',"
        sSQL += "'" & xmlTercero.SelectSingleNode("//FechaI").InnerText.Replace("'", "''") & "',"
        sSQL += "'" & xmlTercero.SelectSingleNode("//FechaF").InnerText.Replace("'", "''") & "',"
        sSQL += "'" & xmlTercero.SelectSingleNode("//Valor").InnerText.Replace("'", "''") & "')"

        bResultado = sql.SQL_EjecutaSentencia(sSQL, lContinua, sMsgError)
        If bResultado Then
            Dim MDResp As New System.Xml.XmlDocument
            MDResp.LoadXml("<RESPUESTA><ERROR>" & 0 & "</ERROR></RESPUESTA>")
            Return MDResp
        Else
            Dim MDResp1 As New System.Xml.XmlDocument
            MDResp1.LoadXml("<RESPUESTA><ERROR>" & lContinua & "</ERROR><DESCRIPCION>" & sMsgError & "</DESCRIPCION></RESPUESTA>")
            Return MDResp1
        End If

    End Function
    Public Function getUsura() As System.Xml.XmlDocument
        Dim lContinua As Long
        Dim bResultado As Boolean
        Dim sSQL As String
        Dim sMsgError As String

        Dim sData As String
        sData = getEmpresaBDat()

        Dim sql As New GSQL(sData)
        Dim XMLDoc As New System.Xml.XmlDocument
        sSQL = "SELECT ISNULL(dtf.IdKatios ,'') AS IdKatios ,ISNULL(FechaI, CONVERT(VARCHAR(10),GETDATE(),111)) AS FechaI, "
        sSQL &= "ISNULL(FechaF, CONVERT(VARCHAR(10),GETDATE(),111)) AS FechaF, "
        sSQL &= "ISNULL(Valor,'0.00') AS Valor "
        sSQL &= "FROM Usura dtf WITH(NOLOCK) "
        sSQL += "WHERE dtf.IdKatios = '" & Idkatios & "' ORDER BY dtf.FechaI ASC "
        sSQL &= "FOR XML AUTO, TYPE "
        XMLDoc = sql.sql_SeleccionRegistrosXML(sSQL, lContinua, sMsgError)
        Try
            sql.closeConnection()
            sql = Nothing
        Catch ex As Exception

        End Try

        Return XMLDoc
    End Function
    Public Function UPDUsura(ByVal sUsura As String) As System.Xml.XmlDocument
        Dim lContinua As Long
        Dim bResultado As Boolean
        Dim sSQL As String
        Dim sExistente As String
        Dim sMsgError As String


        Dim xmlTercero As New System.Xml.XmlDocument

        xmlTercero.LoadXml(sUsura)

        Dim sData As String
        sData = getEmpresaBDat()

        Dim sql As New GSQL(sData)
        Dim DDatos As New System.Xml.XmlDocument
        Dim DFechaIP As DateTime = xmlTercero.SelectSingleNode("//FechaI").InnerText
        Dim DFechaIA As DateTime = xmlTercero.SelectSingleNode("//FechaIA").InnerText
        Dim DFechaFP As DateTime = xmlTercero.SelectSingleNode("//FechaF").InnerText
        Dim DFechaFA As DateTime = xmlTercero.SelectSingleNode("//FechaFA").InnerText

        If Not xmlTercero.SelectSingleNode("//FechaI").InnerText.Trim.Equals(xmlTercero.SelectSingleNode("//FechaIA").InnerText.Trim) Then
            If (DFechaIP >= DFechaIA AndAlso DFechaIP <= DFechaFA) = False Then
                sSQL = "SELECT COUNT(1) AS Cantidad FROM Usura WITH(NOLOCK) WHERE IdKatios = '" & gsIdKatios _
                & "' AND '" & xmlTercero.SelectSingleNode("//FechaI").InnerText.Replace("'", "''") & "'" _
                & " BETWEEN FechaI AND FechaF "
                sExistente = sql.sql_SeleccionValor(sSQL, lContinua, sMsgError)

                If lContinua = 0 Then
                    If Not sExistente.Trim.Equals("0") Then
                        DDatos.LoadXml("<RESPUESTA><ERROR>" & "1" & "</ERROR><DESCRIPCION>" & "Fecha Inicial ya existe en BD" & "</DESCRIPCION></RESPUESTA>")
                        Return DDatos
                    End If
                Else
                    Dim MDResp1 As New System.Xml.XmlDocument
                    MDResp1.LoadXml("<RESPUESTA><ERROR>" & lContinua & "</ERROR><DESCRIPCION>" & sMsgError & "</DESCRIPCION></RESPUESTA>")
                    Return MDResp1
                End If
            End If
        End If
        If Not xmlTercero.SelectSingleNode("//FechaF").InnerText.Trim.Equals(xmlTercero.SelectSingleNode("//FechaFA").InnerText.Trim) Then
            If (DFechaFP >= DFechaIA AndAlso DFechaFP <= DFechaFA) = False Then
                sSQL = "SELECT COUNT(1) AS Cantidad FROM Usura WITH(NOLOCK) WHERE IdKatios = '" & gsIdKatios _
                & "' AND '" & xmlTercero.SelectSingleNode("//FechaF").InnerText.Replace("'", "''") & "'" _
                & " BETWEEN FechaI AND FechaF "
                sExistente = sql.sql_SeleccionValor(sSQL, lContinua, sMsgError)

                If lContinua = 0 Then
                    If Not sExistente.Trim.Equals("0") Then
                        DDatos.LoadXml("<RESPUESTA><ERROR>" & "1" & "</ERROR><DESCRIPCION>" & "Fecha Final ya existe en BD" & "</DESCRIPCION></RESPUESTA>")
                        Return DDatos
                    End If
                Else
                    Dim MDResp1 As New System.Xml.XmlDocument
                    MDResp1.LoadXml("<RESPUESTA><ERROR>" & lContinua & "</ERROR><DESCRIPCION>" & sMsgError & "</DESCRIPCION></RESPUESTA>")
                    Return MDResp1
                End If
            End If
        End If

        sSQL = "UPDATE Usura SET FechaI ='" & xmlTercero.SelectSingleNode("//FechaI").InnerText.Replace("'", "''") & "',  "
        sSQL += "FechaF='" & xmlTercero.SelectSingleNode("//FechaF").InnerText.Replace("'", "''") & "', "
        sSQL += "Valor='" & xmlTercero.SelectSingleNode("//Valor").InnerText.Replace("'", "''") & "'"

        sSQL += " WHERE IdKatios ='" & Idkatios & "' AND FechaI ='" & xmlTercero.SelectSingleNode("//FechaIA").InnerText.Replace("'", "''") & "' AND FechaF ='" & xmlTercero.SelectSingleNode("//FechaFA").InnerText.Replace("'", "''") & "'"
        bResultado = sql.SQL_EjecutaSentencia(sSQL, lContinua, sMsgError)

        If bResultado Then
            Dim MDResp As New System.Xml.XmlDocument
            MDResp.LoadXml("<RESPUESTA><ERROR>" & 0 & "</ERROR></RESPUESTA>")
            Return MDResp
        Else
            Dim MDResp2 As New System.Xml.XmlDocument
            MDResp2.LoadXml("<RESPUESTA><ERROR>" & lContinua & "</ERROR><DESCRIPCION>" & sMsgError & "</DESCRIPCION></RESPUESTA>")
            Return MDResp2
        End If

    End Function
    Public Function getIndicadoresTabla() As System.Xml.XmlDocument
        Dim lContinua As Long
        Dim bResultado As Boolean
        Dim sSQL As String
        Dim sMsgError As String

        Dim sData As String
        sData = getEmpresaBDat()

        Dim sql As New GSQL(sData)
        Dim XMLDoc As New System.Xml.XmlDocument
        sSQL = "SELECT ISNULL(IDKATIOS, '') as IDKATIOS, "
        sSQL &= "ISNULL(INDICADOR, '') as INDICADOR, "
        sSQL &= "ISNULL(NOMBRE, '') as NOMBRE "
        sSQL &= "FROM TBL_INDICADOR WITH(NOLOCK) "
        sSQL += "WHERE IdKatios = '" & Idkatios & "' "
        sSQL &= "FOR XML AUTO, TYPE "
        XMLDoc = sql.sql_SeleccionRegistrosXML(sSQL, lContinua, sMsgError)
        Try
            sql.closeConnection()
            sql = Nothing
        Catch ex As Exception

        End Try

        Return XMLDoc
    End Function
#End Region

End Class
