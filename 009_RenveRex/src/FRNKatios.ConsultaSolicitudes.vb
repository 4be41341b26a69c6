Imports System.Data.SqlClient
Imports System.Xml
Imports System.Net.Mail
Imports Trace.Trace
Imports System.Math
Imports OfficeOpenXml

Partial Public Class FRNKatios

#Region "Consulta Solicitudes"

    Public Function empresa_SolicitudesSinAsignar(isEstadoP As String, isSubEstado As String, TDocFuncionario As String, NDocFuncionario As String,
                                                  sIdProceso As String, sBusqueda As String, sCausales As String) As XmlDocument


        Dim loXMLD As New XmlDocument
        Dim gsql As New GSQL(gsConexion)
        Dim lsSQL As String
        Dim lsRta As String
        Dim lsCriterio As String
        Dim llValor As Long, lsError As String
        Dim lsConsultaC As String
        Dim lsFuncionario As String = String.Empty

        ''defino si el funcionario logeado es un supervisor o director
        If NDocFuncionario = "-1" Then
            lsFuncionario = "-1"
            NDocFuncionario = ""
        End If

        Dim gfun As Globales
        gfun = Globales.GetInstance

        lsSQL = ""
        lsSQL &= " set dateformat ymd;"
        lsSQL &= " SELECT  "
        lsSQL &= " SXF.IdKatios,ltrim(rtrim(IdSolicitud)) AS IdSolicitud,Fecha,TPR.SubEstado AS Estado,"
        lsSQL &= " Dias,Valor,Plazo,ValorCuota,ValorAdmin,"
        lsSQL &= " Interes,Producto,ValorSeguro, "
        lsSQL &= " SEGFactor,SXF.NDoc,SXF.TDoc,Solidarios,Descripcion,"
        lsSQL &= " (select COUNT(cp.idkatios) from CausalesXProceso cp WITH(NOLOCK) where cp.IdKatios='" & gsIdKatios & "' and cp.Ctivo=SXF.IDSOLICITUD AND CP.CPEstado='ACTIVO') as Observacion,"
        lsSQL &= " TDP.NDoc AS NDocFuncionarioA,"
        lsSQL &= " TDP.TDoc AS TDocFuncionarioA,"
        lsSQL &= "  TPR.Estado AS EstadoP, ISNULL(TPR.PRPrioridad,3) AS PRPrioridad, ISNULL (SXF.PCIdCuenta,'') AS CuentaDesembolso,ISNULL (SXF.Desembolso,'') AS TipoDesembolso,"
        lsSQL &= " SXF.KAsociada,SXF.Comercial,SXF.PGCodigo,SXF.OFCodigo"
        lsSQL &= " ,isnull(TPR.TDoc,'') AS TDocAsig,isnull(TPR.NDoc,'') AS NDocAsig "
        lsSQL &= " FROM"
        lsSQL &= " SolicitudesxFondo SXF WITH(NOLOCK) "
        lsSQL &= " INNER JOIN TProcesos TPR WITH(NOLOCK) ON SXF.IdKatios=TPR.IDKatios AND SXF.IdSolicitud=TPR.Ctivo and TPR.IDPROCESO='SOLICITUDES'"
        lsSQL &= " INNER JOIN TDetalleProcesos TDP WITH(NOLOCK) ON SXF.IdKatios=TDP.IDKatios AND SXF.IdSolicitud=TDP.Ctivo and TPR.IDPROCESO='SOLICITUDES'"
        lsSQL &= " " & vbTab & "AND TDP.IDDiario = (SELECT MAX(IDDiario) FROM TDetalleProcesos WITH(NOLOCK) "
        lsSQL &= " " & vbTab & "WHERE IDKatios='" & gsIdKatios & "' AND Ctivo=SXF.IdSolicitud)"
        lsSQL &= " WHERE SXF.IdKatios='" & gsIdKatios & "'"

        'realizo la consulta por id solicitud
        If sIdProceso <> String.Empty Then
            lsSQL &= " AND SXF.IdSolicitud='" & Replace(sIdProceso, "'", "''") & "' "
        End If

        Dim lbInactGeneral As Boolean = False
        Dim bBusquedas As Boolean = False
        lsCriterio = String.Empty
        Dim bQtermO As Boolean = False
        Dim lsEstadoB As String
        If sBusqueda.Split(";").Count = 3 AndAlso sBusqueda.Split(";")(0).Trim.Equals("LOCAL") Then
            bBusquedas = True
            If sBusqueda.Split(";")(1).Trim.Equals("TRUE") Then
                lbInactGeneral = True
            End If
            lsEstadoB = sBusqueda
            If sBusqueda IsNot Nothing AndAlso sBusqueda.Split(";").Count > 2 Then
                sBusqueda = sBusqueda.Split(";")(2).Trim
            End If

            If sBusqueda <> String.Empty Then
                'Consulta para buscar las solicitudes
                If (IsNumeric(sBusqueda) AndAlso CDbl(sBusqueda) <= 1000000) Then
                    lsCriterio = " AND CAST(SXF.IdSolicitud as NUMERIC(18,0))= '" & Replace(sBusqueda, "'", "''") & "' "
                ElseIf (IsNumeric(sBusqueda) AndAlso CDbl(sBusqueda) > 1000000) Then
                    lsCriterio = " AND SXF.NDoc = '" & Replace(sBusqueda, "'", "''") & "' "
                Else
                    lsCriterio = " AND SXF.Descripcion like '%" & Replace(sBusqueda, "'", "''") & "%' "
                End If

                'Buscar los datos para las ultimas 2 fechas
                Dim DateFin, DateIni As Date
                If Not lbInactGeneral Then 'Si no trae inactivos en general
                    DateIni = Now.Year & "/" & Now.Month & "/01"
                    lsConsultaC = " SELECT COUNT(1) FROM SolicitudesxFondo SXF with(nolock) WHERE SXF.IdKatios = '" & gsIdKatios.Trim & "' "
                    lsConsultaC = lsConsultaC & lsCriterio
                    lsConsultaC = lsConsultaC & " AND SXF.Fecha >= '" & DateIni.ToString("yyyy/MM/dd") & " 00:00:00' "
                    lsRta = gsql.sql_SeleccionValor(lsConsultaC, llValor, lsError)
                    lsRta = "0"
                    bQtermO = True 'Pasa a consultar las terminadas
                    If llValor = 0 Then
                        If Not lsRta.Trim.Equals("0") Then 'Si encontró solicitudes en el mes en curso
                            bQtermO = True
                            lsCriterio = lsCriterio & " AND SXF.Fecha >= '" & DateIni.ToString("yyyy/MM/dd") & " 00:00:00' "
                        End If
                    Else
                        Return gfun.ArmarRtaError("10003", llValor & lsError)
                    End If
                    If Not bQtermO Then  'Consulta si tiene radicadas en el mes anterior
                        DateFin = DateIni
                        DateIni = DateFin.AddMonths(-2)
                        lsConsultaC = " SELECT COUNT(1) FROM SolicitudesxFondo SXF with(nolock) WHERE SXF.IdKatios = '" & gsIdKatios.Trim & "' "
                        lsConsultaC = lsConsultaC & lsCriterio
                        lsConsultaC = lsConsultaC & " AND SXF.Fecha BETWEEN '" & DateIni.ToString("yyyy/MM/dd") & " 00:00:00 ' AND '" & DateFin.ToString("yyyy/MM/dd") & " 23:59:59' "
                        lsRta = gsql.sql_SeleccionValor(lsConsultaC, llValor, lsError)
                        If llValor = 0 Then
                            If Not lsRta.Trim.Equals("0") Then 'Si encontró solicitudes en el mes anterior
                                bQtermO = True
                                lsCriterio = lsCriterio & " AND SXF.Fecha BETWEEN '" & DateIni.ToString("yyyy/MM/dd") & " 00:00:00 ' AND '" & DateFin.ToString("yyyy/MM/dd") & " 23:59:59' "
                            End If
                        Else
                            Return gfun.ArmarRtaError("10003", llValor & lsError)
                        End If
                    End If
                    If Not bQtermO Then 'Consulta si tiene radicadas en el penultimo mes
                        DateFin = DateIni
                        DateIni = DateFin.AddMonths(-2)
                        lsConsultaC = " SELECT COUNT(1) FROM SolicitudesxFondo SXF with(nolock) WHERE SXF.IdKatios = '" & gsIdKatios.Trim & "' "
                        lsConsultaC = lsConsultaC & lsCriterio
                        lsConsultaC = lsConsultaC & " AND SXF.Fecha BETWEEN '" & DateIni.ToString("yyyy/MM/dd") & " 00:00:00 ' AND '" & DateFin.ToString("yyyy/MM/dd") & " 23:59:59' "
                        lsRta = gsql.sql_SeleccionValor(lsConsultaC, llValor, lsError)
                        If llValor = 0 Then
                            If Not lsRta.Trim.Equals("0") Then 'Si encontró solicitudes en el penultimo mes
                                bQtermO = True
                                lsCriterio = lsCriterio & " AND SXF.Fecha BETWEEN '" & DateIni.ToString("yyyy/MM/dd") & " 00:00:00 ' AND '" & DateFin.ToString("yyyy/MM/dd") & " 23:59:59' "
                            End If
                        Else
                            Return gfun.ArmarRtaError("10003", llValor & lsError)
                        End If
                    End If
                End If

            Else
                'Se agrega esta condición para que no traiga todas las solicitudes que hay en la BD
                If Not Idkatios = "ORIGINAR" Then
                    lsCriterio = lsCriterio & " AND SXF.Fecha >= '" & Now.AddDays(-30).ToString("yyyy/MM/dd") & " 00:00:00' "
                End If
            End If
            lsSQL &= lsCriterio
        End If

        If Not bBusquedas Then

            'Esta condición busca por id Descripcion y NDoc
            If Not sBusqueda = String.Empty Then
                lsSQL &= " AND (SXF.NDoc like '%" & Replace(sBusqueda, "'", "''") & "%'"
                lsSQL &= "  OR IdSolicitud like '%" & Replace(sBusqueda, "'", "''") & "%'"
                lsSQL &= "  OR Descripcion like '%" & Replace(sBusqueda, "'", "''") & "%')"
            End If
        End If

        If Not lbInactGeneral Then 'No se traen los inactivos en general
            lsSQL &= " and TPR.EstadoGeneral<> 'terminado'"
        End If

        If Not NDocFuncionario = String.Empty Then
            If Not isSubEstado = String.Empty Then
                lsSQL &= " AND ((TPR.SubEstado in ('" & Replace(isSubEstado, "'", "''").Replace(",", "','") & "') AND"
            Else
                lsSQL &= " AND ("
            End If
            lsSQL = lsSQL & "  TPR.NDoc='" & Replace(NDocFuncionario, "'", "''") & "' AND TPR.TDoc='" & Replace(TDocFuncionario, "'", "''") & "')  "
        Else

            If Not isSubEstado = String.Empty Then
                lsSQL &= " AND (TPR.SubEstado in ('" & Replace(isSubEstado, "'", "''").Replace(",", "','") & "') "
            End If
            sBusqueda = lsEstadoB
            If Not sBusqueda Is Nothing Then
                If sBusqueda.Split(";").Count = 3 Then
                    If sBusqueda.Split(";")(2).Trim() = "" AndAlso lsFuncionario <> "-1" Then
                        lsSQL &= " AND (TPR.NDoc IS NULL or TPR.NDoc='') "
                    End If
                End If
            End If
        End If

        If Not Trim(sCausales) = String.Empty Then 'existe Causales?
            'NO se filtra para que siempre salgan las solicitudes sin asignar de los causales
            Dim loXMLUSU As New XmlDocument
            loXMLUSU = Me.usuariosSistema_lista(gsUsuarioActual)
            lsSQL &= "  OR  ( TPR.EstadoGeneral<> 'terminado' and SXF.IdSolicitud IN (SELECT Ctivo FROM CausalesXProceso CXP WHERE "
            lsSQL = lsSQL & " CXP.IdKatios='" & Me.Idkatios & "' AND CXP.CNo IN (SELECT VALUE FROM SPLIT(',','" & Replace(sCausales, "'", "''") & "')) AND CXP.CPEstado='Activo' "
            If Not loXMLUSU.SelectSingleNode("/RESPUESTA/USU[@NDOC='" & NDocFuncionario & "']") Is Nothing AndAlso Not loXMLUSU.SelectSingleNode("/RESPUESTA/USU[@NDOC='" & NDocFuncionario & "']").Attributes("OFICINA").InnerText = "0" Then
                lsSQL = lsSQL & " and SXF.OFCodigo IN (SELECT OFCodigo FROM OficinasXUsuario OFU WHERE OFU.IDKatios=SXF.IdKatios AND OFU.NDoc='" & Replace(NDocFuncionario, "'", "''") & "' AND OFU.TDoc='" & Replace(TDocFuncionario, "'", "''") & "' )"
            End If
            lsSQL = lsSQL & "))"
        End If

        If Not isSubEstado = String.Empty Then
            lsSQL &= " )"
        End If

        lsSQL &= " " & vbTab & "ORDER BY ISNULL(TPR.PRPrioridad,3) ASC,TPR.FechaHoraCreacion ASC  FOR XML RAW,TYPE"

        loXMLD = gsql.sql_SeleccionRegistrosXML(lsSQL, llValor, lsError)
        If llValor = 0 Then
            Return loXMLD
        Else
            Return gfun.ArmarRtaError("10003", llValor & lsError)
        End If
    End Function

    Public Function empresa_SolicitudesxFondo(ByVal iiTipo As Integer) As XmlDocument
        Dim loXMLSolicitud As New XmlDocument
        Dim gsql As New GSQL(gsConexion)
        Dim lsSQL As String
        Dim llValor As Long, lsError As String
        Dim gfun As Globales
        Dim ldAhora As Date
        Dim lsFechaFin As String

        gfun = Globales.GetInstance()

        'Definir las fechas sobre las cuales se va a realizar la consulta para el mes en curso
        ldAhora = Now
        lsFechaFin = ldAhora.Year & "/" & ldAhora.Month & "/01"

        Select Case iiTipo
            Case 1 'Solicitudes No radicadas (Las que no han sido radicadas a Fondos ni siquiera en este KAtios)
                lsSQL = ""
                lsSQL &= " select  IdSolicitud, Sol.TDoc, Sol.NDoc, Fecha, FechaDesembolso, Sol.Estado, Valor, Plazo, Tipo, IdKatiosOrigen,"
                lsSQL &= " Usu.Nombre, Usu.Celular, Usu.PEREmail, Usu.OCUEmpresa, Usu.OCUCargo "
                lsSQL &= " from Solicitudes Sol  "
                lsSQL &= " inner join Usuarios Usu ON Sol.IdUsuario = Usu.IdUsuario "
                lsSQL &= " WHERE "
                lsSQL &= " (Sol.Estado='Proceso' and  "
                lsSQL &= " IdSOlicitud+IdKatiosOrigen not in (select IdSOlicitud+IdKatios from SolicitudesXFondo) and IdKatiosOrigen <>'CC' ) "
                lsSQL &= " OR "
                lsSQL &= " (Sol.Estado='Proceso' and  "
                lsSQL &= " IdKatiosOrigen ='CC' and  "
                lsSQL &= " IdSOlicitud not in (select IdSOlicitud from SolicitudesXFondo)) "
                lsSQL &= " ORDER BY sol.fecha DESC for xml raw, type "

            Case 2 'Solicitudes Radicadas pendientes de Estudio
                lsSQL = ""
                lsSQL &= " SELECT   solicitudesxfondo.IdKatios, solicitudesxfondo.IdSolicitud, solicitudesxfondo.fecha, solicitudesxfondo.estado, solicitudes.valor, solicitudes.plazo, solicitudes.celular, solicitudes.IdUsuario, solicitudes.estado as EstadoSolicitud, solicitudes.fecha as fechasolicitud, solicitudes.Tipo, solicitudes.IdKatiosOrigen   "
                lsSQL &= " FROM         solicitudesxfondo INNER JOIN "
                lsSQL &= " solicitudes ON solicitudesxfondo.IdSolicitud = solicitudes.IdSolicitud  "
                lsSQL &= " WHERE     (solicitudesxfondo.IdKatios = '" & gsIdKatios & "')  "
                lsSQL &= " ORDER BY solicitudesxfondo.fecha DESC for xml raw, type "

            Case 3 'Solicitudes en Estado Comite Pendientes de Desembolso 
                lsSQL = ""
                lsSQL &= " SELECT   SXF.IdKatios, SXF.IdSolicitud, SXF.Fecha, SXF.Estado, SXF.Valor, SXF.Plazo, ISNULL(PER.Celular,'') AS Celular, SXF.NDoc , SXF.TDoc, SXF.Descripcion  "
                lsSQL &= " FROM         solicitudesxfondo SXF INNER JOIN "
                lsSQL &= " personas PER ON PER.NDoc=SXF.NDoc and PER.TDoc=SXF.TDoc and PER.idkatios=SXF.idkatios  "
                lsSQL &= " WHERE     (SXF.IdKatios = '" & gsIdKatios & "' and SXF.Estado='Comite')  "
                lsSQL &= " ORDER BY SXF.fecha DESC for xml raw, type "


        End Select

        loXMLSolicitud = gsql.sql_SeleccionRegistrosXML(lsSQL, llValor, lsError)
        If llValor = 0 Then
            Return loXMLSolicitud
        Else
            Return gfun.ArmarRtaError("10003", llValor & lsError)
        End If
    End Function

    Public Function getCDinamicos(ByVal nombreP As String) As String
        Dim llvalor As Long
        Dim lserror As String
        Dim lsCDinamicas As String
        Dim lsEBD As String = getEmpresaBDat()
        Dim gsql As New GSQL(lsEBD)


        Dim sSQL As Object = "  select CDinamicas from ProductosxFondo where IdKatios = '" & Me.Idkatios & "' and Nombre ='" & Replace(nombreP, "'", "''") & "'"


        lsCDinamicas = gsql.sql_SeleccionValor(sSQL, llvalor, lserror)
        If llvalor <> 0 And llvalor <> 1 Then Throw New Exception("10003 " & llvalor & lserror)
        Return lsCDinamicas


    End Function

    Public Function empresa_ProductosxFondo(Optional ByVal sProducto As String = "") As XmlDocument


        Dim loXmlResp As New XmlDocument
        Dim gsql As New GSQL(gsConexion)
        Dim lsSQL As String
        Dim lnError As Long
        Dim lsError As String

        'Definición de la consulta
        lsSQL = "SELECT * "
        lsSQL &= "FROM ProductosxFondo pxf WITH(NOLOCK) "
        lsSQL &= "WHERE pxf.idkatios = '" & Me.gsIdKatios & "' "
        If sProducto Is Nothing Or (sProducto IsNot Nothing AndAlso sProducto.Trim().Equals(String.Empty)) Then
            lsSQL &= "AND pxf.Nombre IS NOT NULL FOR XML RAW, TYPE "
        Else
            lsSQL &= "AND pxf.Nombre = '" & Replace(sProducto, "'", "''") & "' FOR XML RAW, TYPE "
        End If

        loXmlResp = gsql.sql_SeleccionRegistrosXML(lsSQL, lnError, lsError)
        If lnError = 0 Then
            Try
                gsql.closeConnection()
                gsql = Nothing
            Catch ex As Exception

            End Try
            Return loXmlResp
        Else
            Try
                gsql.closeConnection()
                gsql = Nothing
            Catch ex As Exception

            End Try
            loXmlResp.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lnError & lsError & "</DESCRIPCION></RESPUESTA>")
            Return loXmlResp
        End If

    End Function

    Public Function empresa_TransaccionesxFondo() As XmlDocument
        Dim loXmlResp As New XmlDocument
        Dim gsql As New GSQL(gsConexion)
        Dim lsSQL As String
        Dim lnError As Long
        Dim lsError As String
        lsSQL = " SELECT * from TRXxFondo "
        lsSQL &= " where IdKatios='" & gsIdKatios & "' for xml raw,type "
        loXmlResp = gsql.sql_SeleccionRegistrosXML(lsSQL, lnError, lsError)
        If lnError = 0 Then
            Try
                gsql.closeConnection()
                gsql = Nothing
            Catch ex As Exception

            End Try
            Return loXmlResp
        Else
            Try
                gsql.closeConnection()
                gsql = Nothing
            Catch ex As Exception

            End Try
            loXmlResp.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lnError & lsError & "</DESCRIPCION></RESPUESTA>")
            Return loXmlResp
        End If

    End Function

    Public Function empresa_Transacciones() As XmlDocument
        Dim loXmlResp As New XmlDocument
        Dim gsql As New GSQL(gsConexion)
        Dim lsSQL As String
        Dim lnError As Long
        Dim lsError As String

        lsSQL = " SELECT LTRIM(RTRIM(IdTrx)) AS IdTrx,Descripcion,PIN1,PIN2,PIN3,PIN4,PIN5,CtivoDefault,Xsl,Sigla,Tipo,IdKatios,TRXForma,TRXCuentas,TRXDefinicion,DocIMP from TRX " & " where IdKatios = '" & Me.gsIdKatios & "'"
        lsSQL &= "  for xml raw,type "
        loXmlResp = gsql.sql_SeleccionRegistrosXML(lsSQL, lnError, lsError)
        If lnError = 0 Then
            Try
                gsql.closeConnection()
                gsql = Nothing
            Catch ex As Exception

            End Try
            Return loXmlResp
        Else
            Try
                gsql.closeConnection()
                gsql = Nothing
            Catch ex As Exception

            End Try
            loXmlResp.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lnError & lsError & "</DESCRIPCION></RESPUESTA>")
            Return loXmlResp
        End If
    End Function

    Public Overloads Function empresa_DetalleInfCuenta(ByVal isIdCuenta As String) As XmlDocument
        Dim gsql As New GSQL(gsConexion)
        Dim lsSQL As String
        Dim llError As Long
        Dim lsError As String
        Dim loTrax As AdminXml
        Dim lsTRX As String
        Dim xmlResumenP As New XmlDocument
        Dim xmlResumen As New XmlDocument
        Dim xmlDComprador As New XmlDocument
        Dim xmlDComprado As New XmlDocument
        Dim xmlAmortizacion As New XmlDocument
        Dim xmlRetorno As XmlDocument
        xmlRetorno = New XmlDocument

        Dim xmlNodoAdd As XmlNode
        Dim xmlDocumentNews As System.Xml.XmlDocument

        Dim gfun As Globales
        gfun = Globales.GetInstance

        lsSQL = " SELECT * "
        lsSQL += " FROM Cuentas "
        lsSQL &= " where IdCuenta = '" & Replace(isIdCuenta, "'", "''") & "' " & " for xml Auto "

        xmlResumenP = gsql.sql_SeleccionRegistros(lsSQL, llError, lsError)

        If llError = 0 Then

            loTrax = New AdminXml(xmlResumenP)

            lsTRX = loTrax.XmlTraerValorAtributo("/RESPUESTA/Cuentas", "Numero", False)
            lsSQL = " SELECT * "
            lsSQL += " FROM CuentasLinea "
            lsSQL &= " where Numero = '" & Replace(lsTRX, "'", "''") & "' and Idkatios='" & Me.gsIdKatios & "' " & " for xml Auto "

            llError = 0
            lsError = ""

            xmlResumen = gsql.sql_SeleccionRegistros(lsSQL, llError, lsError)
            If llError <> 0 And llError <> 1 Then Return gfun.ArmarRtaError("10003", llError & lsError)

            lsSQL = " SELECT VXF.IdCuenta as CuentaOrden,VXF.FCompra,VXF.FPPago,VXF.Tasa,VXF.XMil,VXF.FondoR,VXF.TDocF,VXF.NDocF,VXF.ValorNegociacion,VXF.ValorFondoR,VXF.ValorCostos,"
            lsSQL &= " VXF.ValorIngreso, VXF.SaldoNegociacion,"
            lsSQL &= " VND.TipoDocumento, VND.FechaVencimiento, VND.NoDocumento, VND.Banco, VND.CuentaBancaria, VND.TDocOrigen, VND.NDocOrigen, VND.Dias, VND.ValorNegociacion,"
            lsSQL &= " VND.ValorFondoR, VND.ValorCostos, VND.ValorIngreso, VND.Cuota, VND.CapitalAlVencimiento, VND.TipoF"
            lsSQL &= " FROM"
            lsSQL &= " VentaXFondo VXF"
            lsSQL &= " INNER JOIN VentaDetalle VND ON VXF.IdCuenta=VND.IdCuenta AND  VXF.IdPrestamo=VND.IdPrestamo AND VXF.IdKatios=VND.IdKatios "
            lsSQL &= " WHERE VXF.IDKatios='" & gsIdKatios & "' AND VXF.IdPrestamo='" & Replace(isIdCuenta, "'", "''") & "'"
            lsSQL &= " ORDER BY VND.Cuota ASC FOR XML AUTO, TYPE"

            llError = 0
            lsError = ""


            xmlDComprador = gsql.sql_SeleccionRegistrosXML(lsSQL, llError, lsError)
            If llError <> 0 And llError <> 1 Then Return gfun.ArmarRtaError("10003", llError & lsError)

            lsSQL = " SELECT Dias,ValorNegociacion,ValorFondoR,ValorCostos,ValorIngreso,Cuota,FechaVencimiento,CapitalAlVencimiento FROM Amortizacion "
            lsSQL &= " WHERE IDKatios='" & gsIdKatios & "' AND IdPrestamo='" & Replace(isIdCuenta, "'", "''") & "' ORDER BY Cuota ASC FOR XML AUTO, TYPE"
            llError = 0
            lsError = ""

            xmlAmortizacion = gsql.sql_SeleccionRegistrosXML(lsSQL, llError, lsError)
            If llError <> 0 And llError <> 1 Then Return gfun.ArmarRtaError("10003", llError & lsError)

            lsSQL = " SELECT Prestamos.*, VCD.IdCaptura,VCD.Valor AS ValorVCD, VCD.Descripcion as DescripcionVCD  FROM Prestamos "

            lsSQL &= " LEFT JOIN ValoresCapturasDinamicas VCD ON PRESTAMOS.Solicitud=VCD.NoProducto AND VCD.IdKatios=PRESTAMOS.IdKatios "
            lsSQL = lsSQL & " WHERE PRESTAMOS.IdPrestamo = '" & Replace(isIdCuenta, "'", "''") & "' and  PRESTAMOS.IdKatios='" & gsIdKatios & "'"
            lsSQL &= " FOR XML AUTO, TYPE"
            llError = 0
            lsError = ""

            xmlDComprado = gsql.sql_SeleccionRegistrosXML(lsSQL, llError, lsError)
            If llError <> 0 And llError <> 1 Then Return gfun.ArmarRtaError("10003", llError & lsError)


            xmlRetorno.LoadXml("<RESUMEN>" & xmlResumenP.InnerXml & xmlResumen.InnerXml & xmlDComprado.InnerXml & xmlDComprador.DocumentElement.InnerXml & "<AMORTIZACION>" & xmlAmortizacion.DocumentElement.InnerXml & "</AMORTIZACION></RESUMEN>")

            If llError = 0 Then
                xmlDocumentNews = New XmlDocument
                armarXMLAdicionales(xmlRetorno, "RESPUESTA/Prestamos", xmlDocumentNews, xmlNodoAdd)
                xmlRetorno.DocumentElement.SelectSingleNode("RESPUESTA/Prestamos").AppendChild(xmlNodoAdd)

                xmlNodoAdd = xmlRetorno.CreateElement("ADICIONALESGRUPO")
                xmlNodoAdd.AppendChild(xmlRetorno.ImportNode(xmlDocumentNews.DocumentElement, True))
                xmlRetorno.DocumentElement.SelectSingleNode("RESPUESTA/Prestamos").AppendChild(xmlNodoAdd)
            End If

            Return xmlRetorno
        Else
            Return gfun.ArmarRtaError("10003", llError & lsError)
        End If

    End Function

    Public Function usuario_Solicitud(ByVal isUsuario As String) As Boolean

        Dim llValor As Long
        Dim lsSQL As String
        Dim lsRespuesta As String
        Dim lsError As String
        Dim lsConnEmpresa As String = getEmpresaBDat()
        Dim gsql As New GSQL(lsConnEmpresa)


        If gsIdKatios = "" Then
            Return False
        End If

        'Definición de la consulta
        lsSQL = "SELECT IdUsuario FROM USUARIOS where IdUsuario='" & Replace(isUsuario, "'", "''") & "' and estado='1'"

        'Definir si existe o no la solicitud
        lsRespuesta = gsql.sql_SeleccionValor(lsSQL, llValor, lsError)

        If lsRespuesta.Equals(isUsuario) Then
            Return True
        Else
            Return False
        End If

    End Function


#End Region

End Class
