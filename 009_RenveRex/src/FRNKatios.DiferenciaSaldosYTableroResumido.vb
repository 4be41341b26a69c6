' Builds loan and process-tracking results as XML. A private helper subtracts a real loan's
' balance fields from a simulated loan's, in place. prestamo_getTRXCuotaTrx runs a detail stored
' procedure on a command the caller supplies and, unless an extract is requested, keeps only the
' entries of one installment. getTBLResumido runs three queries on a GSQL connection built from
' gsConexion and stitches their row XML into one RESPUESTA document with RESUMEN, DATOSGEN and
' PROCESOEA sections. Any failure is reported as a 10003 response.
Imports PrisaDex
Imports RenveRex.Globales
Imports System
Imports System.Web
Imports System.IO.File
Imports System.Xml
Imports System.Data.SqlClient

Partial Public Class FRNKatios

#Region "PRIVADO"


    ''' <summary>
    ''' Writes simulated minus real into each balance field of oPrstmSim, so the difference replaces
    ''' the simulated value: a simulated SaldoCapital of 1000 against a real 800 leaves 200. The
    ''' returned document is the new empty one on every path. If a subtraction throws, fields
    ''' already processed keep their differences and later fields keep their simulated values.
    ''' </summary>
    Private Function prestamo_DifPrestamosSdos(ByRef oPrstmSim As PRSTSM, oPrstmReal As PRSTSM) As XmlDocument
        Dim myXML As New XmlDocument
        Try
            oPrstmSim.PRSTMSSALDOS.Ccausadas = oPrstmSim.PRSTMSSALDOS.Ccausadas - oPrstmReal.PRSTMSSALDOS.Ccausadas
            oPrstmSim.PRSTMSSALDOS.Cpagadas = oPrstmSim.PRSTMSSALDOS.Cpagadas - oPrstmReal.PRSTMSSALDOS.Cpagadas
            oPrstmSim.PRSTMSSALDOS.Cvencidas = oPrstmSim.PRSTMSSALDOS.Cvencidas - oPrstmReal.PRSTMSSALDOS.Cvencidas
            oPrstmSim.PRSTMSSALDOS.CapitalVencido = oPrstmSim.PRSTMSSALDOS.CapitalVencido - oPrstmReal.PRSTMSSALDOS.CapitalVencido
            oPrstmSim.PRSTMSSALDOS.SaldoAFavor = oPrstmSim.PRSTMSSALDOS.SaldoAFavor - oPrstmReal.PRSTMSSALDOS.SaldoAFavor
            oPrstmSim.PRSTMSSALDOS.InteresesCapital = oPrstmSim.PRSTMSSALDOS.InteresesCapital - oPrstmReal.PRSTMSSALDOS.InteresesCapital
            oPrstmSim.PRSTMSSALDOS.SaldoCapital = oPrstmSim.PRSTMSSALDOS.SaldoCapital - oPrstmReal.PRSTMSSALDOS.SaldoCapital
            oPrstmSim.PRSTMSSALDOS.SCAK = oPrstmSim.PRSTMSSALDOS.SCAK - oPrstmReal.PRSTMSSALDOS.SCAK
            oPrstmSim.PRSTMSSALDOS.SCAI = oPrstmSim.PRSTMSSALDOS.SCAI - oPrstmReal.PRSTMSSALDOS.SCAI
            oPrstmSim.PRSTMSSALDOS.SCActual = oPrstmSim.PRSTMSSALDOS.SCActual - oPrstmReal.PRSTMSSALDOS.SCActual
            oPrstmSim.PRSTMSSALDOS.IMTOTAL = oPrstmSim.PRSTMSSALDOS.IMTOTAL - oPrstmReal.PRSTMSSALDOS.IMTOTAL
            oPrstmSim.PRSTMSSALDOS.KPAGADO = oPrstmSim.PRSTMSSALDOS.KPAGADO - oPrstmReal.PRSTMSSALDOS.KPAGADO
            oPrstmSim.PRSTMSSALDOS.IPAGADO = oPrstmSim.PRSTMSSALDOS.IPAGADO - oPrstmReal.PRSTMSSALDOS.IPAGADO
            oPrstmSim.PRSTMSSALDOS.CPagadasF = oPrstmSim.PRSTMSSALDOS.CPagadasF - oPrstmReal.PRSTMSSALDOS.CPagadasF
            oPrstmSim.PRSTMSSALDOS.SaldoTitulos = oPrstmSim.PRSTMSSALDOS.SaldoTitulos - oPrstmReal.PRSTMSSALDOS.SaldoTitulos
            oPrstmSim.PRSTMSSALDOS.SKFondeador = oPrstmSim.PRSTMSSALDOS.SKFondeador - oPrstmReal.PRSTMSSALDOS.SKFondeador
            oPrstmSim.PRSTMSSALDOS.USURA = oPrstmSim.PRSTMSSALDOS.USURA - oPrstmReal.PRSTMSSALDOS.USURA
            oPrstmSim.PRSTMSSALDOS.SaldoEfectivo = oPrstmSim.PRSTMSSALDOS.SaldoEfectivo - oPrstmReal.PRSTMSSALDOS.SaldoEfectivo
            oPrstmSim.PRSTMSSALDOS.APAGADO = oPrstmSim.PRSTMSSALDOS.APAGADO - oPrstmReal.PRSTMSSALDOS.APAGADO
            oPrstmSim.PRSTMSSALDOS.AVPAGADO = oPrstmSim.PRSTMSSALDOS.AVPAGADO - oPrstmReal.PRSTMSSALDOS.AVPAGADO
            oPrstmSim.PRSTMSSALDOS.ISTOTAL = oPrstmSim.PRSTMSSALDOS.ISTOTAL - oPrstmReal.PRSTMSSALDOS.ISTOTAL
            oPrstmSim.PRSTMSSALDOS.SCAA = oPrstmSim.PRSTMSSALDOS.SCAA - oPrstmReal.PRSTMSSALDOS.SCAA
            oPrstmSim.PRSTMSSALDOS.SCAAV = oPrstmSim.PRSTMSSALDOS.SCAAV - oPrstmReal.PRSTMSSALDOS.SCAAV
            oPrstmSim.PRSTMSSALDOS.SCAS = oPrstmSim.PRSTMSSALDOS.SCAS - oPrstmReal.PRSTMSSALDOS.SCAS
            oPrstmSim.PRSTMSSALDOS.SPAGADO = oPrstmSim.PRSTMSSALDOS.SPAGADO - oPrstmReal.PRSTMSSALDOS.SPAGADO
        Catch ex As Exception

        End Try
        Return myXML
    End Function

    Public Function prestamo_getTRXCuotaTrx(iNoCuota As Integer, ByVal sPrestamo As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, Optional ByVal bExtracto As Boolean = False, Optional ByVal bMigracion As Boolean = False) As XmlDocument
        ' Traces the loan and installment on entry.
        Trace.we7Trace.GetInstance.escribir(1, "Prestamo " & sPrestamo & " Cuota: " & iNoCuota, "prestamo_getTRXCuotaResumenTrxV2 Inicio")
        Dim xRetorno As New XmlDocument
        Dim oSql As New GSQL(gsConexion)
        Dim oDatoSQL As New SqlClient.SqlParameter

        ' The command comes from the caller and may hold parameters from earlier use, so they are
        ' cleared before the three below are added.
        oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure
        oCmdEjecutar.Parameters.Clear()

        'GET DE PRESTAMOS DIARIOS 
        oCmdEjecutar.CommandText = "SP_GETTRXPrestamosDetalleV4"
        oDatoSQL = oCmdEjecutar.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        oDatoSQL.Value = Me.gsIdKatios
        oDatoSQL = oCmdEjecutar.Parameters.Add("@IdPrestamo ", SqlDbType.BigInt)
        oDatoSQL.Value = sPrestamo
        oDatoSQL = oCmdEjecutar.Parameters.Add("@Extracto ", SqlDbType.Bit)
        ' Migration always sends 0 for @Extracto, whatever bExtracto says.
        If bMigracion = True Then
            oDatoSQL.Value = 0
        Else
            oDatoSQL.Value = bExtracto
        End If
        Dim lngRetorno As Int64
        Dim srtDEtalleRetorno As String
        Dim aDocumento As XmlDocument
        ' lngRetorno and srtDEtalleRetorno are filled by the call; 0 is treated as success.
        aDocumento = oSql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lngRetorno, srtDEtalleRetorno, False)
        If lngRetorno = 0 Then
            ' The branch follows bExtracto, not the bit that was sent. With bMigracion and
            ' bExtracto both True, the procedure gets 0 but the whole document is still returned
            ' unfiltered.
            If bExtracto = False Then
                Dim stringRetorno = "<RESPUESTA>"
                ' Keeps only Diario children of the root whose PrstmsEnc child has a CUOTA
                ' attribute equal to the installment as text. For example, 3 builds
                ' Diario[PrstmsEnc/@CUOTA='3'], which would not match "03". If nothing matches,
                ' the result is an empty RESPUESTA.
                For Each nodoTrx As XmlNode In aDocumento.DocumentElement.SelectNodes("Diario[PrstmsEnc/@CUOTA='" & iNoCuota & "']")
                    stringRetorno = stringRetorno & nodoTrx.OuterXml
                Next
                stringRetorno = stringRetorno & "</RESPUESTA>"
                ' Reloads the same document object, replacing the full result with the filtered
                ' one.
                aDocumento.LoadXml(stringRetorno)
                Return aDocumento
            Else
                Return aDocumento
            End If
        Else
            ' The code and detail are joined with no separator, so code 5 with detail "x" gives
            ' "5x".
            aDocumento.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lngRetorno & srtDEtalleRetorno & "</DESCRIPCION></RESPUESTA>")
            Return aDocumento
        End If
    End Function

#End Region

#Region "PUBLICO"


#End Region

    ''' <summary>
    ''' Missing parameter nodes leave day, month and year at 0 and the request type empty. A
    ''' non-numeric DIA, MES or ANIO fails the implicit Integer conversion and ends in the catch,
    ''' which returns a 10003 error with the exception message.
    ''' </summary>
    Public Function getTBLResumido(xParametros As XmlDocument) As XmlDocument
        Dim oGlobales As Globales = Globales.GetInstance()
        Try

            Dim xRetorno As New XmlDocument
            Dim oSql As New GSQL(gsConexion)

            Dim sQuery As String
            Dim sRetorno As String
            Dim sRTA As String = "<RESPUESTA>"
            Dim iMes As Integer = 0, iDia As Integer = 0, iAño As Integer = 0
            Dim sTipo As String = ""
            Dim lRetorno As Int64
            Dim dtDiarios As System.Xml.XmlDocument
            ' Pide el resumen

            If Not xParametros.SelectSingleNode("/RESPUESTA/DIA") Is Nothing Then
                iDia = xParametros.SelectSingleNode("/RESPUESTA/DIA").InnerText
            End If
            If Not xParametros.SelectSingleNode("/RESPUESTA/MES") Is Nothing Then
                iMes = xParametros.SelectSingleNode("/RESPUESTA/MES").InnerText
            End If
            If Not xParametros.SelectSingleNode("/RESPUESTA/ANIO") Is Nothing Then
                iAño = xParametros.SelectSingleNode("/RESPUESTA/ANIO").InnerText
            End If
            If Not xParametros.SelectSingleNode("/RESPUESTA/SOLICITUD") Is Nothing Then
                sTipo = xParametros.SelectSingleNode("/RESPUESTA/SOLICITUD").InnerText
            End If
            ' Resumen
            If sTipo.ToUpper = "VENTA" Then
                sQuery = " SELECT TP.FechaHoraCreacion," &
                        "SXF.Nombre as Descripcion, DATEDIFF(HOUR ,TP.FechaHoraCreacion, GETDATE()) as Tiempo  ," &
                        "TP.SubEstado as EstadoGeneral " &
                        "FROM ProyVentas  SXF with(nolock)  INNER JOIN TPROCESOS TP with(nolock) ON  " &
                        "TP.IDKatios = SXF.IdKatios AND TP.Ctivo = SXF.Proyecto  WHERE TP.EstadoGeneral ='PROCESO' FOR XML RAW, TYPE "

            Else
                sQuery = " SELECT TP.FechaHoraCreacion," &
                     "SXF.Descripcion, DATEDIFF(HOUR ,TP.FechaHoraCreacion, GETDATE()) as Tiempo  ," &
                     "TP.SubEstado as EstadoGeneral " &
                     "FROM SolicitudesxFondo  SXF with(nolock)  INNER JOIN TPROCESOS TP with(nolock) ON  " &
                     "TP.IDKatios = SXF.IdKatios AND TP.Ctivo = SXF.IDSOLICITUD  WHERE TP.EstadoGeneral ='PROCESO' and " &
                     "TP.SubEstado IN ('REVALIDACION','MOTOR3','MOTOR4','POSTRADICACION','PREREGISTRO','ALERTA') FOR XML RAW, TYPE "

            End If

            dtDiarios = oSql.sql_SeleccionRegistrosXML(sQuery, lRetorno, sRetorno)
            ' Codes 0 and 1 are both accepted; any other code stops the method with an error.
            If lRetorno <> 0 And lRetorno <> 1 Then
                Return oGlobales.ArmarRtaError("10003", lRetorno & sRetorno)
            End If
            ' Only the inner rows are kept, wrapped in RESUMEN.
            sRTA += "<RESUMEN>" & dtDiarios.DocumentElement.InnerXml & "</RESUMEN>"
            ' TOTALES DE ESTADOS
            dtDiarios = New XmlDocument
            If sTipo.ToUpper = "VENTA" Then
                ' Counts processes by EstadoGeneral twice, tagging the rows DIARIO for the exact
                ' day and MENSUAL for the whole month, and joins both with UNION ALL. If DIA is
                ' missing, iDia stays 0; DAY() never returns 0, so no DIARIO rows come back while
                ' MENSUAL rows still do.
                sQuery = " SELECT C1.* FROM(  SELECT 'DIARIO' AS TIPO, EstadoGeneral, COUNT(ESTADOGENERAL) AS COUNTESTADO " &
                            " FROM TProcesos with(nolock) WHERE DAY(FECHAHORACREACION) = '" & iDia & "' AND MONTH(FECHAHORACREACION) = '" & iMes & "' " &
                            "AND YEAR(FECHAHORACREACION)='" & iAño & "' AND IDProceso ='VENTA'  GROUP BY EstadoGeneral  UNION ALL  " &
                            "SELECT 'MENSUAL' AS TIPO, EstadoGeneral, COUNT(ESTADOGENERAL) AS COUNTESTADO  FROM TProcesos with(nolock) WHERE MONTH(FECHAHORACREACION) = '" & iMes & "' AND YEAR(FECHAHORACREACION)='" & iAño & "' AND IDProceso ='VENTA'  GROUP BY EstadoGeneral   ) AS C1 FOR XML AUTO, TYPE "

            Else
                ' Same counts as the sales branch, restricted to IDProceso SOLICITUDES.
                sQuery = " SELECT C1.* FROM(  SELECT 'DIARIO' AS TIPO, EstadoGeneral, COUNT(ESTADOGENERAL) AS COUNTESTADO " &
                            " FROM TProcesos with(nolock) WHERE DAY(FECHAHORACREACION) = '" & iDia & "' AND MONTH(FECHAHORACREACION) = '" & iMes & "' " &
                            "AND YEAR(FECHAHORACREACION)='" & iAño & "' AND IDProceso ='SOLICITUDES'  GROUP BY EstadoGeneral  UNION ALL  " &
                            "SELECT 'MENSUAL' AS TIPO, EstadoGeneral, COUNT(ESTADOGENERAL) AS COUNTESTADO  FROM TProcesos with(nolock) WHERE MONTH(FECHAHORACREACION) = '" & iMes & "' AND YEAR(FECHAHORACREACION)='" & iAño & "' AND IDProceso ='SOLICITUDES'  GROUP BY EstadoGeneral   ) AS C1 FOR XML AUTO, TYPE "

            End If

            dtDiarios = oSql.sql_SeleccionRegistrosXML(sQuery, lRetorno, sRetorno)
            If lRetorno <> 0 And lRetorno <> 1 Then
                Return oGlobales.ArmarRtaError("10003", lRetorno & sRetorno)
            End If
            ' Count rows go under DATOSGEN with their TIPO, so the reader tells daily from monthly
            ' totals by that attribute.
            sRTA += "<DATOSGEN>" & dtDiarios.DocumentElement.InnerXml & "</DATOSGEN>"
            ' Procesos EA
            dtDiarios = New XmlDocument
            ' Takes the six rows with the highest IdProceso. ISNULL makes Tiempo 0 when
            ' FechaInicio is null.
            sQuery = " SELECT top 6 PEA.FechaInicio, PER.Nombres, PEA.TipoProceso, " &
                        "  DATEDIFF(HOUR,ISNULL(pea.FechaInicio, GETDATE()), GETDATE()) AS Tiempo, PEA.Avance " &
                        " FROM ProcesosEA PEA with(nolock) " &
                        " INNER JOIN Personas PER with(nolock) ON PER.NDoc = PEA.NDoc AND PER.TDoc = PEA.TDoc ORDER BY PEA.IdProceso DESC  FOR XML RAW, TYPE "
            ' This query's code is not checked here. It is checked below, where 0 and 1 both
            ' pass.
            dtDiarios = oSql.sql_SeleccionRegistrosXML(sQuery, lRetorno, sRetorno)
            sRTA += "<PROCESOEA>" & dtDiarios.DocumentElement.InnerXml & "</PROCESOEA>"

            sRTA += "</RESPUESTA>"
            ' The assembled text is parsed here, so the sections must form well-formed XML under
            ' one RESPUESTA root.
            xRetorno.LoadXml(sRTA)
            ' Only the last query's code decides the outcome. As for the earlier queries, 0 and 1
            ' both return the summary.
            If lRetorno = 0 Or lRetorno = 1 Then
                Return xRetorno
            End If
            Return oGlobales.ArmarRtaError("10003", lRetorno & sRetorno)

        Catch ex As Exception
            ' Exceptions from parsing, conversion or the queries all come back as error 10003
            ' carrying the exception text.
            Return oGlobales.ArmarRtaError("10003", ex.Message)
        End Try

    End Function

End Class
