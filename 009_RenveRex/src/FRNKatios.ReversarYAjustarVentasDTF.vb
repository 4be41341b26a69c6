' Recalculates and reverses DTF-indexed rate adjustments on loan sales to funders (VentaXFondo
' rows), and migrates a retained spread onto existing sales. AjustarVentas takes the sales due on
' a date from getVentas and walks each sale's six-month anniversaries. For each one it reads the
' DTF rate from getDTFxFecha, converts it to an effective annual rate and passes it to the loan
' object's AjusteVenta. ReversarAjusteVenta undoes an adjustment in one SQL transaction: it
' deletes the adjustment, then restores the detail rows and then the header, and commits only if
' every step leaves the error code at zero. Reversar_Ajueste first records an administrative cash
' movement, then finds the project through getProyectoAjuste and passes the reversal to the loan
' object.
Imports PrisaDex
Imports ElraZo
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports we7Neg
Imports System.Web.Services
Imports System.Xml.Linq



Partial  Public Class FRNKatios


#Region "Declaraciones"

#End Region

#Region "Constructor"


#End Region

#Region "Reversar Proyecto Venta"
    ''' <summary>
    ''' Expects sAjuste to hold a RESPUESTA/AJUSTE node with FechaeLI, IdPrestamo, IdCuenta, DTF and
    ''' Fecha attributes, and sDoc to hold RESPUESTA/VXF/VND rows. Returns an XmlDocument whose
    ''' ERROR is 0 or 10004, or Nothing when no transaction could be opened.
    ''' </summary>
    Function ReversarAjusteVenta(ByVal sAjuste As String, ByVal sDoc As String)


        Dim oError As New XmlDocument
        Dim oAjuste As New XmlDocument
        Dim codProyecto As String
        Dim Resp As XmlNode
        Dim oCmd As SqlClient.SqlCommand
        Dim oGsql As New GSQL(gsConexion)
        Dim oParam As SqlClient.SqlParameter
        Dim respuesta As String
        Dim oXml As New XmlDocument
        Dim oDoc As New XmlDocument
        Dim idPrestamo As String
        Dim idcuenta As Long
        Dim node As XmlNode
        Dim oData As Globales
        Dim idcpto As String
        Dim error1 As String

        oXml.LoadXml(sAjuste)
        oDoc.LoadXml(sDoc)
        oData = Globales.GetInstance
        oParam = New SqlClient.SqlParameter

        ' idcuenta and codProyecto carry the outcome of the GSQL calls. Every later stage runs
        ' only while idcuenta is still 0.
        oCmd = oGsql.crearTransaccion(idcuenta, codProyecto)

        ' The connection is closed and Nothing is returned here, so callers must allow for a null
        ' result as well as the RESPUESTA document.
        If oCmd Is Nothing Then
            oGsql.closeConnection()
            Return Nothing
        End If

        Try
        ' If the AJUSTE node is missing, Resp is Nothing and the attribute reads throw, which
        ' lands in the Catch that rolls back and rethrows.
        Resp = oXml.SelectSingleNode("RESPUESTA/AJUSTE")

        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_DeleteAjuste"

        oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        oParam = oCmd.Parameters.Add("@Fecha", SqlDbType.Date)
        oParam.Value = Resp.Attributes("FechaeLI").Value

        oParam = oCmd.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oParam.Value = Resp.Attributes("IdPrestamo").Value

        oParam = oCmd.Parameters.Add("@IdCuenta", SqlDbType.Decimal)
        oParam.Value = Resp.Attributes("IdCuenta").Value


        respuesta = oGsql.sql_EjecutarProcedimientoXTransaccion(oCmd, idcuenta, codProyecto)

        ' Detail and header values are restored only after the delete succeeded; otherwise the
        ' Else at the bottom rolls the delete back.
        If idcuenta = 0 Then

            ' The loan and account are kept in locals because the command's parameters are cleared
            ' before each later call and these two values are sent again every time.
            idPrestamo = Resp.Attributes("IdPrestamo").Value
            idcpto = Resp.Attributes("IdCuenta").Value

            ' One SP_UPDVentaDetalle call is made per VND row. With no rows the loop does nothing
            ' and the header update still runs.
            For Each node In oDoc.SelectNodes("RESPUESTA/VXF/VND")

                ' The loop stops at the first failed row, and the check after the loop then rolls
                ' back everything, including the delete.
                If idcuenta = 0 Then

                    ' The same command object is reused, so earlier parameters must be removed or
                    ' the next call would receive duplicates.
                    oCmd.Parameters.Clear()

                    oCmd.CommandType = CommandType.StoredProcedure
                    oCmd.CommandText = "SP_UPDVentaDetalle"

                    oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                    oParam.Value = gsIdKatios

                    oParam = oCmd.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
                    oParam.Value = idPrestamo

                    oParam = oCmd.Parameters.Add("@IdCuenta", SqlDbType.Decimal)
                    oParam.Value = idcpto

                    oParam = oCmd.Parameters.Add("@Cuota", SqlDbType.Decimal)
                    oParam.Value = node.Attributes("Cuota").Value

                    oParam = oCmd.Parameters.Add("@valorNegociacion", SqlDbType.Decimal)
                    oParam.Value = node.Attributes("ValorNegociacion").Value

                    oParam = oCmd.Parameters.Add("@CapitalAlVencimiento", SqlDbType.Decimal)
                    oParam.Value = node.Attributes("CapitalAlVencimiento").Value

                    oParam = oCmd.Parameters.Add("@Tasa", SqlDbType.Decimal)
                    oParam.Value = node.Attributes("Tasa").Value

                    respuesta = oGsql.sql_EjecutarProcedimientoXTransaccion(oCmd, idcuenta, codProyecto)

                Else
                    Exit For
                End If

            Next

            If idcuenta = 0 Then

                oCmd.Parameters.Clear()

                oCmd.CommandType = CommandType.StoredProcedure
                oCmd.CommandText = "SP_UPDVentaEncabezado"

                oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                oParam.Value = gsIdKatios

                oParam = oCmd.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
                oParam.Value = idPrestamo

                oParam = oCmd.Parameters.Add("@IdCuenta", SqlDbType.Decimal)
                oParam.Value = idcpto

                oParam = oCmd.Parameters.Add("@TActual", SqlDbType.Decimal)
                ' The header takes the adjustment's DTF as the current rate and its Fecha as the
                ' adjustment date.
                oParam.Value = Resp.Attributes("DTF").Value

                oParam = oCmd.Parameters.Add("@FAjuste", SqlDbType.Date)
                oParam.Value = Resp.Attributes("Fecha").Value

                respuesta = oGsql.sql_EjecutarProcedimientoXTransaccion(oCmd, idcuenta, codProyecto)

                ' A single commit covers the delete, every detail update and the header update, so
                ' they succeed or fail together.
                If idcuenta = 0 Then
                    oCmd.Transaction.Commit()
                    oGsql.closeConnection()
                    oError.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Else
                    oCmd.Transaction.Rollback()
                    oGsql.closeConnection()
                    ' The description is the error code followed directly by the message, for
                    ' example idcuenta 5 and codProyecto "x" give "5x".
                    oError.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & idcuenta & codProyecto & "</DESCRIPCION></RESPUESTA>")
                End If
            Else
                oCmd.Transaction.Rollback()
                oGsql.closeConnection()
                oError.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & idcuenta & codProyecto & "</DESCRIPCION></RESPUESTA>")
            End If

        Else
            oCmd.Transaction.Rollback()
            oGsql.closeConnection()
            oError.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & idcuenta & codProyecto & "</DESCRIPCION></RESPUESTA>")
        End If
        Catch ex As Exception
            ' Any exception rolls the whole transaction back and is rethrown, so callers get the
            ' exception rather than a 10004 document.
            oCmd.Transaction.Rollback()
            oGsql.closeConnection()
            Throw
        End Try

        Return oError
    End Function

    ''' <summary>
    ''' If the cash movement returns a non-zero ERROR, the If is skipped and the function ends
    ''' without an explicit Return, so it yields Nothing.
    ''' </summary>
    Public Function Reversar_Ajueste(ByVal fecha As Date, ByVal ctivo As String) As XmlDocument
        Dim oXmlRet As New XmlDocument
        Dim oxmlLib As New XmlDocument
        Dim docCxp, OXMLCAT As New XmlDocument
        Dim oXmlAux As New XmlDocument
        Dim oPrestamo As PRSTSM
        Dim codProyecto As String

        Try

            oxmlLib = get_OPrestamoXML(ctivo, URLBase, "2", False, "", True)

            OXMLCAT.LoadXml("<CATEGORIAS></CATEGORIAS>")
            ' The cash movement is labelled with the loan code and sent an empty CATEGORIAS
            ' document; its result is reloaded into docCxp so its ERROR node can be read.
            docCxp.LoadXml(caja_Administrativo(Now, TDocUsuarioActual, gsUsuarioActual, "Reverso Ajuste Libranza N" & ctivo, OXMLCAT, 0, "6901", CStr(2), "", 0, "0502", ctivo, oXmlAux, Nothing, "", "", "", "", "", -1).OuterXml)

            If docCxp.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then

                oPrestamo = New PRSTSM(Idkatios, TDocUsuarioActual, gsUsuarioActual, URLBase, oxmlLib.OuterXml, False, True, "", "", "", Nothing, False, "")
                ' The project is found from the adjustment recorded for this loan on the given
                ' date.
                codProyecto = getProyectoAjuste(fecha, oPrestamo.IdPrestamo)
                oXmlRet = oPrestamo.Reverso_AjusteVenta(fecha, codProyecto)


                Return oXmlRet

            End If

        Catch ex As Exception
            ' Any exception, including one from the cash movement, gives an Error element with no
            ' code, unlike the ERROR 0/10004 documents used elsewhere.
            oXmlRet.LoadXml("<RESPUESTA><Error/></RESPUESTA>")
            Return oXmlRet
        End Try

    End Function

    ''' <summary>
    ''' Finds the AjusteVenta account for a loan on a date and maps that account to its project
    ''' through get_getProyectoVenta. Single quotes are doubled before the value goes into the SQL
    ''' text.
    ''' </summary>
    Public Function getProyectoAjuste(ByVal fecha As Date, ByVal idPrestamo As String) As String
        Dim oGsql As GSQL
        Dim sBDat As String
        Dim sQy As String
        Dim idTrx As Long
        Dim codProyecto As String
        Dim idCuenta As String

        sBDat = getEmpresaBDat()
        oGsql = New GSQL(sBDat)
        idPrestamo = Replace(idPrestamo, "'", "''")
        sQy = "SELECT IDCUENTA FROM AjusteVenta WHERE IDPRESTAMO='" & idPrestamo & "' AND FECHA='" & Format(fecha, "yyyy/MM/dd") & "'"
        idCuenta = oGsql.sql_SeleccionValor(sQy, idTrx, codProyecto)

        Return get_getProyectoVenta(idCuenta, "")
    End Function

    ''' <summary>
    ''' Sets PRetenida to spreadRet on each sale of the funder whose project code is in the comma
    ''' list ictivo, then registers the sale again under its own transaction. The run stops at the
    ''' first failure with error 10003 and returns an empty RESPUESTA on success.
    ''' </summary>
    Function MigrarSpreadRet(ByVal Nfon As String, ByVal Tfon As String, ByVal ictivo As String, ByVal spreadRet As Decimal, Optional ByRef oProceso As ProcesosEA = Nothing) As XmlDocument
        Dim ctivo As String
        Dim ptcV As Decimal
        Dim adcAnt, protir, periodos As Decimal
        Dim [rem] As String

        Dim FCVnd, FUPago, FechaAjuste As Date
        Dim ivta As Integer
        Dim IDPRESTAMO As String
        Dim regs As Integer
        Dim oData As Globales
        Dim oGsql As GSQL
        Dim ptcMora As Decimal

        Dim xVtas, xPrstm, xError As XmlDocument
        Dim DTF As Decimal
        Dim fechaVigencia As Date
        Dim oPrestamo As PRSTSM
        Dim oFondeo As PrisaDex.ProyVentas
        Dim codProyecto As String
        Dim puntosDtf, vnegOT, ValorPago, excesoNoDefinido, vnegV As Decimal
        Dim vxfOT As XmlDocument
        Dim respuesta As String
        Dim oCmd As SqlClient.SqlCommand
        Dim idcpto As Long
        Dim codTrx As String


        culture()
        xVtas = New XmlDocument
        ' Type 7 filters by funder document and by the projects listed in ictivo. The date
        ' argument is not used by this type.
        xVtas = getVentas(Now, Nfon, Tfon, 7, ictivo)
        xError = New XmlDocument
        periodos = 6
        xPrstm = New XmlDocument

        ivta = 0
        oData = Globales.GetInstance
        codProyecto = String.Empty
        oFondeo = New PrisaDex.ProyVentas()

        ValorPago = 0

        oGsql = New GSQL(gsConexion)

        If oCmd Is Nothing Then
            oGsql.closeConnection()
        End If

        vxfOT = New XmlDocument
        xError.LoadXml("<RESPUESTA></RESPUESTA>")

        Trace.we7Trace.GetInstance.escribir(KTSConstantes.TraceLevel.Util, "Empezo Migracion Spread Ventas", "Entro")

        Try
            regs = xVtas.SelectNodes("RESPUESTA/vxf").Count
            For Each vta As XmlNode In xVtas.SelectNodes("RESPUESTA/vxf")

                Try

                    oFondeo = New PrisaDex.ProyVentas
                    vxfOT = New XmlDocument
                    ' The Ctivo attribute sits on the nested p element, because FOR XML AUTO nests
                    ' the joined Prstms columns under each vxf row.
                    ctivo = vta.SelectSingleNode("p").Attributes("Ctivo").Value
                    xPrstm = get_OPrestamoXML(ctivo, URLBase, "2", False, "", True)
                    'Busco el objeto prestamo asociado
                    oPrestamo = New PRSTSM(Idkatios, TDocUsuarioActual, gsUsuarioActual, URLBase, xPrstm.OuterXml, False, True, "", "", "", Nothing, False, "")
                    ' Only the first detail of the loaded project is read and changed below.
                    oFondeo = get_ProYVentasC(vta.Attributes("Proyecto").Value, 1, oPrestamo.IdPrestamo)

                    vnegOT = oFondeo.Detalle(0).VNegociadoV - oFondeo.Detalle(0).CapitalVendido
                    ValorPago = 0
                    vnegV = oFondeo.Detalle(0).VNegociadoV

                    ' The retained spread is written to both the project and its first detail
                    ' before the detail is registered again.
                    oFondeo.PRetenida = spreadRet
                    oFondeo.Detalle(0).PRetenida = spreadRet

                    ' Each sale gets its own transaction, so when sale N fails, the sales before
                    ' it stay committed.
                    oCmd = oGsql.crearTransaccion(idcpto, codTrx)

                    If oCmd Is Nothing Then
                        oGsql.closeConnection()
                        Trace.we7Trace.GetInstance.escribir(KTSConstantes.TraceLevel.Util, "Migracion fallo " & ctivo & "-" & codTrx, "Salio")
                        Return oData.ArmarRtaError("10003", "Migracion fallo " & ctivo & "-" & codTrx)
                    End If

                    ' The detail is rebuilt with its current Tasa and PuntosDTF, over the
                    ' remaining term (loan term minus installments already sold), and replaces
                    ' Detalle(0).
                    oFondeo.Detalle(0) = oPrestamo.registrarDetalleVenta(oFondeo.Detalle(0).Tasa, oFondeo,
                                                                         vta.Attributes("FPPago").Value,
                                                                         vta.Attributes("FCompra").Value,
                                                                         "", "", oCmd, (oPrestamo.Plazo - oFondeo.Detalle(0).CantidadVendidos), False,
                                                                         excesoNoDefinido, oFondeo.Detalle(0).PuntosDTF, 0, False)

                    ' add_Venta receives the sale's IdCuenta wrapped in a DESCRIPCION node.
                    vxfOT.LoadXml("<RESPUESTA><DESCRIPCION>" & vta.Attributes("IdCuenta").Value & "</DESCRIPCION></RESPUESTA>")
                    oPrestamo.add_Venta(vta.Attributes("FCompra").Value, vxfOT, oCmd, gsConexion, oFondeo.Detalle(0), oFondeo, idcpto, codTrx)

                    If Not oCmd.Transaction Is Nothing Then
                        oCmd.Transaction.Commit()
                    End If

                    If oCmd.Connection.State = ConnectionState.Open Then
                        oCmd.Connection.Close()
                    End If

                Catch ex As Exception

                    ' On failure this sale's transaction is rolled back and the method returns
                    ' 10003 with the loan code and message, so later sales are not processed.
                    If Not oCmd.Transaction Is Nothing Then
                        oCmd.Transaction.Rollback()
                    End If

                    If oCmd.Connection.State = ConnectionState.Open Then
                        oCmd.Connection.Close()
                    End If

                    Trace.we7Trace.GetInstance.escribir(KTSConstantes.TraceLevel.Util, "Migracion fallo " & ctivo & "-" & ex.Message, "Salio")
                    Return oData.ArmarRtaError("10003", "Migracion fallo " & ctivo & "-" & ex.Message)

                End Try

                Trace.we7Trace.GetInstance.escribir(KTSConstantes.TraceLevel.Util, "Migracion Libranza " & ctivo, "OK")

            Next

            ' After the loop, oCmd refers to the last sale's command; it is committed only if a
            ' transaction is still attached.
            If Not oCmd Is Nothing Then
                If Not oCmd.Transaction Is Nothing Then
                    oCmd.Transaction.Commit()
                End If

                If oCmd.Connection.State = ConnectionState.Open Then
                    oCmd.Connection.Close()
                End If
            End If

        Catch ex As Exception

            If Not oCmd.Transaction Is Nothing Then
                oCmd.Transaction.Commit()
            End If

            If oCmd.Connection.State = ConnectionState.Open Then
                oCmd.Connection.Close()
            End If

            Return oData.ArmarRtaError("10003", "Migracion fallo " & ctivo & "-" & ex.Message)

        End Try

        Trace.we7Trace.GetInstance.escribir(KTSConstantes.TraceLevel.Util, "Termino Migracion Spread", "salio")
        Return xError


    End Function


    ''' <summary>
    ''' Selects the sales due for an adjustment on fecha through getVentas type 2, then applies one
    ''' adjustment for each six-month anniversary not yet adjusted. Returns the document from the
    ''' last AjusteVenta call, or an empty RESPUESTA if none ran.
    ''' </summary>
    Function AjustarVentas(ByVal fecha As Date, ByVal Nfon As String, ByVal Tfon As String, Optional ByRef oProceso As ProcesosEA = Nothing) As XmlDocument
        Dim ctivo As String
        Dim DTF As Decimal
        Dim FUAju As Date
        Dim [rem] As String
        Dim fecvig As Date
        Dim ivta As Integer
        Dim regs As Integer
        Dim oData As Globales

        Dim oPrestamo As PRSTSM
        Dim ptcEA As Decimal
        Dim plazo, puntosDtf As Decimal
        Dim rendimiento As Decimal
        Dim vnegvxP As Decimal
        Dim xPrstm, xVtasRet As XmlDocument
        Dim codProyecto, respuesta As String
        Dim xVtas As XmlDocument
        Dim fechaAjuste As Date
        Dim fechaCompra As Date
        Dim FUPago As Date

        culture()
        xVtas = New XmlDocument
        xVtas = getVentas(fecha, Nfon, Tfon, 2, "0")
        xVtasRet = New XmlDocument
        plazo = 6
        xPrstm = New XmlDocument
        ivta = 0
        oData = Globales.GetInstance
        codProyecto = String.Empty

        xVtasRet.LoadXml("<RESPUESTA></RESPUESTA>")

        Trace.we7Trace.GetInstance.escribir(KTSConstantes.TraceLevel.Util, "Empezo Ajuste Ventas", "Entro")
        Dim oVenta As XmlNode
        Try
            regs = xVtas.SelectNodes("RESPUESTA/vxf").Count
            For Each oVenta In xVtas.SelectNodes("RESPUESTA/vxf")
                Try

                    codProyecto = oVenta.Attributes("Proyecto").Value

                    plazo = 6

                    fechaCompra = oVenta.Attributes("FCompra").Value
                    fecvig = fechaCompra

                    ' With a previous adjustment, the loop finds the first anniversary after it.
                    ' For example, FCompra 2020-01-15 and FechaAjuste 2021-01-15 step through
                    ' 2020-07-15 and 2021-01-15 to 2021-07-15; plazo ends at 24 and is set back to
                    ' 18, matching that date.
                    If Not oVenta.Attributes("FechaAjuste") Is Nothing Then
                        fechaAjuste = oVenta.Attributes("FechaAjuste").Value
                        While fechaCompra <= fechaAjuste
                            fechaCompra = fecvig.AddMonths(plazo)
                            plazo = plazo + 6
                        End While
                        plazo = plazo - 6
                    Else
                        ' A Nothing date is the minimum Date, so the lower bound in the loop below
                        ' always holds. The first adjustment falls six months after purchase, with
                        ' the time part dropped by the format round trip.
                        fechaAjuste = Nothing
                        fechaCompra = Format(fechaCompra, "yyyy/MM/dd")
                        fechaCompra = fechaCompra.AddMonths(6)
                    End If

                    vnegvxP = CDec(oVenta.Attributes("ValorNegociacion").Value)
                    rendimiento = CDec(oVenta.SelectSingleNode("p").Attributes("capitalinicial").Value)
                    ctivo = oVenta.SelectSingleNode("p").Attributes("Ctivo").Value

                    xPrstm = get_OPrestamoXML(ctivo, URLBase, "2", False, "", True)
                    oPrestamo = New PRSTSM(Idkatios, TDocUsuarioActual, gsUsuarioActual, URLBase, xPrstm.OuterXml, False, True, "", "", "", Nothing, False, "")
                    ' PuntosDTF is stored in percent, so for example 4 becomes 0.04.
                    puntosDtf = CDec(oVenta.Attributes("PuntosDTF").Value) / 100

                    ' Adjustments run up to the last payment date, or up to the run date when the
                    ' sale has none.
                    If Not oVenta.Attributes("FUPago") Is Nothing Then
                        FUPago = oVenta.Attributes("FUPago").Value
                    Else
                        FUPago = fecha
                    End If

                    ' Walks every anniversary strictly after the last adjustment and no later than
                    ' FUPago.
                    Do While fechaCompra <= FUPago AndAlso fechaCompra > fechaAjuste
                        Try
                            'busco en DTFhistorico
                            DTF = getDTFxFecha(fechaCompra)
                            If IsNumeric(DTF) Then
                                DTF = DTF / 100

                                ' Treats DTF plus points as a nominal annual rate paid quarterly
                                ' in advance and converts it to effective annual. For example,
                                ' 0.10 + 0.04 gives 0.035 per quarter, 0.965^4 ≈ 0.86718, and
                                ' 1/0.86718 − 1 ≈ 0.15316.
                                ptcEA = (DTF + puntosDtf) / 4
                                ptcEA = 1 - ptcEA
                                ptcEA = ptcEA ^ 4
                                ptcEA = 1 / ptcEA
                                ptcEA = ptcEA - 1
                                ptcEA = Math.Round(ptcEA, 10)

                                xVtasRet = oPrestamo.AjusteVenta(fechaCompra, ptcEA, codProyecto)

                                ' A non-zero ERROR ends the adjustments for this sale only; the
                                ' batch goes on with the next sale, and this error document is
                                ' returned if it is the last result.
                                If CDbl(xVtasRet.SelectSingleNode("RESPUESTA/ERROR").InnerText) <> 0 Then
                                    Trace.we7Trace.GetInstance.escribir(KTSConstantes.TraceLevel.Util, "Ajuste Fecha fallio " & ctivo, "Salio")
                                    fechaCompra = Now.AddMonths(6)
                                    Exit Do
                                End If

                            End If

                            ' The next date is counted from the original purchase date, not from
                            ' the previous date, so month-end days do not drift: Aug 31 gives Feb
                            ' 28 and then Aug 31 again.
                            plazo = plazo + 6
                            fechaCompra = CDate(oVenta.Attributes("FCompra").Value).AddMonths(plazo)

                        Catch ex As Exception
                            Trace.we7Trace.GetInstance.escribir(KTSConstantes.TraceLevel.Util, "Ajuste Fecha fallio " & ctivo & "-" & ex.Message, "Salio")
                            ' An exception moves the date 120 months past purchase, which ends
                            ' this sale's loop unless FUPago lies even later, and the batch
                            ' continues.
                            fechaCompra = CDate(oVenta.Attributes("FCompra").Value).AddMonths(120)
                        End Try

                    Loop
                Catch exc As Exception
                    Trace.we7Trace.GetInstance.escribir(KTSConstantes.TraceLevel.Util, "Ajuste Fecha fallio " & ctivo & "-" & exc.Message, "Salio")
                    ' Errors outside the date loop, such as a missing attribute or a loan that
                    ' fails to load, stop the whole batch with 10003.
                    Return oData.ArmarRtaError("10003", "Ajuste Fecha fallio " & ctivo & "-" & exc.Message)
                End Try
                Trace.we7Trace.GetInstance.escribir(KTSConstantes.TraceLevel.Util, "Ajuste Libranza " & ctivo, "OK")

                ivta = ivta + 1

                If Not oProceso Is Nothing Then
                    ' Progress is a percentage of sales done, for example 3 of 12 gives 25.
                    oProceso.Avance = CInt(ivta * 100 / regs)
                    updateProceso(oProceso)
                End If

            Next
            If Not oProceso Is Nothing Then
                oProceso.Avance = 100
                updateProceso(oProceso)
            End If
        Catch ex As Exception
            Return oData.ArmarRtaError("10003", "Ajuste Fecha fallio " & ctivo & "-" & ex.Message)
        End Try

        Trace.we7Trace.GetInstance.escribir(KTSConstantes.TraceLevel.Util, "Termino Ajuste", "salio")
        Return xVtasRet

    End Function

    ''' <summary>
    ''' Returns, as a string, the valor of the dtfhistorico row whose fechai to fechaf range
    ''' contains the date.
    ''' </summary>
    Public Function getDTFxFecha(fecha As DateTime) As String
        Dim oGsql As GSQL
        Dim sBDat As String
        Dim sQy As String
        Dim idTrx As Long
        Dim codProyecto As String
        Dim dtf As String

        sBDat = getEmpresaBDat()
        oGsql = New GSQL(sBDat)
        dtf = String.Empty
        sQy = "select valor from dtfhistorico "
        sQy &= "where cast('" & Format(fecha, "yyyy/MM/dd") & "' as date) between fechai and fechaf"
        dtf = oGsql.sql_SeleccionValor(sQy, idTrx, codProyecto)

        Return dtf
    End Function

    ''' <summary>
    ''' Builds one query that joins sales to loans and funders and adds a filter chosen by tipo; a
    ''' tipo with no Case gets no WHERE clause. FOR XML AUTO returns vxf elements with nested p and
    ''' f children.
    ''' </summary>
    Function getVentas(ByVal fecha As Date, ByVal Nfon As String, ByVal Tfon As String, ByVal tipo As Integer, Optional ByVal ctivo As String = "0") As XmlDocument
        Dim oxml As New XmlDocument
        Dim sQy As String
        Dim sBDat As String
        Dim idTrx As Long
        Dim fecha2 As Date
        Dim ofecha As String
        Dim codProyecto As String
        Dim oGsql As GSQL
        sBDat = getEmpresaBDat()
        oGsql = New GSQL(sBDat)

        Nfon = Replace(Nfon, "'", "''")
        Tfon = Replace(Tfon, "'", "''")
        ctivo = Replace(ctivo, "'", "''")

        sQy = "select vxf.*,  p.capitalinicial, p.Ctivo, p.IdPrestamo, p.ValorCuotaCorriente , f.nombre  from VentaXFondo vxf "
        sQy &= "inner join Prstms p on p.IdPrestamo = vxf.idprestamo and p.IdKatios = vxf.idkatios  "
        sQy &= "inner join fondeador f on f.tdoc = vxf.tdocf and  f.ndoc = vxf.ndocf and p.IdKatios = vxf.idkatios  "

        Select Case tipo
            Case 1
                sQy &= "where NDocF = '" & Nfon & "' and TDocF ='" & Tfon & "' and fcompra <= '" & Format(fecha, "yyyy/MM/dd") & "' AND VXF.APLICAAJUSTE='TRUE'"
            Case 2
                ' Type 2 selects the funder's adjustable sales bought by fecha, not adjusted on or
                ' after fecha, and either active or paid off after fecha.
                sQy &= "where NDocF = '" & Nfon & "' and TDocF ='" & Tfon & "' and fcompra <= '" & Format(fecha, "yyyy/MM/dd") & "' AND VXF.APLICAAJUSTE='TRUE' and (VXF.fechaAjuste<'" & Format(fecha, "yyyy/MM/dd") & "' " _
                    & " or vxf.fechaajuste is null) and (vxf.estado='ACTIVO' OR vxf.fupago>'" & Format(fecha, "yyyy/MM/dd") & "')"

                ' The purchase day and month must match fecha, or fecha six months ahead or back,
                ' so the sale reaches a semiannual anniversary on fecha.
                sQy &= "and ( (DAY (fcompra) ='" & fecha.Day & "' and MONTH(fcompra)='" & fecha.Month & "' )" _
                    & " or (DAY (fcompra) ='" & fecha.AddMonths(6).Day & "' and MONTH(fcompra)='" & fecha.AddMonths(6).Month & "' )" _
                    & " or (DAY (fcompra) ='" & fecha.AddMonths(-6).Day & "' and MONTH(fcompra)='" & fecha.AddMonths(-6).Month & "' ) "

                fecha2 = fecha

                ' The first day of the next month minus one day gives the last day of fecha's
                ' month; for example, Feb 28 gives 3/01 minus one day, which is Feb 28 again.
                ofecha = Str(fecha2.Year) & "/" & Str(fecha2.AddMonths(1).Month) & "/01"
                fecha2 = CDate(ofecha).AddDays(-1)

                ' On the last day of the month, the filter also takes later purchase days in the
                ' same month or six months away, so a purchase on Aug 30 or 31, whose anniversary
                ' falls back to Feb 28, is included.
                If fecha.Day = fecha2.Day Then
                    sQy &= " or (DAY (fcompra) >'" & fecha.Day & "' and MONTH(fcompra)='" & fecha.AddMonths(6).Month & "' ) or (DAY (fcompra) >'" & fecha.Day & "' and MONTH(fcompra)='" & fecha.Month & "' ) )"
                Else
                    ' Closes the parenthesis opened by the anniversary conditions.
                    sQy &= ")"
                End If

            Case 3
                sQy &= "where vxf.estado like 'Acti%' and Ctivo> '1109'"
            Case 4
                sQy &= "where NOT vxf.FUPAGO IS NULL"
            Case 5
                ' Types 5 and 8 build the same filter, sales held on fecha, and put fecha into the
                ' SQL with its default string form rather than yyyy/MM/dd.
                sQy &= "WHERE '" & fecha & "'>= VXF.FCOMPRA AND (vxf.FUPago is null or '" & fecha & "'< VXF.FUPAGO)"
            Case 6
                sQy &= "where NDocF = '" & Nfon & "' and TDocF ='" & Tfon & "'"
            Case 7
                ' ctivo here is a comma-separated list of project codes that the database split
                ' function turns into rows.
                sQy &= "where NDocF = '" & Nfon & "' and TDocF ='" & Tfon & "' and Proyecto in (select value from split(',','" & ctivo & "'))"

            Case 8
                sQy &= "WHERE '" & fecha & "'>= VXF.FCOMPRA AND (vxf.FUPago is null or '" & fecha & "'< VXF.FUPAGO)"
            Case 9
                ' Type 9 compares the loan id with the ctivo argument.
                sQy &= "where NDocF = '" & Nfon & "' and TDocF ='" & Tfon & "' and p.idprestamo='" & ctivo & "'"

        End Select

        ' Rows come back ordered by loan code as typed XML.
        sQy &= " order by p.ctivo for xml auto, type"
        oxml = oGsql.sql_SeleccionRegistrosXMLTrx(sQy, idTrx, codProyecto)

        Return oxml

    End Function

    ''' <summary>
    ''' Returns the dtf of the latest AjusteVenta row for this loan and account; the subquery picks
    ''' the greatest fecha among the groups sorted newest first.
    ''' </summary>
    Function venta_DTFAjusteAnterior(ByVal idprestamo As String, idCuenta As String)
        Dim oGsql As GSQL
        Dim sBDat As String
        Dim sQy As String
        Dim idTrx As Long
        Dim codProyecto As String
        Dim dtf As String

        sBDat = getEmpresaBDat()
        oGsql = New GSQL(sBDat)
        dtf = String.Empty
        idprestamo = Replace(idprestamo, "'", "''")
        idCuenta = Replace(idCuenta, "'", "''")
        sQy = "select dtf from ajusteVenta where idprestamo='" & idprestamo & "' and idcuenta='" & idCuenta & "' "
        sQy &= "and fecha = (select top 1  max(fecha) from ajusteVenta where idprestamo='" & idprestamo & "' and idcuenta='" & idCuenta & "'  group by fecha order by fecha desc)"
        dtf = oGsql.sql_SeleccionValor(sQy, idTrx, codProyecto)

        Return dtf
    End Function

#End Region

End Class
