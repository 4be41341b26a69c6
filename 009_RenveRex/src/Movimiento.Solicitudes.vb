Imports PrisaDex
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml.Serialization

Partial Public Class Movimiento

    Public Function actualizarDatosXEstadoSP(ByVal ioSolicitud As PrisaDex.Solicitud, ByVal isDiario As String) As System.Xml.XmlDocument
        Dim goSQL As New GSQL(gsConexion)
        Dim xmlResultado As New System.Xml.XmlDocument
        Dim lErr As Long
        Dim sErr As String
        Dim oCmdTRX As System.Data.SqlClient.SqlCommand
        Dim loListaDetalleTRX As New List(Of PrisaDex.DetalleRegistroTRX)
        Dim goGlobales As Globales = Globales.GetInstance

        oCmdTRX = goSQL.crearTransaccion(lErr, sErr)

        If oCmdTRX Is Nothing Then
            goSQL.closeConnection()
            Return goGlobales.ArmarRtaError("10002", lErr & sErr)
        End If


        Dim oParam As New SqlClient.SqlParameter

        Try
            oCmdTRX.CommandType = CommandType.StoredProcedure
            oCmdTRX.CommandText = "SP_UPDDatosXEstadoSP"


            oParam = oCmdTRX.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            oParam.Value = gsIdKatios

            oParam = oCmdTRX.Parameters.Add("@IdSolicitud", SqlDbType.VarChar)
            oParam.Value = ioSolicitud.IdSolicitud


            If ioSolicitud.VerificacionT IsNot Nothing AndAlso ioSolicitud.VerificacionT.Count > 0 Then
                oParam = oCmdTRX.Parameters.Add("@VerificacionT", SqlDbType.VarChar)
                Dim lsXMLVT As System.Xml.XmlDocument
                lsXMLVT = New System.Xml.XmlDocument
                lsXMLVT.LoadXml("<VTELEFONICO/>")
                For Each oVT As PrisaDex.VerificacionT In ioSolicitud.VerificacionT
                    Dim odom As System.Xml.XmlDocument = New System.Xml.XmlDocument
                    Dim serializador As XmlSerializer
                    serializador = New XmlSerializer(GetType(PrisaDex.VerificacionT))
                    Using MStream As System.IO.MemoryStream = New System.IO.MemoryStream
                        serializador.Serialize(MStream, oVT)
                        MStream.Flush()
                        MStream.Seek(0, SeekOrigin.Begin)
                        odom.Load(MStream)
                    End Using
                    lsXMLVT.DocumentElement.AppendChild(lsXMLVT.ImportNode((odom.DocumentElement), True))
                Next
                oParam.Value = lsXMLVT.OuterXml
            End If
            If ioSolicitud.Causales IsNot Nothing AndAlso ioSolicitud.Causales.Count > 0 Then
                oParam = oCmdTRX.Parameters.Add("@Causal", SqlDbType.VarChar)
                Dim lsXMLVT As System.Xml.XmlDocument
                lsXMLVT = New System.Xml.XmlDocument
                lsXMLVT.LoadXml("<CAUSALES/>")
                For Each oVT As PrisaDex.Causales In ioSolicitud.Causales

                    Dim odom As System.Xml.XmlDocument = New System.Xml.XmlDocument
                    Dim serializador As XmlSerializer
                    serializador = New XmlSerializer(GetType(PrisaDex.Causales))
                    Using MStream As System.IO.MemoryStream = New System.IO.MemoryStream
                        serializador.Serialize(MStream, oVT)
                        MStream.Flush()
                        MStream.Seek(0, SeekOrigin.Begin)
                        odom.Load(MStream)
                    End Using
                    lsXMLVT.DocumentElement.AppendChild(lsXMLVT.ImportNode((odom.DocumentElement), True))
                Next
                oParam.Value = lsXMLVT.OuterXml
            End If


            goSQL.sql_EjecutaSPQuery(oCmdTRX, lErr, sErr)
            If lErr <> 0 Then
                Throw New Exception(sErr)
            End If
            If ioSolicitud.Causales IsNot Nothing AndAlso ioSolicitud.Causales.Count > 0 Then

                For Each oVT As PrisaDex.Causales In ioSolicitud.Causales
                    oCmdTRX.Parameters.Clear()
                    oCmdTRX.CommandType = CommandType.StoredProcedure
                    oCmdTRX.CommandText = "SP_AUCausales"

                    oParam = oCmdTRX.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                    oParam.Value = gsIdKatios

                    oParam = oCmdTRX.Parameters.Add("@IDProceso", SqlDbType.VarChar)
                    oParam.Value = "SOLICITUDES"

                    oParam = oCmdTRX.Parameters.Add("@CNo", SqlDbType.VarChar)
                    oParam.Value = oVT.NoCausal

                    oParam = oCmdTRX.Parameters.Add("@Ctivo", SqlDbType.VarChar)
                    oParam.Value = ioSolicitud.IdSolicitud

                    oParam = oCmdTRX.Parameters.Add("@CPObservacion", SqlDbType.VarChar)
                    If oVT.Observaciones IsNot Nothing Then
                        oParam.Value = oVT.Observaciones
                    Else
                        oParam.Value = ""
                    End If
                    oParam = oCmdTRX.Parameters.Add("@CPEstado", SqlDbType.VarChar)
                    oParam.Value = oVT.Estado
                    oParam = oCmdTRX.Parameters.Add("@CPNivelEstado", SqlDbType.VarChar)
                    oParam.Value = oVT.NivelEstado
                    oParam = oCmdTRX.Parameters.Add("@TDocCreo", SqlDbType.VarChar)
                    oParam.Value = oVT.TDocCreo
                    oParam = oCmdTRX.Parameters.Add("@NDocCreo", SqlDbType.VarChar)
                    oParam.Value = oVT.NDocCreo
                    oParam = oCmdTRX.Parameters.Add("@CPDetalle", SqlDbType.VarChar)
                    oParam.Value = oVT.Detalle
                    oParam = oCmdTRX.Parameters.Add("@Actividad", SqlDbType.VarChar)
                    oParam.Value = oVT.Actividad

                    goSQL.sql_EjecutaSPQuery(oCmdTRX, lErr, sErr)
                    If lErr <> 0 Then
                        Throw New Exception(sErr)
                    End If

                Next

            End If
            If ioSolicitud.VerificacionTTemp IsNot Nothing AndAlso ioSolicitud.VerificacionTTemp.Count > 0 Then
                For Each lOVTT As VerificacionT In ioSolicitud.VerificacionTTemp
                    For Each lOPreg As Pregunta In lOVTT.Preguntas
                        Dim loDetalleTrx As New PrisaDex.DetalleRegistroTRX
                        loDetalleTrx.IdDiario = isDiario
                        loDetalleTrx.Ref1 = ioSolicitud.IdSolicitud
                        loDetalleTrx.Ref2 = lOVTT.IdUsuario
                        loDetalleTrx.Fecha1 = Date.Now
                        loDetalleTrx.Fecha2 = Date.Now
                        loDetalleTrx.Fecha3 = Date.Now
                        loDetalleTrx.Data1 = lOPreg.Descripcion
                        loDetalleTrx.Data2 = lOPreg.Valor
                        loDetalleTrx.Data3 = lOPreg.Observaciones
                        loDetalleTrx.Data4 = lOPreg.TipoImp
                        loDetalleTrx.Data5 = ""
                        loDetalleTrx.ValorE1 = lOPreg.NoPregunta
                        loDetalleTrx.Tipo = "001"
                        loListaDetalleTRX.Add(loDetalleTrx)
                    Next
                Next
            End If
            If ioSolicitud.CausalesTemp IsNot Nothing AndAlso ioSolicitud.CausalesTemp.Count > 0 Then
                For Each lOCausal As Causales In ioSolicitud.CausalesTemp
                    Dim loDetalleTrx As New PrisaDex.DetalleRegistroTRX
                    loDetalleTrx.IdDiario = isDiario
                    loDetalleTrx.Ref1 = ioSolicitud.IdSolicitud
                    loDetalleTrx.Ref2 = lOCausal.NoCausal
                    loDetalleTrx.Fecha1 = Date.Now
                    loDetalleTrx.Fecha2 = Date.Now
                    loDetalleTrx.Fecha3 = Date.Now
                    loDetalleTrx.Data1 = lOCausal.Observaciones
                    loDetalleTrx.Data2 = lOCausal.Detalle
                    loDetalleTrx.Data3 = String.Empty
                    loDetalleTrx.Data4 = String.Empty
                    loDetalleTrx.Data5 = String.Empty
                    loDetalleTrx.ValorE1 = CInt(lOCausal.Chequeado)
                    loDetalleTrx.Tipo = "002"
                    loListaDetalleTRX.Add(loDetalleTrx)

                Next
            End If

            If lErr = 0 Then
                Dim goNDiario As New NDiario(gsIdKatios)
                goNDiario.registrarMasivoDTRX(oCmdTRX, loListaDetalleTRX, lErr, sErr)
                If lErr = 0 Then
                    oCmdTRX.Transaction.Commit()
                    goSQL.closeConnection()
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & ioSolicitud.IdSolicitud & "</RESPUESTA>")
                    Return xmlResultado
                Else
                    Throw New Exception(sErr)
                End If
            Else
                Throw New Exception(sErr)
            End If
        Catch ex As Exception
            If oCmdTRX.Transaction IsNot Nothing Then oCmdTRX.Transaction.Rollback()
            goSQL.closeConnection()
            Return goGlobales.ArmarRtaError("10008", ex.Message)
        End Try

    End Function

    Public Function asignarSolicitudPropia(ByVal ioSolicitud As PrisaDex.Solicitud) As System.Xml.XmlDocument
        Dim goSQL As New GSQL(gsConexion)
        Dim xmlResultado As New System.Xml.XmlDocument
        Dim lErr As Long
        Dim sErr As String
        Dim oCmdTRX As System.Data.SqlClient.SqlCommand
        Dim goGlobales As Globales = Globales.GetInstance

        oCmdTRX = goSQL.crearTransaccion(lErr, sErr)

        If oCmdTRX Is Nothing Then
            goSQL.closeConnection()
            Return goGlobales.ArmarRtaError("10002", lErr & sErr)
        End If

        Dim oParam As New SqlClient.SqlParameter

        Try
            oCmdTRX.CommandType = CommandType.StoredProcedure
            oCmdTRX.CommandText = "SP_AsignarSolicitudPropia"

            oParam = oCmdTRX.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            oParam.Value = gsIdKatios

            oParam = oCmdTRX.Parameters.Add("@IdSolicitud", SqlDbType.VarChar)
            oParam.Value = ioSolicitud.IdSolicitud

            oParam = oCmdTRX.Parameters.Add("@NDoc", SqlDbType.VarChar)
            oParam.Value = ioSolicitud.NDocFuncionario

            oParam = oCmdTRX.Parameters.Add("@TDoc", SqlDbType.VarChar)
            oParam.Value = ioSolicitud.TDocFuncionario

            oParam = oCmdTRX.Parameters.Add("@NDocA", SqlDbType.VarChar)
            oParam.Value = ioSolicitud.NDocFuncionarioA

            oParam = oCmdTRX.Parameters.Add("@TDocA", SqlDbType.VarChar)
            oParam.Value = ioSolicitud.TDocFuncionarioA

            goSQL.sql_EjecutaSPQuery(oCmdTRX, lErr, sErr)
            If lErr = 0 Then
                oCmdTRX.Transaction.Commit()
                goSQL.closeConnection()
                xmlResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & ioSolicitud.IdSolicitud & "</RESPUESTA>")
                Return xmlResultado
            Else
                Throw New Exception(sErr)
            End If
        Catch ex As Exception
            If oCmdTRX.Transaction IsNot Nothing Then oCmdTRX.Transaction.Rollback()
            goSQL.closeConnection()
            Return goGlobales.ArmarRtaError("10008", ex.Message)
        End Try

    End Function
    Public Function AddSolicitud() As System.Xml.XmlDocument
        Dim goSQL As New GSQL(gsConexion)
        Dim xmlResultado As New System.Xml.XmlDocument
        Dim lErr As Long
        Dim sErr As String
        Dim sql As String
        Dim lsRef1 As String
        Dim lRef2 As Long
        Dim goGlobales As Globales = Globales.GetInstance
        lRef2 = gsDato2

        If gsMemo.Length > 256 Then
            gsMemo = Left(gsMemo, 256)
        End If
        sql = "INSERT INTO solicitudes (IdSolicitud, TDoc, NDoc, Fecha, FechaDesembolso, Estado, Valor, Plazo, Celular,  IdkatiosOrigen, Tipo ) values ("
        sql &= "'" & Replace(gsRef2, "'", "''") & "',"
        sql &= "'" & Replace(gsTDoc, "'", "''") & "',"
        sql &= "'" & Replace(gsNDoc, "'", "''") & "',"
        sql &= "'" & Format(gdFechaDia, "yyyy/MM/dd HH:mm:ss") & "',"
        sql &= "'" & Format(gdFechaEfectiva, "yyyy/MM/dd HH:mm:ss") & "',"
        sql &= "'" & "Proceso" & "',"
        sql &= "" & gdValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sql &= "" & lRef2 & ","
        sql &= "'" & Replace(gsNombre, "'", "''") & "',"
        sql &= "'" & Replace(gsIdKatios, "'", "''") & "',"
        sql &= "'" & "PFIJA" & "')"


        If goSQL.SQL_EjecutaSentencia(sql, lErr, sErr) Then
            xmlResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & lsRef1 & "</RESPUESTA>")
            Return xmlResultado
        Else
            Return goGlobales.ArmarRtaError("10002", lErr & sErr)
        End If
    End Function

    Public Function AddSolicitudxFondo() As System.Xml.XmlDocument
        Dim goSQL As New GSQL(gsConexion)
        Dim xmlResultado As New System.Xml.XmlDocument
        Dim lErr As Long
        Dim sErr As String
        Dim sql As String
        Dim lsRef1 As String
        Dim lRef2 As Long
        Dim goGlobales As Globales = Globales.GetInstance
        lRef2 = gsDato2

        If gsMemo.Length > 256 Then
            gsMemo = Left(gsMemo, 256)
        End If
        sql = "INSERT INTO solicitudesxfondo (Idkatios, IdSolicitud, Fecha,  Estado, dias) values ("
        sql &= "'" & Replace(gsDato1, "'", "''") & "',"
        sql &= "'" & Replace(gsRef2, "'", "''") & "',"
        sql &= "'" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "',"
        sql &= "'" & "Estudio" & "',"
        sql &= "0)"


        If goSQL.SQL_EjecutaSentencia(sql, lErr, sErr) Then
            xmlResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & lsRef1 & "</RESPUESTA>")
            Return xmlResultado
        Else
            Return goGlobales.ArmarRtaError("10002", lErr & sErr)
        End If
    End Function

    Public Function UpdSolicitud(ByVal Estado As String) As System.Xml.XmlDocument
        Dim goSQL As New GSQL(gsConexion)
        Dim xmlResultado As New System.Xml.XmlDocument
        Dim lErr As Long
        Dim sErr As String
        Dim sql As String
        Dim lsRef1 As String
        Dim lRef2 As Long
        Dim goGlobales As Globales = Globales.GetInstance
        lRef2 = gsDato2

        If gsMemo.Length > 256 Then
            gsMemo = Left(gsMemo, 256)
        End If
        sql = "Update  solicitudes set "
        sql &= " Estado = '" & Replace(Estado, "'", "''") & "' "
        sql &= " WHERE IdSolicitud = '" & Replace(gsRef2, "'", "''") & "'"

        If goSQL.SQL_EjecutaSentencia(sql, lErr, sErr) Then
            xmlResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & lsRef1 & "</RESPUESTA>")
            Return xmlResultado
        Else
            Return goGlobales.ArmarRtaError("10002", lErr & sErr)
        End If
    End Function

    Public Function UpdSolicitudxFondo(ByVal Estado As String) As System.Xml.XmlDocument
        Dim goSQL As New GSQL(gsConexion)
        Dim xmlResultado As New System.Xml.XmlDocument
        Dim lErr As Long
        Dim sErr As String
        Dim sql As String
        Dim lsRef1 As String
        Dim lRef2 As Long
        Dim goGlobales As Globales = Globales.GetInstance
        lRef2 = gsDato2

        If gsMemo.Length > 256 Then
            gsMemo = Left(gsMemo, 256)
        End If
        sql = "Update  solicitudesxfondo set "
        sql &= " Estado = '" & Replace(Estado, "'", "''") & "' "
        sql &= " WHERE IdSolicitud = '" & Replace(gsRef2, "'", "''") & "'"


        If goSQL.SQL_EjecutaSentencia(sql, lErr, sErr) Then
            xmlResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & lsRef1 & "</RESPUESTA>")
            Return xmlResultado
        Else
            Return goGlobales.ArmarRtaError("10002", lErr & sErr)
        End If
    End Function
    Public Function crearTransaccionDiario(Optional ByVal oCmdEjecutar As System.Data.SqlClient.SqlCommand = Nothing) As System.Xml.XmlDocument
        Dim lsSql As String, lErr As Long, lCtivo As Long, lCodCtivo As Integer, lNoItem As Long = 0
        Dim loCuenta As Cuenta
        Dim lsXMLDir As String
        Dim loRespuesta As System.Xml.XmlDocument
        Dim loXmlNodo As System.Xml.XmlNode
        Dim loRespXMl As System.Xml.XmlDocument
        Dim goGlobales As Globales = Globales.GetInstance
        Dim goSQL As New GSQL(gsConexion)
        Dim lsXMLNovedad As String
        Dim lsSqlNov As String
        Dim lsError As String = String.Empty
        loRespXMl = New System.Xml.XmlDocument
        loRespuesta = New System.Xml.XmlDocument
        If (oCmdEjecutar Is Nothing) Then
            oCmdEjecutar = goSQL.crearComando(lErr, lsError)
        End If
        If oCmdEjecutar Is Nothing Then
            goSQL.closeConnection()
            Return goGlobales.ArmarRtaError("10002", lErr & lsError)
        End If
        Try
            If gsMemo.Length > 256 Then
                gsMemo = Left(gsMemo, 256)
            End If
            lsSql = "SPObtenerCtivo '" & Replace(gsIdKatios, "'", "''") & "' ,'0803'"

            loRespuesta = goSQL.sql_SP(lsSql, oCmdEjecutar, lErr, lsError)
            lCtivo = 0 'IT: Concepto
            If loRespuesta IsNot Nothing Then loXmlNodo = loRespuesta.SelectSingleNode("/RESPUESTA/row") Else loXmlNodo = Nothing
            If loXmlNodo IsNot Nothing Then
                IdDiario = CInt(loXmlNodo.Attributes("Col1").InnerText)
            Else
                Throw New Exception("Error Consultando Diario")
            End If

            If gsIdTrx.Trim.Equals(String.Empty) = False Then
                If gsCuenta Is Nothing OrElse gsCuenta.Trim.Equals(String.Empty) OrElse gsCuenta.Trim.Equals("0") OrElse gsCuenta.Trim.Equals("6901") Then
                    Trace.we7Trace.GetInstance.escribir(1, "Obtiene CTivo de SPObtenerCtivo", "ENTRO")
                    lsSql = "SPObtenerCtivo '" & Replace(gsIdKatios, "'", "''") & "' ,'" & Replace(gsIdTrx, "'", "''") & "'"
                Else
                    Trace.we7Trace.GetInstance.escribir(1, "Obtiene CTivo de SPObtenerCtivoCta (" & gsCuenta & ")", "ENTRO")
                    lsSql = "SPObtenerCtivoCta '" & Replace(gsIdKatios, "'", "''") & "','" & Replace(gsIdTrx, "'", "''") & "','" & Replace(gsCuenta, "'", "''") & "'"
                End If
                loRespuesta = goSQL.sql_SP(lsSql, oCmdEjecutar, lErr, lsError)
                lCodCtivo = 0 'IT: Código Concepto
                lCtivo = 0 'IT: Concepto
                If loRespuesta IsNot Nothing Then loXmlNodo = loRespuesta.SelectSingleNode("/RESPUESTA/row") Else loXmlNodo = Nothing
                If loXmlNodo IsNot Nothing Then
                    lCodCtivo = CInt(loXmlNodo.Attributes("Col0").InnerText)
                    lCtivo = CInt(loXmlNodo.Attributes("Col1").InnerText)
                End If
            Else
                lCodCtivo = 0 'IT: Código Concepto
                lCtivo = CLng(gsIdTrx)
                lErr = 0
            End If
            If lErr = 0 Then
                If gsDato3 <> "" Then
                    lsSql = "set language us_english INSERT INTO DIARIO (IdKatios,idDiario, Tasa, FechaEfectiva, FechaDia, TDoc , NDoc, IdTrx, IdTrxEstado, Valor,  Cuenta, Nombre, Memo, Categoria, ref2, Dato1, Dato2, Ctivo, CodCtivo, IPOrigen,Observacion,THerencia,IdSeguimiento, XMLGIRO, Dato3) values ("
                Else
                    lsSql = "set language us_english INSERT INTO DIARIO (IdKatios,idDiario, Tasa, FechaEfectiva, FechaDia, TDoc , NDoc, IdTrx, IdTrxEstado, Valor,  Cuenta, Nombre, Memo, Categoria, ref2, Dato1, Dato2, Ctivo, CodCtivo, IPOrigen,Observacion,THerencia,IdSeguimiento, XMLGIRO) values ("
                End If

                lsSql = lsSql & "'" & Replace(gsIdKatios, "'", "''") & "',"

                lsSql = lsSql & "'" & IdDiario & "',"
                lsSql = lsSql & "" & gdTasa.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                lsSql = lsSql & "'" & Format(gdFechaEfectiva, "yyyy/MM/dd HH:mm:ss") & "',"
                lsSql = lsSql & "'" & Format(gdFechaDia, "yyyy/MM/dd HH:mm:ss") & "',"
                lsSql = lsSql & "'" & Replace(gsTDoc, "'", "''") & "',"
                lsSql = lsSql & "'" & Replace(gsNDoc, "'", "''") & "',"
                lsSql = lsSql & "'" & Replace(gsIdTrx, "'", "''") & "',"
                lsSql = lsSql & "'" & Replace(gsIdTrxEstado, "'", "''") & "',"

                If Not gsCuenta.Trim.Equals(String.Empty) Then
                    If CDbl(gsCuenta) > 0 And lCodCtivo <> 4 And lCodCtivo <> 6 And Trim(gsCuenta) <> "6901" Then
                        loCuenta = goListaCuentas(gsCuenta, "", oCmdEjecutar)

                        If loCuenta Is Nothing Then
                            goSQL.closeConnection()
                            Return goGlobales.ArmarRtaError("10001", "La cuenta no existe")
                        End If
                    End If
                End If

                lsSql = lsSql & "" & gdValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                lsSql = lsSql & "'" & Replace(gsCuenta, "'", "''") & "',"
                lsSql = lsSql & "'" & Replace(gsNombre, "'", "''") & "',"
                lsSql = lsSql & "'" & Replace(gsMemo, "'", "''") & "',"
                lsSql = lsSql & "'" & gxCategorias.InnerXml.Replace("'", """") & "',"
                lsSql = lsSql & "'" & Replace(gsRef2, "'", "''") & "',"
                lsSql = lsSql & "'" & Replace(gsDato1, "'", "''") & "',"
                lsSql = lsSql & "'" & Replace(gsDato2, "'", "''") & "', "
                lsSql = lsSql & "" & lCtivo & ", "
                lsSql = lsSql & "" & lCodCtivo & " , "
                lsSql = lsSql & "'" & Replace(gsIPOrigen, "'", "''") & "', "
                lsSql = lsSql & "'" & Replace(gsObservacion, "'", "''") & "' , "
                lsSql = lsSql & "'" & Replace(THerencia, "'", "''") & "' , "
                lsSql = lsSql & "'" & Replace(CStr(IdSeguimiento), "'", "''") & "' , "
                If gsDato3 <> "" Then
                    lsSql = lsSql & "'" & Replace(gsXMLGiro, "'", "''") & "' , "
                    lsSql = lsSql & "'" & Replace(gsDato3, "'", "''") & "' ) "
                Else
                    lsSql = lsSql & "'" & Replace(gsXMLGiro, "'", "''") & "' ) "
                End If
                lsSqlNov = "SELECT REPLACE(REPLACE(ISNULL(XMLNovedad,''),'<','&#60;'),'>','&#62;') AS XMLNovedad from TRX where IdKatios='" & Replace(gsIdKatios, "'", "''") & "' and IdTrx='" & Replace(gsIdTrx, "'", "''") & "'"
                lsXMLNovedad = goSQL.sql_SeleccionValor(lsSqlNov, oCmdEjecutar, lErr, lsError)

                lsXMLDir = "<TRANSACCION "
                lsXMLDir &= "FEfectiva=""" & Format(gdFechaEfectiva, "yyyy-MM-ddTHH:mm:ss") & """ "
                lsXMLDir &= "UsuTDoc=""" & gsTDoc & """ "
                lsXMLDir &= "UsuNDoc=""" & gsNDoc & """ "
                lsXMLDir &= "IdTrx=""" & gsIdTrx & """ "
                lsXMLDir &= "Estado=""" & gsIdTrxEstado & """ "
                lsXMLDir &= "Valor=""" & gdValor & """ "
                lsXMLDir &= "Cuenta=""" & gsCuenta & """ "
                lsXMLDir &= "Nombre=""" & System.Security.SecurityElement.Escape(gsNombre) & """ "
                lsXMLDir &= "XMLNovedad=""" & If(lsXMLNovedad Is Nothing, lsXMLNovedad, lsXMLNovedad.Replace("""", "&#34;")) & """ "
                If goSQL.SQL_EjecutaSentencia(lsSql, oCmdEjecutar, lErr, lsError) Then
                    lNoItem = IdDiario
                    If lErr = 0 Then
                        glIdDiario = lNoItem
                        lsXMLDir &= "IdDiario=""" & lNoItem & """ "
                        lsXMLDir &= "Memo=""" & System.Security.SecurityElement.Escape(gsMemo) & """ "
                        lsXMLDir &= "Ctivo=""" & lCtivo & """ "
                        lsXMLDir &= "CodCtivo=""" & lCodCtivo & """ "
                        lsXMLDir &= "Dato2=""" & gsRef2 & """ >"
                        lsXMLDir &= "</TRANSACCION> "
                        loRespXMl.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & lsXMLDir & "</RESPUESTA>")
                        goSQL.closeConnection()
                        Return loRespXMl
                    Else
                        goSQL.closeConnection()
                        Return goGlobales.ArmarRtaError("10002", lErr & lsError)
                    End If
                Else
                    goSQL.closeConnection()
                    Return goGlobales.ArmarRtaError("10001", lErr & lsError)
                End If
            Else
                goSQL.closeConnection()
                Return goGlobales.ArmarRtaError("10001", lErr & lsError)
            End If
        Catch ex As Exception
            goSQL.closeConnection()
            Return goGlobales.ArmarRtaError("10001", lErr & ex.Message)
        End Try
    End Function


End Class
