' Handles loan sale records in the partial FRNKatios class: it looks up an order account for a
' sale, recomputes or adds a sale on a loan inside one database transaction, and replays a batch
' of re-sales read from a stored XML file. The two reprocesar methods follow the same pattern.
' Each opens a transaction through GSQL, loads the loan with get_OPrestamo on that command and
' delegates to the loan object. It then commits, or on failure rolls back, closes the connection
' and rethrows. The batch method chains per-sale lookups and calls, building one PARAMETROS string
' that it passes to every loan load.
Imports System.Xml
Imports PrisaDex
Imports ElraZo
Imports System.Web
Imports RenveRex.Reportes

Imports WnvHtmlToPdf
Imports WnvPdfMerge

Partial Public Class FRNKatios

#Region "Proyecto de Ventas"

    ''' <summary>
    ''' Appends one IDCuentaOrdenVenta element to the root of xContabilidad. The element holds the
    ''' account found for this project, loan and Idkatios, or 0 when the lookup reports a nonzero
    ''' status or throws. Single quotes in each key are doubled before the key is embedded in the
    ''' SQL text.
    ''' </summary>
    Private Sub insertarCuentaOrden(ByVal isProyecto As String, ByVal isIdPrestamo As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef xContabilidad As XmlDocument)
        Dim oSystemRoot As XmlNode
        'ID DE CUENTA DE ORDEN
        oSystemRoot = xContabilidad.DocumentElement
        Dim oNodo As XmlElement
        Dim x As Long
        Dim oGSQL As GSQL
        Dim sRes As String
        Dim sIdCuentaOrden As String
        Dim sError As String

        Try
            oGSQL = New GSQL(Me.gsConexion)
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandType = CommandType.Text
            oCmdEjecutar.CommandText = "SELECT ISNULL(IDCUENTA, '0') FROM VENTAXFONDO WITH(NOLOCK) WHERE PROYECTO = '" + Replace(isProyecto, "'", "''") + "' AND IDPRESTAMO = '" + Replace(isIdPrestamo, "'", "''") + "' AND IDKATIOS = '" + Replace(Me.Idkatios, "'", "''") + "'"
            sRes = oGSQL.sql_SeleccionValor(oCmdEjecutar.CommandText, x, sError)
            ' x is the status set by sql_SeleccionValor, and only 0 counts as a found row, so any
            ' other status yields the 0 placeholder.
            If x = 0 Then
                'EXISTE
                oNodo = xContabilidad.CreateElement("IDCuentaOrdenVenta")
                oNodo.InnerText = sRes
                oSystemRoot.AppendChild(oNodo)
            Else
                'NO EXISTE
                oNodo = xContabilidad.CreateElement("IDCuentaOrdenVenta")
                oNodo.InnerText = "0"
                oSystemRoot.AppendChild(oNodo)
            End If

        Catch ex As Exception
            ' On any exception the same element is appended with 0, so the document gains the
            ' element on every path; oSystemRoot is assigned before Try and is available here.
            oNodo = xContabilidad.CreateElement("IDCuentaOrdenVenta")
            oNodo.InnerText = "0"
            oSystemRoot.AppendChild(oNodo)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes a sale detail's transactions for a purchase date and instalment count inside one
    ''' transaction and returns the recalculated detail. It returns Nothing if no transaction could
    ''' be opened. Because the parameter is ByRef, the caller's variable is also replaced by the
    ''' result.
    ''' </summary>
    Public Function reprocesar_getTrxVenta(ByRef oProyVentasDetalle As ProyVentasDetalle, cuotas As String, idfechaCompra As Date) As ProyVentasDetalle
        Dim oGSQL As New GSQL(Me.gsConexion)
        Dim oCmdEjecutar As SqlClient.SqlCommand 'OJO AL CRITERIO DE LA TRANSACCION
        Dim oPrestamo As PRSTSM
        Dim n As Decimal = 0
        Dim tasaDTF As String = Me.getDTFxFecha(idfechaCompra)
        Dim sError As String = String.Empty
        oCmdEjecutar = oGSQL.crearTransaccion(n, sError)
        If oCmdEjecutar Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If
        Dim oListaCuentas As New ListaCuentas(Me.gsConexion, Me.gsIdKatios)
        ' DTF is written onto the caller's detail object before Try, so it stays set even when
        ' reprocessing fails and rolls back.
        oProyVentasDetalle.DTF = tasaDTF
        Try
            oPrestamo = Me.get_OPrestamo(oProyVentasDetalle.IdPrestamo, oCmdEjecutar, n, "1")
            ' cuotas is converted with CDec inside Try, so a non-numeric value such as "abc"
            ' throws and triggers the rollback.
            oProyVentasDetalle = oPrestamo.reprocesar_getTrx(oProyVentasDetalle, idfechaCompra, CDec(cuotas), oCmdEjecutar, oListaCuentas)
            ' The commit happens only after reprocessing returns. An exception before this line
            ' rolls the transaction back.
            oCmdEjecutar.Transaction.Commit()
        Catch
            oCmdEjecutar.Transaction.Rollback()
            oGSQL.closeConnection()
            Throw
        End Try
        oGSQL.closeConnection()
        Return oProyVentasDetalle
    End Function

    ''' <summary>
    ''' Adds a sale to a loan within one transaction. It exits without error when no transaction can
    ''' be created, so callers get no signal in that case.
    ''' </summary>
    Public Sub reprocesar_AddVenta(idfechaCompra As String, ioProyectoVentaDetalle As ProyVentasDetalle, ioProyectoVenta As ProyVentas, idCuenta As String)
        Dim oCmdEjecutar As SqlClient.SqlCommand 'OJO AL CRITERIO DE LA TRANSACCION
        Dim oPrestamo As PRSTSM
        Dim n As Decimal = 0
        Dim sError As String = String.Empty
        Dim oGSQL As New GSQL(Me.gsConexion)
        Dim xContabilidad As New XmlDocument
        oCmdEjecutar = oGSQL.crearTransaccion(n, sError)
        If oCmdEjecutar Is Nothing Then
            oGSQL.closeConnection()
            Exit Sub
        End If
        Try
            oPrestamo = Me.get_OPrestamo(ioProyectoVentaDetalle.IdPrestamo, oCmdEjecutar, n, "1")
            ' The account id becomes the text of a DESCRIPCION root passed to add_Venta. If it
            ' contains markup characters such as '<', LoadXml throws and the transaction is rolled
            ' back.
            xContabilidad.LoadXml("<DESCRIPCION>" + idCuenta + "</DESCRIPCION>")
            oPrestamo.add_Venta(CDate(idfechaCompra), xContabilidad, oCmdEjecutar, Me.gsConexion, ioProyectoVentaDetalle, ioProyectoVenta, n, sError)
            oCmdEjecutar.Transaction.Commit()
        Catch
            oCmdEjecutar.Transaction.Rollback()
            oGSQL.closeConnection()
            Throw
        End Try
        oGSQL.closeConnection()
    End Sub

#End Region


    ''' <summary>
    ''' Reads the stored XML file named by xMigracion. For each VENTA entry it finds the existing
    ''' sale of the matching loan, then creates and processes a re-sale from it.
    ''' </summary>
    Public Function prestamo_AddREVentaMGRV2(ByVal xMigracion As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String) As XmlDocument
        Dim n As Long
        Dim xParametros As XmlDocument = New XmlDocument
        Dim xRecordatorio As XmlDocument

        Dim oVenta As New PrisaDex.ProyVentas
        Dim oVentaRE As New PrisaDex.ProyVentas

        Dim IdPrestamo, strParametros As String

        Try
            Dim xbExisteArchivo As Boolean
            Dim sRutaDestinoFisico As String
            'OBTIENE LA PLANTILLA
            xbExisteArchivo = aoStorage.existeFisico(xMigracion, sRutaDestinoFisico)
            If (xbExisteArchivo = True) Then
                xParametros = aoStorage.getXML(xMigracion, sRutaDestinoFisico)
            Else
                Throw New Exception("No existe XML")
            End If
            'PARAMETROS VENTAS Y MODULO PROYECTOS
            Dim sSQL As String
            Dim bVParcial, bMProyectosKatios As Boolean
            ' If either query or its CBool conversion throws, both flags revert to True and False,
            ' even when the first flag had already been read.
            Try
                'MODULO VENTA DE CARTERA
                bVParcial = True
                bMProyectosKatios = False
                sSQL = "SELECT VParciales FROM Katios WHERE IDKATIOS='" + Replace(Idkatios, "'", "''") + "'"
                bVParcial = CBool(ejecutarQueryGenerico(sSQL, "2", "0"))
                'MODULO DE PROYECTOS INMOBILIARIOS
                sSQL = "SELECT MProyectos FROM Katios WHERE IDKATIOS='" + Replace(Idkatios, "'", "''") + "'"
                bMProyectosKatios = CBool(ejecutarQueryGenerico(sSQL, "2", "0"))
            Catch exM As Exception
                bVParcial = True
                bMProyectosKatios = False
            End Try
            strParametros = "<PARAMETROS>"
            If bVParcial Then
                strParametros = strParametros + "<VPARCIALES>TRUE</VPARCIALES>"
            Else
                strParametros = strParametros + "<VPARCIALES>FALSE</VPARCIALES>"
            End If
            If bMProyectosKatios Then
                strParametros = strParametros + "<MPROYECTOS>TRUE</MPROYECTOS>"
            Else
                strParametros = strParametros + "<MPROYECTOS>FALSE</MPROYECTOS>"
            End If
            ' ACTUALIZA is TRUE on every path, unlike the two flags above.
            strParametros = strParametros + "<ACTUALIZA>TRUE</ACTUALIZA>"
            strParametros = strParametros + "</PARAMETROS>"

            Dim nVenta As XmlNode
            For Each nVenta In xParametros.SelectNodes("/RESPUESTA/VENTA")
                ' Builds an XPath for the IdPrestamo attribute of the Prstms element whose
                ' Producto equals this entry's Producto, quoted through LiteralXPath. Loans are
                ' looked up by credit key; for example, Credito 123 becomes C-123.
                Dim a As String = String.Concat("/RESPUESTA/Prstms[@Producto=", LiteralXPath(nVenta.SelectSingleNode("Producto").InnerText), "]/@IdPrestamo")
                ' A missing Producto, Credito or matching Prstms node makes InnerText throw on
                ' Nothing and ends the loop. Entries already processed are not undone by this
                ' method.
                IdPrestamo = get_PrestamoxPersona(gsIdKatios, "C-" + nVenta.SelectSingleNode("Credito").InnerText).SelectSingleNode(a).InnerText
                Dim IdProyVenta As String = getVentaxIdprestamo(IdPrestamo)
                oVenta = Me.get_ProYVentasC(IdProyVenta, 0, -1.0)
                ' TasaVenta goes through CDec and back through CStr, so it must parse as a decimal
                ' in the current culture; FCompra must parse with CDate.
                oVentaRE = Me.addProyREVenta(oVenta, CStr(CDec(nVenta.SelectSingleNode("TasaVenta").InnerText)), CDate(nVenta.SelectSingleNode("FCompra").InnerText))
                Me.cargarPrestamoReVenta(oVenta, oVentaRE, n, nVenta.SelectSingleNode("Credito").InnerText, strParametros)
                Me.procesarVenta(oVentaRE)
            Next
        Catch ex As Exception
            Throw
        End Try
        Return xRecordatorio
    End Function

End Class
