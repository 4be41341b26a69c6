' Reads and rewrites loan charge data and runs stored procedures for fund installments and
' interest reports. actualizarCargosSolicitud drives the charge flow. It loads a request's charge
' XML, puts a new surety percentage into it with setFianzaCargos, and splits out the installment
' and administrative parts with getCuotaCargos and getAdminCargos. It then runs a simulation,
' merges the simulated values back with getCargos and stores the result with updCargoSolicitud.
' The remaining methods each open their own GSQL connection from gsConexion, filter by Idkatios or
' gsIdKatios, and return XML or a DataSet.
Imports PrisaDex
Imports System.Xml
Imports ElraZo
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Web.Services

Partial Class FRNKatios


#Region "METODOS PUBLICOS"

    ''' <summary>
    ''' Returns the unapplied liquidation rows of one loan whose window Fecha..FechaLimite contains
    ''' the given date, as XML produced by SQL Server's FOR XML AUTO. Rows with AplicadaPago = 1 or
    ''' Estado 'RV' are left out.
    ''' </summary>
    Public Function get_PrstmsLiquidacionesxIDprestamo(sIdPrestamo As String, dFechaLiquidacion As DateTime, sTipo As String, sReferencia As String) As XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim l_rta As XmlDocument
        Dim psError, psSQL As String
        Dim plError As Long
        Dim oGlobal As Globales = Globales.GetInstance

        Try
            ' Single quotes in the string arguments are doubled so they stay inside the SQL
            ' literals. The date is written as yyyy-MM-dd and compared on both bounds, so a row
            ' with Fecha 2020-01-01 and FechaLimite 2020-01-31 matches any liquidation date within
            ' that month inclusive.
            psSQL = " SELECT * FROM PrstmsLiquidacion " &
                   "WHERE IdPrestamo ='" & Replace(sIdPrestamo, "'", "''") & "' AND IdKatios ='" & Idkatios & "' AND Fecha <= '" & dFechaLiquidacion.ToString("yyyy-MM-dd") & "' AND FechaLimite >= '" & dFechaLiquidacion.ToString("yyyy-MM-dd") &
                   "'   AND Tipo='" & Replace(sTipo, "'", "''") & "' AND Referencia='" & Replace(sReferencia, "'", "''") & "' AND AplicadaPago <> 1 AND Estado <> 'RV' FOR XML AUTO, TYPE "

            'toma la cadena que se quiere convertir y lo manda para la BD que traiga los datos en formato XML
            l_rta = oSQL.sql_SeleccionRegistrosXML(psSQL, plError, psError)

        Catch ex As Exception
            'se agrega el error a la trama y se devuelve para la web
            Return oGlobal.ArmarRtaError("1", ex.Message)
        Finally
            ' Runs on both the normal path and the error path, so the connection is closed before
            ' either result is returned.
            oSQL.closeConnection()
        End Try

        Return l_rta
    End Function

    ''' <summary>
    ''' Maps an integer score to a surety rate by bands. Below 350 gives 5.8, 350 to 449 gives 4.64,
    ''' 450 to 549 gives 2.32, 550 to 649 gives 1.74 and 650 to 749 gives 1.16. For example, 600
    ''' falls in the fourth band and yields 1.74.
    ''' </summary>
    Function cambioTasaFianzaXAcierta(iAcierta As Integer) As Double
        Trace.we7Trace.GetInstance.escribir("0", "cambioTasaFianzaXAcierta", "Entro")
        ' Because the argument is an Integer, the bands have no gaps between them. Every value
        ' from 349 to 750 lands in exactly one branch.
        If iAcierta < 350 Then
            cambioTasaFianzaXAcierta = 5.8
        ElseIf (iAcierta >= 350 And iAcierta < 450) Then
            cambioTasaFianzaXAcierta = 4.64
        ElseIf (iAcierta >= 450 And iAcierta <= 549) Then
            cambioTasaFianzaXAcierta = 2.32
        ElseIf (iAcierta >= 550 And iAcierta <= 649) Then
            cambioTasaFianzaXAcierta = 1.74
        ElseIf (iAcierta >= 650 And iAcierta <= 749) Then
            cambioTasaFianzaXAcierta = 1.16
        Else
            ' Any score of 750 or more, and only those, ends here with a rate of 0.
            cambioTasaFianzaXAcierta = 0
        End If
        Trace.we7Trace.GetInstance.escribir(0, "cambioTasaFianzaXAcierta", "Cambio de Tasa del " & cambioTasaFianzaXAcierta)
        Trace.we7Trace.GetInstance.escribir("0", "cambioTasaFianzaXAcierta", "Salio")
    End Function

    ''' <summary>
    ''' Returns &lt;RESPUESTA&gt;&lt;ERROR&gt;0&lt;/ERROR&gt;&lt;/RESPUESTA&gt; when every step
    ''' succeeds. Any exception in any step, including a missing required attribute on the
    ''' SolicitudesxFondo root, produces ERROR -1 instead.
    ''' </summary>
    Public Function actualizarCargosSolicitud(xSolicitud As XmlDocument, dPorcenFianza As Double) As XmlDocument
        Dim prstms As PRSTSM
        Dim sResp As String
        Dim xResp As New XmlDocument
        Try
            prstms = New PRSTSM(Idkatios)
            Dim xSimulacion As New XmlDocument
            Dim sTipo = "FIJO"
            Dim sMetodo = "FIJO"

            ' These PRSTSM fields are filled from the request's attributes before
            ' TraerPlanXML(False) is called below. Both capital fields receive the same Valor.
            prstms.Ctivo = 0
            prstms.Producto = xSolicitud.SelectSingleNode("/SolicitudesxFondo/@Producto").InnerText
            prstms.Plazo = CType(xSolicitud.SelectSingleNode("/SolicitudesxFondo/@Plazo").InnerText, Integer)
            prstms.IdEstado = "ACTIVO"
            prstms.CapitalSolicitado = CType(xSolicitud.SelectSingleNode("/SolicitudesxFondo/@Valor").InnerText, Double)
            prstms.CapitalInicial = CType(xSolicitud.SelectSingleNode("/SolicitudesxFondo/@Valor").InnerText, Double)
            prstms.Interes = CType(xSolicitud.SelectSingleNode("/SolicitudesxFondo/@Interes").InnerText, Double)

            Dim xCargos As String = xSolicitud.SelectSingleNode("/SolicitudesxFondo/@XCARGOS").InnerText
            Dim sIDSolicitud As String = xSolicitud.SelectSingleNode("/SolicitudesxFondo/@IdSolicitud").InnerText
            Dim sCargos As String

            ' PGCodigo is optional. When the attribute is absent, the property keeps whatever
            ' PRSTSM starts with.
            If Not xSolicitud.SelectSingleNode("/SolicitudesxFondo/@PGCodigo") Is Nothing Then
                prstms.PGCodigo = xSolicitud.SelectSingleNode("/SolicitudesxFondo/@PGCodigo").InnerText
            End If
            ' xCargos is passed ByRef and comes back holding the FIANZA value replaced. Both
            ' extractions below, and the later merge, therefore see the new percentage.
            setFianzaCargos(xCargos, dPorcenFianza)
            Dim sCuotaCargos As String = getCuotaCargos(xCargos)
            Dim sAdminCargos As String = getAdminCargos(xCargos)
            ' The three empty strings and the plan XML are passed as they are. The charges go in
            ' only as the two single-row wrappers built just above.
            xSimulacion = prestamos_Simulacion(String.Empty, String.Empty, String.Empty, prstms.TraerPlanXML(False).OuterXml, sCuotaCargos, sAdminCargos)
            ' The literal 0 fills the ByRef dValorAdmin slot, so any financed administrative value
            ' that getCargos computes is not read back here.
            sCargos = getCargos(xCargos, xSimulacion, 0)
            updCargoSolicitud(sIDSolicitud, sCargos)
            xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

        Catch ex As Exception
            ' The caller only learns that something failed. The exception message is not included
            ' in the response.
            xResp.LoadXml("<RESPUESTA> <ERROR>-1</ERROR> </RESPUESTA>")
        End Try
        Return xResp

    End Function
    ''' <summary>
    ''' Writes the charge XML back to the request row. The Boolean bRta is returned as the string
    ''' "True" only when SQL_EjecutaSentencia returns False, and as "False" otherwise. Errors caught
    ''' here are kept in local variables only.
    ''' </summary>
    Public Function updCargoSolicitud(sIDSolicitud As String, sCargos As String) As String
        Dim bRta As Boolean
        Dim sError As String
        Dim lError As Long = 0
        Dim xRta As New XmlDocument
        Dim sSQL As String
        Dim oSQL As New GSQL(gsConexion)
        Try
            ' The update is limited to the current Idkatios, so a matching IdSolicitud of another
            ' tenant is not touched.
            sSQL = " update SolicitudesxFondo set XCARGOS='" & Replace(sCargos, "'", "''") & "' where IdSolicitud ='" & Replace(sIDSolicitud, "'", "''") & "' and IdKatios ='" & Idkatios & "' "
            If (Not oSQL.SQL_EjecutaSentencia(sSQL, lError, sError)) Then
                bRta = True
            End If
        Catch ex As Exception
            lError = 1
            sError = ex.Message
        Finally
            oSQL.closeConnection()
        End Try
        Return bRta
    End Function

    ''' <summary>
    ''' Wraps the inner XML of the CUOTA row in a new document of the form &lt;RESPUESTA&gt;&lt;row
    ''' Cuota="..."/&gt;&lt;/RESPUESTA&gt;.
    ''' </summary>
    Public Function getCuotaCargos(sCargos As String) As String
        Dim xCargos As New XmlDocument
        Dim xResp As New XmlDocument
        Dim xCuota As XmlNode
        Dim xAtbCuota As XmlAttribute
        xCargos.LoadXml(sCargos)
        xResp.LoadXml("<RESPUESTA/>")
        xCuota = xResp.CreateElement("row")
        xAtbCuota = xResp.CreateAttribute("Cuota")
        ' The ROW's inner markup is stored as an attribute value, so it is escaped when
        ' serialized. When there is no CUOTA row, the attribute is still written, with an empty
        ' value.
        If (Not xCargos.SelectSingleNode("/RESPUESTA/ROW[@CARGO='CUOTA']") Is Nothing) Then
            xAtbCuota.Value = xCargos.SelectSingleNode("/RESPUESTA/ROW[@CARGO='CUOTA']").InnerXml
        End If
        xCuota.Attributes.Append(xAtbCuota)
        ' ImportNode makes a deep copy inside the same document, and that copy is what gets
        ' attached under the root.
        xResp.DocumentElement.AppendChild(xResp.ImportNode(xCuota, True))
        Return xResp.OuterXml
    End Function
    Public Function getAdminCargos(sCargos As String) As String
        Dim xCargos As New XmlDocument
        Dim xResp As New XmlDocument
        Dim xAdmin As XmlNode
        Dim xAtbAdmin As XmlAttribute
        xCargos.LoadXml(sCargos)
        xResp.LoadXml("<RESPUESTA/>")
        xAdmin = xResp.CreateElement("row")
        xAtbAdmin = xResp.CreateAttribute("Administrativos")
        If (Not xCargos.SelectSingleNode("/RESPUESTA/ROW[@CARGO='ADMIN']") Is Nothing) Then
            xAtbAdmin.Value = xCargos.SelectSingleNode("/RESPUESTA/ROW[@CARGO='ADMIN']").InnerXml
        End If
        xAdmin.Attributes.Append(xAtbAdmin)
        xResp.DocumentElement.AppendChild(xResp.ImportNode(xAdmin, True))
        Return xResp.OuterXml
    End Function
    ''' <summary>
    ''' Replaces the Valor of the administrative charge named FIANZA and hands the whole document
    ''' back through the ByRef argument. When no such charge exists, the XML is only re-serialized.
    ''' </summary>
    Public Sub setFianzaCargos(ByRef sCargos As String, dFianza As Double)
        Dim xCargos As New XmlDocument
        xCargos.LoadXml(sCargos)
        ' CStr formats the Double with the current culture's decimal separator. As an example,
        ' 2.32 becomes "2.32" or "2,32" depending on that setting.
        If (Not xCargos.SelectSingleNode("/RESPUESTA/ROW[@CARGO='ADMIN']/Adms/Adm[@Nombre='FIANZA']/@Valor") Is Nothing) Then
            xCargos.SelectSingleNode("/RESPUESTA/ROW[@CARGO='ADMIN']/Adms/Adm[@Nombre='FIANZA']/@Valor").Value = CStr(dFianza)
        End If
        sCargos = xCargos.OuterXml
    End Sub
    ''' <summary>
    ''' Copies the simulation results for each CARGO node back onto the matching Adm or Cuota
    ''' entries of the charge XML, and returns the updated XML. dValorAdmin receives VALOR of the
    ''' last ADMIN charge flagged FININCLUIDO = 1. If none is flagged, it keeps its incoming value.
    ''' </summary>
    Private Function getCargos(isCargos As String, ixSimulacion As XmlDocument, ByRef dValorAdmin As Double) As String
        Dim sResp As String = "<RESPUESTA/>"
        Dim xCargos As New XmlDocument

        Dim sMetodo As String = String.Empty
        Dim xCargo As XmlNode
        Try
            xCargos.LoadXml(isCargos)
            ' Only CARGO nodes under PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS are visited. Their
            ' TIPOCARGO, compared without regard to case, decides which branch handles them.
            For Each xCargo In ixSimulacion.DocumentElement.SelectNodes("//PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO")
                If xCargo.Attributes("TIPOCARGO").Value.ToUpper = "ADMIN" Then
                    ' A match is looked up by Nombre first and by Metodo only as a fallback. In
                    ' that fallback, the first Adm sharing the simulated METODO gets the values,
                    ' even when its name differs.
                    If Not xCargos.DocumentElement.SelectSingleNode("//RESPUESTA/ROW[@CARGO='ADMIN']/Adms/Adm[@Nombre='" & xCargo.Attributes("NOMBRE").Value & "']") Is Nothing _
                    OrElse Not xCargos.DocumentElement.SelectSingleNode("//RESPUESTA/ROW[@CARGO='ADMIN']/Adms/Adm[@Metodo='" & xCargo.Attributes("METODO").Value & "']") Is Nothing Then
                        Dim xAdm As XmlNode = xCargos.DocumentElement.SelectSingleNode("//RESPUESTA/ROW[@CARGO='ADMIN']/Adms/Adm[@Nombre='" & xCargo.Attributes("NOMBRE").Value & "']")
                        If xAdm Is Nothing Then
                            xAdm = xCargos.DocumentElement.SelectSingleNode("//RESPUESTA/ROW[@CARGO='ADMIN']/Adms/Adm[@Metodo='" & xCargo.Attributes("METODO").Value & "']")
                        End If
                        ' ValorCalculado always takes the simulated VALOR. Valor is set afterwards
                        ' in order of priority. As an example, with VALOR 1200, METODO FIJO and
                        ' VALORCARGO 0, Valor becomes 1200. With VALORCARGO 1500 instead, Valor
                        ' ends as 1500.
                        xAdm.Attributes.GetNamedItem("ValorCalculado").Value = xCargo.Attributes("VALOR").Value
                        If (xCargo.Attributes("METODO").Value = "FIJO") Then
                            xAdm.Attributes.GetNamedItem("Valor").Value = xCargo.Attributes("VALOR").Value
                        End If
                        ' The Adm node must already carry ValorCalculado and Valor attributes. If
                        ' GetNamedItem finds none, the resulting exception reaches the outer Catch
                        ' and is rethrown.
                        If CDbl(xCargo.Attributes("VALORCARGO").Value) <> 0 Then
                            xAdm.Attributes.GetNamedItem("Valor").Value = xCargo.Attributes("VALORCARGO").Value
                        End If

                        ' FININCLUIDO is optional. Both a missing attribute and a value other than
                        ' 1 leave dValorAdmin unchanged.
                        If Not xCargo.Attributes("FININCLUIDO") Is Nothing AndAlso CDbl(xCargo.Attributes("FININCLUIDO").Value) = 1 Then
                            dValorAdmin = CDbl(xCargo.Attributes("VALOR").Value)

                        End If

                    End If
                ElseIf xCargo.Attributes("TIPOCARGO").Value.ToUpper = "CUOTA" Then

                    ' Installment charges are matched by name only. Unlike the ADMIN branch, there
                    ' is no fallback by method.
                    If Not xCargos.DocumentElement.SelectSingleNode("//RESPUESTA/ROW[@CARGO='CUOTA']/Cuotas/Cuota[@Nombre='" & xCargo.Attributes("NOMBRE").Value & "']") Is Nothing Then

                        ' The stored Cuota's method attribute is tried as METODO first. When that
                        ' attribute is missing, reading it throws, and the lookup falls back to
                        ' Metodo.
                        Try
                            sMetodo = xCargos.DocumentElement.SelectSingleNode("//RESPUESTA/ROW[@CARGO='CUOTA']/Cuotas/Cuota[@Nombre='" & xCargo.Attributes("NOMBRE").Value & "']").Attributes("METODO").Value
                        Catch ex As Exception
                            sMetodo = xCargos.DocumentElement.SelectSingleNode("//RESPUESTA/ROW[@CARGO='CUOTA']/Cuotas/Cuota[@Nombre='" & xCargo.Attributes("NOMBRE").Value & "']").Attributes("Metodo").Value
                        End Try

                        xCargos.DocumentElement.SelectSingleNode("//RESPUESTA/ROW[@CARGO='CUOTA']/Cuotas/Cuota[@Nombre='" & xCargo.Attributes("NOMBRE").Value & "']").Attributes("ValorCalculado").Value = xCargo.Attributes("VALOR").Value
                        ' Valor is copied from the simulation only for these three methods. For
                        ' any other method, only ValorCalculado is refreshed, unless a nonzero
                        ' VALORCARGO overrides it below.
                        If sMetodo = "FIJO" OrElse sMetodo = "CAPITAL INICIAL APROX" OrElse sMetodo = "SOLICITADO INICIAL APROX" Then
                            xCargos.DocumentElement.SelectSingleNode("//RESPUESTA/ROW[@CARGO='CUOTA']/Cuotas/Cuota[@Nombre='" & xCargo.Attributes("NOMBRE").Value & "']").Attributes("Valor").Value = xCargo.Attributes("VALOR").Value
                        End If

                        If CDbl(xCargo.Attributes("VALORCARGO").Value) <> 0 Then
                            xCargos.DocumentElement.SelectSingleNode("//RESPUESTA/ROW[@CARGO='CUOTA']/Cuotas/Cuota[@Nombre='" & xCargo.Attributes("NOMBRE").Value & "']").Attributes("Valor").Value = xCargo.Attributes("VALORCARGO").Value
                        End If
                    End If
                End If
            Next
            sResp = xCargos.OuterXml
        Catch ex As Exception
            ' Any failure, whether from bad XML or a missing attribute, propagates to the caller.
            ' In actualizarCargosSolicitud it becomes ERROR -1.
            Throw ex
        End Try
        Return sResp
    End Function

    ''' <summary>
    ''' Builds one CONCEPTO element per hyphen-separated sigla that has both balances in xMigracion
    ''' and a named PCUOTA entry. For example, the sigla IC needs SALDOS/SCAIC and SALDOS/ICPAGADO.
    ''' </summary>
    Public Function getSConceptos(siglas As String, xPCuota As XmlDocument, xMigracion As XmlNode) As String
        getSConceptos = Nothing
        ' The elements are concatenated without a root, so the result is an XML fragment. When no
        ' sigla qualifies, the result stays Nothing.
        For Each sigla As String In Split(siglas, "-")


            Dim SC As String = "SCA" & sigla
            Dim pagado As String = sigla & "PAGADO"
            If (Not xMigracion.SelectSingleNode("SALDOS/" & SC) Is Nothing) AndAlso (Not xMigracion.SelectSingleNode("SALDOS/" & pagado) Is Nothing) Then
                ' The SALDOS paths are relative to xMigracion, while the PCUOTA path is absolute
                ' within xPCuota.
                If (Not xPCuota.SelectSingleNode("/PGCUOTA/PCUOTA[@SIGLA = '" & sigla & "' ]") Is Nothing) AndAlso (Not xPCuota.SelectSingleNode("/PGCUOTA/PCUOTA[@SIGLA = '" & sigla & "' ]").Attributes("NOMBRE").Value Is Nothing) Then
                    ' TOTAL is always written as "0". SC and PAGADO take the inner text of the two
                    ' balance nodes.
                    getSConceptos = getSConceptos & "<CONCEPTO NOMBRE=" & """" & xPCuota.SelectSingleNode("/PGCUOTA/PCUOTA[@SIGLA = '" & sigla & "' ]").Attributes("NOMBRE").Value & """" & " SIGLA=" & """" & sigla & """" & " SC=" & """" & xMigracion.SelectSingleNode("SALDOS/" & SC).InnerText & """" & " PAGADO=" & """" & xMigracion.SelectSingleNode("SALDOS/" & pagado).InnerText & """" & " TOTAL=" & """" & "0" & """" & "  " & "/>"
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Runs POBLARCUOTASFONDEADOR for one loan and date inside a transaction. It commits when the
    ''' reported error code is 0, rolls back otherwise, and returns a RESPUESTA document carrying
    ''' the code and description.
    ''' </summary>
    Function cuotasFondeadorMesAMes(sIDPrestamo As String, dFecha As DateTime) As XmlDocument
        Dim xRta As New XmlDocument
        Dim xpRela As XmlDocument
        Dim xpRespuesta As XmlDocument
        Dim xpTransacc As XmlDocument
        Dim iError As Boolean = False
        Dim nodName As String
        Dim sError As String
        Dim oGlobal As Globales
        Dim sMotivoRegresa As String
        Dim oDS As DataSet
        Dim oSqlCmd As SqlCommand

        Try
            xpRespuesta = New XmlDocument
            Dim oSSQL As New GSQL(gsConexion)
            oGlobal = Globales.GetInstance
            Dim parm As New SqlParameter()


            Dim listPlanPag As String
            Dim lError As Long
            iError = False

            ' If no transaction command can be created, the method returns Nothing rather than an
            ' error document.
            oSqlCmd = oSSQL.crearTransaccion(lError, sError)
            If oSqlCmd Is Nothing Then
                oSSQL.closeConnection()
                Return Nothing

            End If

            oSqlCmd.CommandType = CommandType.StoredProcedure
            oSqlCmd.CommandText = "POBLARCUOTASFONDEADOR"
            oSqlCmd.Parameters.Clear()
            parm = oSqlCmd.Parameters.Add("@FECHA", SqlDbType.Date)
            parm.Value = dFecha
            parm = oSqlCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            parm.Value = Idkatios
            parm = oSqlCmd.Parameters.Add("@IDPRESTAMO", SqlDbType.VarChar)
            parm.Value = sIDPrestamo


            listPlanPag = oSSQL.sql_EjecutarProcedimientoXTransaccion(oSqlCmd, lError, sError)
            ' Success is judged only by lError. The value returned into listPlanPag is not
            ' inspected.
            iError = (lError <> 0)

            If iError Then
                oSqlCmd.Transaction.Rollback()
                oSqlCmd.Connection.Close()
                xpRespuesta.LoadXml("<RESPUESTA><ERROR>" & lError & "</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
            Else
                oSqlCmd.Transaction.Commit()
                oSqlCmd.Connection.Close()
                xpRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            End If
            Return xpRespuesta
        Catch ex As Exception
            ' oSqlCmd is declared outside the Try so it is visible here. The transaction is rolled
            ' back only if one was started, and the failure is reported with code 999.
            If Not oSqlCmd Is Nothing Then
                If Not oSqlCmd.Transaction Is Nothing Then
                    oSqlCmd.Transaction.Rollback()
                End If
                oSqlCmd.Connection.Close()
            End If
            xpRespuesta = New XmlDocument
            xpRespuesta.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>Error Inesperado: " & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return xpRespuesta
        End Try
    End Function

    ''' <summary>
    ''' Returns the advance-interest report as a DataSet. MENSUAL and DIARIO choose between two
    ''' procedures that take the same three parameters. Nothing is returned when no command can be
    ''' created.
    ''' </summary>
    Function getAnticipadosIFRS(dFecha As DateTime, sLibranzas As String, sTipoRepor As String) As DataSet
        Dim lError As Long
        Dim sError As String
        Dim oSql As New GSQL(gsConexion)
        Dim xRta As XmlDocument
        Dim oComando As SqlCommand
        Dim Parm As New SqlParameter
        oComando = oSql.crearComando(lError, sError)
        If oComando Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        Else
            ' The report type is trimmed and upper-cased, so " diario" selects the DIARIO branch.
            ' Any other value leaves the command without text or parameters before it is executed.
            Select Case sTipoRepor.Trim.ToUpper
                Case "MENSUAL"
                    oComando.CommandType = CommandType.StoredProcedure
                    oComando.CommandText = "SP_REPORTEINTERESESANTICIPADOSMENSUAL"
                    Parm = oComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                    Parm.Value = Idkatios
                    Parm = oComando.Parameters.Add("@FECHAGEN", SqlDbType.Date)
                    Parm.Value = dFecha
                    Parm = oComando.Parameters.Add("@LIBRANZAS", SqlDbType.VarChar)
                    Parm.Value = sLibranzas
                Case "DIARIO"
                    oComando.CommandType = CommandType.StoredProcedure
                    oComando.CommandText = "SP_REPORTEINTERESESANTICIPADOS"
                    Parm = oComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                    Parm.Value = Idkatios
                    Parm = oComando.Parameters.Add("@FECHAGEN", SqlDbType.Date)
                    Parm.Value = dFecha
                    Parm = oComando.Parameters.Add("@LIBRANZAS", SqlDbType.VarChar)
                    Parm.Value = sLibranzas
            End Select

            Dim Ds = New DataSet
            Ds = oSql.sql_SeleccionRegistrosDataSet(oComando, lError, sError)

            Return Ds

        End If
    End Function

    ''' <summary>
    ''' Produces the late-interest report as XML for one of three report types: MENSUAL, DIARIO or
    ''' DETALLADO. All three branches send the same IDKATIOS, FECHAGEN and LIBRANZAS parameters.
    ''' </summary>
    Function getInteresMoraIFRS(dFecha As String, sLibranzas As String, sTipoRepor As String) As XmlDocument
        Dim lError As Long
        Dim sError As String
        Dim oSql As New GSQL(gsConexion)
        Dim xRta As XmlDocument
        Dim oComando As SqlCommand
        Dim Parm As New SqlParameter
        oComando = oSql.crearComando(lError, sError)
        If oComando Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        Else
            ' As in getAnticipadosIFRS, the type is trimmed and upper-cased before matching, and
            ' an unmatched type configures no procedure.
            Select Case sTipoRepor.Trim.ToUpper
                Case "MENSUAL"
                    oComando.CommandType = CommandType.StoredProcedure
                    oComando.CommandText = "SP_REPORTEINTERESESMORAMENSUAL"

                    Parm = oComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                    Parm.Value = Idkatios
                    Parm = oComando.Parameters.Add("@FECHAGEN", SqlDbType.Date)
                    Parm.Value = dFecha
                    Parm = oComando.Parameters.Add("@LIBRANZAS", SqlDbType.VarChar)
                    Parm.Value = sLibranzas

                Case "DIARIO"
                    oComando.CommandType = CommandType.StoredProcedure
                    oComando.CommandText = "SP_REPORTEINTERESESMORA"
                    Parm = oComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                    Parm.Value = Idkatios
                    Parm = oComando.Parameters.Add("@FECHAGEN", SqlDbType.Date)
                    Parm.Value = dFecha
                    Parm = oComando.Parameters.Add("@LIBRANZAS", SqlDbType.VarChar)
                    Parm.Value = sLibranzas
                Case "DETALLADO"
                    oComando.CommandType = CommandType.StoredProcedure
                    oComando.CommandText = "SP_REPORTEINTERESESMORADETALLADO"
                    Parm = oComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                    Parm.Value = Idkatios
                    Parm = oComando.Parameters.Add("@FECHAGEN", SqlDbType.Date)
                    Parm.Value = dFecha
                    Parm = oComando.Parameters.Add("@LIBRANZAS", SqlDbType.VarChar)
                    Parm.Value = sLibranzas
            End Select

            xRta = New XmlDocument
            ' The XmlDocument created on the line above is replaced by the document this call
            ' returns.
            xRta = oSql.sql_SeleccionRegistrosXMLExplicit(oComando, lError, sError, False)

            Return xRta

        End If
    End Function

    ''' <summary>
    ''' Fetches the per-day advance-interest totals from SP_IAnticipadosXDia as a DataSet. It
    ''' returns Nothing on any exception or when no command can be obtained.
    ''' </summary>
    Public Function getTotalInfoIntAnticipados(dFechaGen As DateTime, sLibranzas As String) As DataSet
        Dim xResp As New XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Try
            Dim xSolicitudes As New XmlDocument
            Dim sError As String
            Dim lError As Long
            Dim oCommand As SqlCommand
            Dim ds As New DataSet
            Dim oGlobal As Globales = Globales.GetInstance

            Dim parm As New SqlParameter

            ' The command comes from crearTransaccion. This method only closes the connection
            ' afterwards and issues no Commit or Rollback.
            oCommand = oSQL.crearTransaccion(lError, sError)
            If oCommand Is Nothing Then
                oSQL.closeConnection()
                Return Nothing
            End If

            oCommand.Parameters.Clear()
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandText = "SP_IAnticipadosXDia"
            parm = oCommand.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            parm.Value = gsIdKatios
            parm = oCommand.Parameters.Add("@FECHAGEN", SqlDbType.Date)
            parm.Value = dFechaGen.Date
            parm = oCommand.Parameters.Add("@LIBRANZAS", SqlDbType.VarChar)
            parm.Value = sLibranzas
            ' CONSULTA is always sent as 1.
            parm = oCommand.Parameters.Add("@CONSULTA", SqlDbType.Bit)
            parm.Value = 1

            ds = oSQL.sql_SeleccionRegistrosDataSet(oCommand, lError, sError)

            oSQL.closeConnection()
            Return ds
        Catch ex As Exception
            oSQL.closeConnection()
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fetches the per-day current-interest totals from SP_ICorrientesXDia. Its parameters match
    ''' getTotalInfoIntAnticipados, but the date is passed as a yyyy/MM/dd string.
    ''' </summary>
    Public Function getTotalInfoIntCorrientes(dFechaGen As DateTime, sLibranzas As String) As DataSet
        Dim xResp As New XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Try
            Dim xSolicitudes As New XmlDocument
            Dim sError As String
            Dim lError As Long
            Dim oCommand As SqlCommand
            Dim ds As New DataSet
            Dim oGlobal As Globales = Globales.GetInstance

            Dim parm As New SqlParameter

            oCommand = oSQL.crearTransaccion(lError, sError)
            If oCommand Is Nothing Then
                oSQL.closeConnection()
                Return Nothing
            End If

            oCommand.Parameters.Clear()
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandText = "SP_ICorrientesXDia"
            parm = oCommand.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            parm.Value = gsIdKatios
            parm = oCommand.Parameters.Add("@FECHAGEN", SqlDbType.Date)
            parm.Value = dFechaGen.Date.ToString("yyyy/MM/dd")
            parm = oCommand.Parameters.Add("@LIBRANZAS", SqlDbType.VarChar)
            parm.Value = sLibranzas
            parm = oCommand.Parameters.Add("@CONSULTA", SqlDbType.Bit)
            parm.Value = 1

            ds = oSQL.sql_SeleccionRegistrosDataSet(oCommand, lError, sError)


            ' The transaction opened by crearTransaccion is committed when the query reports code
            ' 0 and rolled back otherwise. The DataSet is returned in both cases.
            If lError = 0 Then
                oCommand.Transaction.Commit()
            Else
                oCommand.Transaction.Rollback()
            End If
            oSQL.closeConnection()
            Return ds
        Catch ex As Exception
            oSQL.closeConnection()
            Return Nothing
        End Try
    End Function
#End Region


End Class
