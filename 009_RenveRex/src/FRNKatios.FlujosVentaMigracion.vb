' Decides whether a loan's payment flow already belongs to a sale project, and runs the steps that
' turn a sale into loan and cash movements. The two Existe functions first move the flow date past
' weekends and holidays when the project works on business days, then search the sale detail XML
' stored in SQL Server. They share gsFFestivo with buscaFestivo, which reads it as the date to
' test. ProcesarVentaDetalle commits the caller's transaction and disburses a loan that is still
' in CREADO state. It then opens a new transaction for the cash entry made through
' caja_CRIngresoVentaMGR. prestamos_DesembolsoMGR and trxDC_AddMGR report through RESPUESTA
' documents whose ERROR element reads 0 on success.
Imports PrisaDex
Imports System.Data.SqlClient
Imports System.Xml
Imports IDAutomation.VB5
Imports System.Net.Mail
Imports System.Security.Cryptography

Partial Public Class FRNKatios
#Region "Proyectos"
   
#End Region


#Region "Proyectos Ventas"


#Region "Flujos- Ventas"


    ''' <summary>
    ''' Checks the current project's own sale detail for the flow. The result is True when a title
    ''' has Cuota equal to noFlujo, or when a title's FVencimiento falls on the adjusted flow date.
    ''' A query error or any exception gives False.
    ''' </summary>
    Public Function ExisteFlujoActual(ByVal sIdPrestamo As String, ByVal noFlujo As Integer, ByVal dFechaFlujo As Date, ByVal oProyecto As PrisaDex.ProyVentas, ByVal bVParciales As Boolean, ByVal bMProyectos As Boolean) As Boolean
        Try
            Dim oxmlRetorno As New XmlDocument
            Dim oGSQL As New GSQL(gsConexion)
            Dim lError As Long = 0
            Dim sError As String
            Dim sSql As String
            Dim oProxml As New XmlDocument
            Dim oPrestamo As New XmlDocument
            Dim sProyecto As String
            sProyecto = oProyecto.Proyecto
            Dim lFestivos As List(Of Festivos)
            lFestivos = New List(Of Festivos)
            lFestivos = get_Festivos()
            ' buscaFestivo compares against gsFFestivo, so the field must hold the date under test
            ' before every lFestivos.Exists call, both here and after each shift inside the loop.
            gsFFestivo = dFechaFlujo
            If oProyecto.Fhabiles = True Then
                ' Rolls the date forward until it is neither a weekend nor a listed holiday. A
                ' Saturday jumps two days and a Sunday one, both landing on Monday. If that Monday
                ' is a holiday, one more day gives Tuesday, and the loop tests that date again.
                While dFechaFlujo.DayOfWeek = DayOfWeek.Sunday OrElse dFechaFlujo.DayOfWeek = DayOfWeek.Saturday OrElse lFestivos.Exists(AddressOf buscaFestivo)
                    If dFechaFlujo.DayOfWeek = DayOfWeek.Sunday Then
                        dFechaFlujo = dFechaFlujo.AddDays(1)
                    Else
                        If dFechaFlujo.DayOfWeek = DayOfWeek.Saturday Then
                            dFechaFlujo = dFechaFlujo.AddDays(2)
                        Else
                            If lFestivos.Exists(AddressOf buscaFestivo) Then
                                dFechaFlujo = dFechaFlujo.AddDays(1)
                            End If
                        End If
                    End If
                    gsFFestivo = dFechaFlujo
                End While
            End If


            gsTrxFlujoVenta = String.Empty

            ' The ids and project name have single quotes doubled before being concatenated. FOR
            ' XML AUTO names each row element pyv, and casting XMLTrx to XML nests the stored
            ' TITULOS tree inside it, which the XPath below expects.
            sSql = "SELECT CAST(pyv.XMLTrx AS XML) " &
                "FROM ProyVentasDetalle pyv WITH(NOLOCK) " &
                "WHERE pyv.IdKatios = '" & Replace(gsIdKatios, "'", "''") & "' " &
                "AND pyv.IdPrestamo = '" & Replace(sIdPrestamo, "'", "''") & "' " &
                "	AND pyv.Proyecto = '" & Replace(sProyecto, "'", "''") & "' " &
                "FOR XML AUTO, TYPE "

            oxmlRetorno = oGSQL.sql_SeleccionRegistrosXML(sSql, lError, sError)

            If lError = 0 Then
                ' noFlujo is put into the XPath as text, so Cuota must be stored exactly as that
                ' number prints; a Cuota of 3 matches only the string '3'.
                If Not oxmlRetorno.SelectSingleNode("//pyv/TITULOS/DPTitulos [@Cuota='" & noFlujo & "']") Is Nothing Then
                    Return True
                Else
                    ' Fallback search used when no title carries the cuota number: any title due
                    ' on the same calendar day counts as the same flow.
                    For Each oNodo As XmlNode In oxmlRetorno.SelectNodes("//pyv/TITULOS/DPTitulos")
                        Dim dFVencimiento As Date
                        If Not oNodo.Attributes("FVencimiento") Is Nothing Then
                            ' The attribute text is converted to Date with the current culture. A
                            ' value that cannot be parsed throws, and the catch below then returns
                            ' False.
                            dFVencimiento = oNodo.Attributes("FVencimiento").Value
                            ' Both dates are formatted as yyyy/MM/dd, so only the calendar day is
                            ' compared and any time of day is ignored.
                            If dFVencimiento.ToString("yyyy/MM/dd") = dFechaFlujo.ToString("yyyy/MM/dd") Then
                                Return True
                            End If

                        End If
                    Next
                    Return False
                End If
            Else
                Return False
            End If


        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Checks whether the flow already belongs to another project for the same loan; the current
    ''' project is excluded by Proyecto &lt;&gt; sProyectoActual. The first query looks at confirmed
    ''' sales, and the second at the stored XML of other projects in active VENTA processes. Unlike
    ''' ExisteFlujoActual, an exception here returns True, so a failure counts the flow as taken.
    ''' </summary>
    Public Function ExisteFlujoVenta(ByVal sIdPrestamo As String, ByVal noFlujo As Integer, ByVal dFechaFlujo As Date, ByVal oProyecto As PrisaDex.ProyVentas, ByVal bVParciales As Boolean, ByVal bMProyectos As Boolean) As Boolean
        Try

            Dim oxmlRetorno As New XmlDocument
            Dim oGSQL As New GSQL(gsConexion)
            Dim lError As Long = 0
            Dim sError As String
            Dim sSql As String
            Dim oProxml As New XmlDocument
            Dim oPrestamo As New XmlDocument
            Dim sProyectoActual As String
            Dim sProyecto As String
            sProyectoActual = oProyecto.Proyecto
            Dim lFestivos As List(Of Festivos)
            lFestivos = New List(Of Festivos)
            lFestivos = get_Festivos()
            gsFFestivo = dFechaFlujo
            If oProyecto.Fhabiles = True Then
                While dFechaFlujo.DayOfWeek = DayOfWeek.Sunday OrElse dFechaFlujo.DayOfWeek = DayOfWeek.Saturday OrElse lFestivos.Exists(AddressOf buscaFestivo)
                    If dFechaFlujo.DayOfWeek = DayOfWeek.Sunday Then
                        dFechaFlujo = dFechaFlujo.AddDays(1)
                    Else
                        If dFechaFlujo.DayOfWeek = DayOfWeek.Saturday Then
                            dFechaFlujo = dFechaFlujo.AddDays(2)
                        Else
                            If lFestivos.Exists(AddressOf buscaFestivo) Then
                                dFechaFlujo = dFechaFlujo.AddDays(1)
                            End If
                        End If
                    End If
                    gsFFestivo = dFechaFlujo
                End While
            End If


            gsTrxFlujoVenta = String.Empty

            ' Finds rows for this cuota in VentaDetalle whose VentaXFondo row is ACTIVO and whose
            ' TipoF is 'F', for any project other than the current one.
            sSql = " SELECT * FROM VentaDetalle VD WITH(NOLOCK)" &
                    " INNER JOIN VentaXFondo VXF WITH(NOLOCK) ON " &
                    " VD.Proyecto = VXF.Proyecto AND VD.IdPrestamo = VXF.IdPrestamo  AND VD.IdKatios =VXF.IdKatios" &
            " WHERE Cuota ='" & noFlujo & "' " &
                    "AND VD.IdPrestamo ='" & Replace(sIdPrestamo, "'", "''") &
                    "' AND VD.IdKatios ='" & Replace(Idkatios, "'", "''") &
                    "' AND VD.Proyecto<> '" & Replace(sProyectoActual, "'", "''") &
                    "' AND VXF.Estado ='ACTIVO'" &
                   " AND VD.TipoF ='F' " &
            "FOR XML AUTO, TYPE "

            oxmlRetorno = oGSQL.sql_SeleccionRegistrosXML(sSql, lError, sError)

            ' A single VD element under RESPUESTA is enough to report the flow as taken.
            If lError = 0 AndAlso oxmlRetorno.SelectSingleNode("/RESPUESTA/VD") IsNot Nothing Then
                Return True
            End If
            ' When bMProyectos is set, only the confirmed-sales query counts, and the
            ' process-level XML below is not consulted.
            If bMProyectos Then
                Return False
            End If

            ' gsTrxFlujoVenta holds the OuterXml of the second query, so a non-empty value is
            ' reloaded instead of querying again.
            If gsTrxFlujoVenta = String.Empty Then

                lError = 0
                sError = ""

                sSql = " SELECT XMLTrx, Proyecto  " &
                        " FROM ProyVentasDetalle PVD WITH(NOLOCK)" &
                        " INNER JOIN TProcesos TP ON TP.Ctivo = PVD.Proyecto AND TP.IDPROCESO='VENTA' AND  TP.IDKatios = PVD.IdKatios" &
                        " WHERE PVD.IdPrestamo ='" & Replace(sIdPrestamo, "'", "''") &
                        "' AND PVD.Proyecto<> '" & Replace(sProyectoActual, "'", "''") &
                         "' AND PVD.IdKatios ='" & Replace(Idkatios, "'", "''") &
                        "'  AND TP.Estado ='ACTIVO'" &
                        " FOR XML AUTO, TYPE "

                oProxml = oGSQL.sql_SeleccionRegistrosXML(sSql, lError, sError)

                If lError = 0 Then
                    gsTrxFlujoVenta = oProxml.OuterXml
                End If

            Else

                oProxml.LoadXml(gsTrxFlujoVenta)

            End If

            ' lError values 0 and 1 are both accepted as a usable result here.
            If lError = 0 Or lError = 1 Then

                For Each oNodoProyectoV As XmlNode In oProxml.SelectNodes("/RESPUESTA/PVD")

                    If oNodoProyectoV.Attributes("XMLTrx") IsNot Nothing Then

                        oPrestamo.LoadXml(oNodoProyectoV.Attributes("XMLTrx").Value)

                        If Not oNodoProyectoV.Attributes("Proyecto") Is Nothing Then
                            sProyecto = oNodoProyectoV.Attributes("Proyecto").Value
                        End If


                        ' Only a title with this cuota number counts. If it exists, its TipoF
                        ' attribute is read directly, so a title without TipoF raises an
                        ' exception, and the catch turns that into True.
                        If Not oPrestamo.SelectSingleNode("/TITULOS/DPTitulos[@Cuota='" & noFlujo & "']") Is Nothing Then
                            If (oPrestamo.SelectSingleNode("/TITULOS/DPTitulos[@Cuota='" & noFlujo & "']/@TipoF").InnerText).ToUpper = "F" Then

                                ' Reads the state of that project's VentaXFondo row. An empty
                                ' result, such as when no row exists, is treated the same as
                                ' ACTIVO and returns True.
                                sSql = "SELECT ESTADO FROM VENTAXFONDO WHERE IdPrestamo ='" & Replace(sIdPrestamo, "'", "''") & "' AND IdKatios ='" & Replace(gsIdKatios, "'", "''") & "' AND Proyecto ='" & Replace(sProyecto, "'", "''") & "' "

                                Dim sEstado As String = oGSQL.sql_SeleccionValor(sSql, lError, sError)

                                If Trim(sEstado).ToUpper.Equals("ACTIVO") Or Trim(sEstado).ToUpper.Equals(String.Empty) Then
                                    Return True
                                End If

                                ' Reached only when the state is neither ACTIVO nor empty. The
                                ' flow is still counted as taken if any title in that project's
                                ' XML is due on the adjusted flow date.
                                For Each oNodo As XmlNode In oPrestamo.SelectNodes("/TITULOS/DPTitulos")
                                    Dim dFVencimiento As Date
                                    If Not oNodo.Attributes("FVencimiento") Is Nothing Then
                                        dFVencimiento = oNodo.Attributes("FVencimiento").Value
                                        If dFVencimiento.ToString("yyyy/MM/dd") = dFechaFlujo.ToString("yyyy/MM/dd") Then
                                            Return True
                                        End If

                                    End If
                                Next
                            End If
                        End If
                    End If

                Next

            End If

            Return False

        Catch ex As Exception
            Return True
        End Try

    End Function
#End Region


#Region "Ejecucion Proyecto"

    ''' <summary>
    ''' Creacion del prestamo en opciones, desembolso del prestamo y el ingreso a la cajas
    ''' </summary>
    ''' <param name="oProYVentasDetalle">Transaccion del Cliente</param>
    ''' <param name="oproyventa">Proyecto</param>
    ''' <param name="lError">Respuesta del Proceso en Error 0 sin error</param>
    ''' <param name="sError">Descripcion del Error</param>
    ''' <param name="oComEjecutar">Objetdo SQL Command</param>
    ''' <remarks></remarks>
#End Region
    ''' <summary>
    ''' Runs the sale of one client transaction. It first commits and closes the transaction the
    ''' caller passed in, so the work already done on it is kept even if the later steps fail. After
    ''' the optional disbursement, a new transaction wraps the cash entry. Because oComEjecutar is
    ''' ByVal, the caller's reference still points at the first, closed command. lError and sError
    ''' carry the outcome back.
    ''' </summary>
    Private Sub ProcesarVentaDetalle(ByVal oProYVentasDetalle As PrisaDex.ProyVentasDetalle,
                                ByVal oproyventa As PrisaDex.ProyVentas,
                                 ByRef lError As Integer, ByRef sError As String,
                                ByVal oComEjecutar As SqlCommand)
        Dim ixmlTrx As New XmlDocument

        Dim sxmlProy As String
        Dim sMemo As String
        Dim oPrestamo As PRSTSM
        Dim sDescripcion As String
        Dim sIdUsuario As String
        Dim oxAdmin As AdminXml
        Dim ixmlTitulosOut As New XmlDocument
        Dim ixmlTitulos As XmlDocument
        Dim sIdTrx As String
        Dim sxTrx As String = ""
        Dim ixmlXMLFuentes As New XmlDocument
        Dim VBOJBPreStamo As Prestamos
        Dim ixmlTrxPrestamo As New XmlDocument
        Dim oxmlRepsuesta As XmlDocument
        Dim oGSQLWXE As GSQL = New GSQL(gsConexion)

        VBOJBPreStamo = New Prestamos
        ' The loan's transaction is serialized to XML and copied into ixmlTrx, which is later
        ' passed to the cash entry as its category document.
        ixmlTrxPrestamo = ToStringAsXml(VBOJBPreStamo.Transaccion)
        sxmlProy = ixmlTrxPrestamo.OuterXml
        ixmlTrx.LoadXml(sxmlProy)
        sDescripcion = String.Empty
        sIdUsuario = String.Empty
        sIdUsuario = VBOJBPreStamo.IdUsuario
        sDescripcion = "Venta " & VBOJBPreStamo.Nombre
        Dim oNCuenta As New PrisaDex.Cuenta
        oNCuenta.IdCuenta = String.Empty
        oNCuenta.Categoria = "949505"
        ' The account name is V, then the current time formatted as yyyy/MM/dd plus a 12-hour
        ' hhmmss, then a space and the loan name. The hh pattern means morning and afternoon times
        ' can produce the same name.
        oNCuenta.Nombre = "V" & DateTime.Now.ToString("yyyy/MM/dd hhmmss") + " " + VBOJBPreStamo.Nombre
        oNCuenta.Numero = VBOJBPreStamo.IdPrestamo
        oNCuenta.Moneda = "COPESO"
        oNCuenta.Conversion = ""
        oNCuenta.FechaInicial = VBOJBPreStamo.FCompra
        oNCuenta.Saldoinicial = VBOJBPreStamo.VNegociadoV
        oNCuenta.Tipo = VBOJBPreStamo.TipoPrestamo
        oNCuenta.Tasa = oProYVentasDetalle.Tasa
        oNCuenta.IdUsuario = VBOJBPreStamo.IdUsuario
        Dim oxAttr As System.Xml.XmlAttribute
        oxAttr = ixmlTrx.CreateAttribute("IdPrestamo")
        oxAttr.Value = VBOJBPreStamo.IdPrestamo
        ' IdPrestamo is added to the root element of the transaction XML so the cash entry can tie
        ' its movements to the loan.
        ixmlTrx.DocumentElement.Attributes.Append(oxAttr)
        ' The commit has to happen before the loan is read back and disbursed; those steps work
        ' outside this command.
        oComEjecutar.Transaction.Commit()
        oComEjecutar.Connection.Close()

        oPrestamo = Me.get_OPrestamo(VBOJBPreStamo.IdPrestamo, "1")

        If oPrestamo IsNot Nothing Then
            ' Only a loan still in CREADO state is disbursed, for its requested capital with the
            ' current date. A loan in any other state goes straight to the cash entry.
            If oPrestamo.IdEstado.ToUpper.Trim = "CREADO" Then
                ' desembolsa el prestamo
                FRNCmd = Nothing
                prestamos_Desembolso(TDocUsuarioActual, gsUsuarioActual, gsURLBase, oPrestamo.IdPrestamo, oPrestamo.CapitalSolicitado, Date.Now, "Desembolso" & oPrestamo.Descripcion.TrimEnd, "", "P", "0", "", True, Nothing, "")
            End If
        End If
        ' This is a new transaction on oGSQLWXE. lError and sError are written by crearTransaccion
        ' before the cash entry runs.
        oComEjecutar = oGSQLWXE.crearTransaccion(lError, sError)
        VBOJBPreStamo.IdProyectoVenta = oproyventa.Proyecto

        VBOJBPreStamo.PuntosDTF = oProYVentasDetalle.PuntosDTF

        oxmlRepsuesta = caja_CRIngresoVentaMGR(oproyventa.FCompra, sIdUsuario, sDescripcion,
                                       ixmlTrx, CDbl(VBOJBPreStamo.Total), oProYVentasDetalle.IdCuentaDestino, "",
                                       VBOJBPreStamo.IdTRX, oNCuenta, VBOJBPreStamo, oComEjecutar)
        oxAdmin = New AdminXml(oxmlRepsuesta)
        Try
            ' If the response has no numeric ERROR, the conversion throws. The transaction is then
            ' rolled back and the connection closed, and the exception is rethrown to the caller.
            lError = CLng(oxAdmin.XmlTraerValor("/RESPUESTA/ERROR"))
        Catch
            oComEjecutar.Transaction.Rollback()
            oComEjecutar.Connection.Close()
            Throw
        End Try
        ' On ERROR 0 the cash entry is committed. On any other code, DESCRIPCION is copied into
        ' sError and everything in the new transaction is rolled back.
        If lError = 0 Then
            oComEjecutar.Transaction.Commit()
            sIdTrx = VBOJBPreStamo.IdPrestamo
            ixmlTitulos = New XmlDocument
            ixmlTitulos.LoadXml("<CATEGORIAS/>")


        Else
            sError = oxAdmin.XmlTraerValor("/RESPUESTA/DESCRIPCION")
            oComEjecutar.Transaction.Rollback()
            oComEjecutar.Connection.Close()
        End If
    End Sub
    ''' <summary>
    ''' Crear los titulos del prestamo por fecha de liquidacion
    ''' </summary>
    ''' <param name="idfecha">Fecha de Desembolso</param>
    ''' <param name="isBeneficiario">Beneficiario del Prestamo</param>
    ''' <param name="isDescripcion">Descripcion de la Transaccion</param>
    ''' <param name="ixCategoria">Categoria de la Cuenta</param>
    ''' <param name="idTotal">Valor desembolso neto</param>
    ''' <param name="isCuentaOrigen">Cuenta Destino de la venta</param>
    ''' <param name="isDato1">Dato 1</param>
    ''' <param name="isDato2">Dato 2</param>
    ''' <param name="oNCuenta">Objeto con los datos de la nueva Cuenta</param>
    ''' <param name="oPrestamo">Objeto con los datos del prestamo</param>
    ''' <param name="oCmdEjecutar">Objeto con la información para el uso del SQL Command</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function caja_CRIngresoVentaMGR(ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, _
                                  ByVal ixCategoria As XmlDocument, ByVal idTotal As Double, ByVal isCuentaOrigen As String, _
                                  ByVal isDato1 As String, ByVal isDato2 As String, ByVal oNCuenta As PrisaDex.Cuenta, _
                                  ByVal oPrestamo As PrisaDex.Prestamos, ByVal oCmdEjecutar As SqlCommand) As XmlDocument

        ' The account list and cash desk are bound to the current connection, company id, user and
        ' origin IP. The movement is delegated to CRIngresoVentaV2MGR inside the caller's command,
        ' adding gsIdTrxCuota as the cuota transaction id.
        Dim Objcuentas As New ListaCuentas(gsConexion, gsIdKatios)
        Dim Objcaja As New Caja(Objcuentas, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)
        Dim oPre As PRSTSM = Me.get_OPrestamo(oPrestamo.IdPrestamo, "1")
        Return Objcaja.CRIngresoVentaV2MGR(idfecha, isBeneficiario,
                                    isDescripcion, ixCategoria,
                                    idTotal, isCuentaOrigen,
                                    isDato1, isDato2, Me.gsIdTrxCuota, oNCuenta, oPrestamo, oCmdEjecutar)
    End Function
    ''' <summary>
    ''' Realiza el desembolso del Prestamo
    ''' </summary>
    ''' <param name="sTDocUsuarioActivo">Tipo Documento Usuario Activo</param>
    ''' <param name="sNDocUsuarioActivo">Número de Documento Usuario Activo</param>
    ''' <param name="sUrlStorage">url del Storage</param>
    ''' <param name="IdPrestamo">Id Prestamo</param>
    ''' <param name="dvalor">Valor Desembolso</param>
    ''' <param name="dFecha">Fech de desembolso</param>
    ''' <param name="sMemo">Descripcion de la Transaccion</param>
    ''' <param name="oCmdEjecutar">Objeto con los parametros para el SQL Command</param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function prestamos_DesembolsoMGR(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, _
                                          ByVal sUrlStorage As String, ByVal IdPrestamo As String, ByVal dvalor As Double, _
                                           ByVal dFecha As Date, ByVal sMemo As String, ByVal oCmdEjecutar As SqlCommand) As XmlDocument
        Dim sIdTRX As String
        Dim sCodIDTRX As String
        Dim lError As Long
        Dim oRetorno As New XmlDocument
        Dim oRetornoResp As New XmlDocument
        Dim ogsql As New GSQL(gsConexion)
        Dim oGlobales As Globales
        oGlobales = Globales.GetInstance
        Dim strXMLDev As String
        Dim strXML As String
        Dim oParm As New SqlParameter
        sIdTRX = ""
        sCodIDTRX = ""
        Dim oPre As PRSTSM
        Dim oXMLRes As New XmlDocument
        Dim oXMLAccionR As XmlDocument
        Dim dFPago As String
        Dim sError As String
        Dim oXMlDesembolso As XmlDocument
        Dim strXMLX As String
        Dim oDiario As String
        Dim lAccion As Long
        Dim sxmlDato As XmlDocument
        ' Without a command there is no transaction to work in, so the function closes its own
        ' connection and returns Nothing.
        If oCmdEjecutar Is Nothing Then
            ogsql.closeConnection()
            Return Nothing
        Else
            Try
                oPre = Me.get_OPrestamo(IdPrestamo, oCmdEjecutar, lError, "1")
                oXMLAccionR = New XmlDocument
                oDiario = ""
                oXMlDesembolso = New XmlDocument
                sxmlDato = New XmlDocument
                ' A loan without PRSTMSSALDOS skips all the work, and the function returns
                ' oRetorno as an empty document with no RESPUESTA element.
                If Not oPre.PRSTMSSALDOS Is Nothing Then
                    oPre.Pagos = Me.getPagos(IdPrestamo)
                    ' A loan with zero capital balance has not been disbursed yet, so its
                    ' disbursement date is moved to dFecha when they differ.
                    If oPre.PRSTMSSALDOS.SaldoCapital = 0 AndAlso oPre.FechaDesembolso <> dFecha Then
                        oPre.FechaDesembolso = dFecha
                    End If
                    ' IdTRX is still empty at this point; the real transaction id is only known
                    ' after the DESEMBOLSO definition is read below.
                    oXMLAccionR.LoadXml("<PARAMETROS><ATR ID=""Valor"" > " & dvalor & " </ATR><ATR ID=""IdTRX""> " & sIdTRX & " </ATR></PARAMETROS>")
                    oXMLRes = oPre.Desembolso(oXMLAccionR, oCmdEjecutar, lAccion, lError)

                    oDiario = oXMLRes.SelectSingleNode("/RESPUESTA/DIARIO").OuterXml
                    sError = oXMLRes.SelectSingleNode("/RESPUESTA/DESEMBOLSO").InnerText
                    ' The text of the DESEMBOLSO node returned by the loan becomes the key that
                    ' selects the accounting definition for the loan's product. The IDTRX
                    ' attribute of that definition is the transaction id used from here on.
                    strXMLDev = getXMLDefinicion("DESEMBOLSO", sError, oPre.Producto, False)
                    oXMlDesembolso.LoadXml(strXMLDev)
                    sIdTRX = oXMlDesembolso.DocumentElement.Attributes("IDTRX").Value
                    strXMLX = "<XMLVALORES>"
                    strXMLX = strXMLX & oPre.TraerPlanXML(False).OuterXml
                    ' The payment plan and parameters go into one XMLVALORES document for
                    ' AplicarContabilidad. The memo is XML-escaped because it is free text taken
                    ' from the loan description.
                    strXMLX = strXMLX & "<PARAMETROS><ATR ID=""Valor"" >" & dvalor & "</ATR><ATR ID=""IdTRX"">" & sIdTRX & "</ATR><ATR ID=""codIdTRX"">" & sCodIDTRX & "</ATR><ATR ID=""Memo"">" & System.Security.SecurityElement.Escape(oPre.Descripcion.TrimEnd) & "</ATR></PARAMETROS>"
                    strXMLX = strXMLX & "</XMLVALORES>"
                    sxmlDato.LoadXml(strXMLX)
                    oRetornoResp = New XmlDocument
                    oRetornoResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>")
                    oRetornoResp = AplicarContabilidad(oXMlDesembolso, sxmlDato, sNDocUsuarioActivo, sTDocUsuarioActivo, oPre.IdPrestamo, oPre.TDoc.Trim + "-" + oPre.NDoc, oCmdEjecutar, "P", "0", "0", "0", "0")
                    ' The loan is processed with the journal id only when the accounting reports
                    ' ERROR 0 and Desembolso left lError at 0. Otherwise error 10004 is returned
                    ' with lError as its description.
                    If oRetornoResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" AndAlso lError = 0 Then
                        oPre.procesar(sIdTRX, oRetornoResp.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes("IdDiario").Value, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
                        oRetorno.LoadXml(oRetornoResp.OuterXml)
                    Else
                        oRetorno.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & "</DESCRIPCION></RESPUESTA>")
                    End If
                End If
            Catch ex As Exception
                ' Any exception in the steps above, including a missing RESPUESTA node, becomes
                ' error 10004 with the exception message as the description.
                oRetorno.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
            End Try
        End If
        Return oRetorno
    End Function

    ''' <summary>
    ''' Trae el Nombre de la persona a partir de un Documento
    ''' </summary>
    ''' <param name="isIdUsuario">Id del Usuario</param>
    ''' <param name="isIdKatios">Id Katios</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function empresa_getNombrePersona(ByVal isIdUsuario As String, ByVal isIdKatios As String) As String
        Dim ogsql As New GSQL(gsConexion)
        Dim oRetorno As String
        Dim sSQL As String
        sSQL = ""
        ' isIdUsuario is expected as TDOC-NDOC. For CC-123 the query uses TDOC CC and NDOC 123,
        ' and any part after a second dash is dropped. A value with no dash fails on index 1
        ' before the query runs.
        sSQL = "SELECT NOMBRES FROM PERSONAS WITH(NOLOCK) WHERE TDOC='" & Replace(isIdUsuario.Split("-").ToArray(0), "'", "''") & "' AND NDOC='" & Replace(isIdUsuario.Split("-").ToArray(1), "'", "''") & "' AND IDKATIOS='" & Replace(isIdKatios, "'", "''") & "'"
        oRetorno = ogsql.sql_SeleccionValor(sSQL, 0, "")
        Try
            ' Errors while closing the connection are ignored, so the name already read is still
            ' returned.
            ogsql.closeConnection()
            ogsql = Nothing
        Catch ex As Exception
        End Try
        Return oRetorno
    End Function

    ''' <summary>
    ''' Builds a file name by keeping each character found in the allowed set and writing
    ''' sustituirPor in place of any other. For example, a/b:c with _ gives a_b_c, and an empty
    ''' sustituirPor simply deletes those characters. An empty input returns an empty string.
    ''' </summary>
    Public Function limpiarCadenaNombreFichero(ByVal cadenaTexto As String, ByVal sustituirPor As String) As String
        Dim sLetra As String
        Dim lTamanoCadena As String = ""
        Dim i As Integer
        Dim sCadenaValidos As String = ""
        Dim sCadenaRetorno As String = ""

        lTamanoCadena = Len(cadenaTexto)
        If lTamanoCadena > 0 Then
            sCadenaValidos = " 0123456789abcdefghijklmnñopqrstuvwxyzABCDEFGHIJKLMNÑOPQRSTUVWXYZ-_."
            For i = 1 To lTamanoCadena
                sLetra = Mid(cadenaTexto, i, 1)              ' Almacena un solo caracter
                ' InStr returns 0 only when the character is absent from sCadenaValidos; any
                ' position from 1 upward means it is allowed.
                If InStr(sCadenaValidos, sLetra) <> 0 Then
                    sCadenaRetorno = sCadenaRetorno & sLetra
                Else
                    sCadenaRetorno = sCadenaRetorno & sustituirPor
                End If
            Next i
        End If
        limpiarCadenaNombreFichero = sCadenaRetorno

    End Function
    ''' <summary>
    ''' Ejecuta las trx DC que se cargan desde el Front
    ''' </summary>
    ''' <param name="sPath">Ruta con los archivos XML donde se almacena las trx DC</param>
    ''' <returns>XML</returns>
    ''' <remarks></remarks>
    Public Function trxDC_AddMGR(ByVal sPath As String, ByRef oProceso As PrisaDex.ProcesosEA) As XmlDocument
        Dim sError As String
        Dim oXmlret As New XmlDocument
        Dim lConsecutivo As Integer
        Trace.we7Trace.GetInstance.escribir(1, "Migracion TRXDC", "Entro")

        If System.IO.File.Exists(sPath) Then
            Try

                Dim lNumReg As Decimal = 0
                Dim oXML As New XmlDocument
                Dim oXmlCaja As AdminXml
                Dim dFecha As Date
                Dim sxmlTrx As String
                Dim sIdTrx As String
                Dim sIdTrxRef As String
                Dim sMemo As String
                Dim sCanal As String
                Dim dValor As Decimal
                Dim sCuenta As String
                Dim dAvance As Decimal
                oXML.Load(sPath)
                ' The total count of TRX nodes is the denominator for the progress percentage.
                lConsecutivo = oXML.SelectNodes("//TRX").Count
                ' Each TRX is posted as a transfer with values read from its ENCABEZADO and with
                ' its RESPUESTA element as the titles document. A failure in one node is added to
                ' sError, and the loop moves on to the next node.
                For Each onodo As XmlNode In oXML.SelectNodes("//TRX")
                    Try
                        Dim oxmlTitulos As New XmlDocument
                        dFecha = onodo.SelectSingleNode("ENCABEZADO/Fecha").InnerText
                        sIdTrx = onodo.SelectSingleNode("ENCABEZADO/Tdoc").InnerText.Trim & "-" & onodo.SelectSingleNode("ENCABEZADO/Ndoc").InnerText.Trim
                        sMemo = onodo.SelectSingleNode("ENCABEZADO/Memo").InnerText.Trim
                        oxmlTitulos.LoadXml(onodo.SelectSingleNode("RESPUESTA").OuterXml)
                        dValor = onodo.SelectSingleNode("ENCABEZADO/Valor").InnerText.Trim
                        sCuenta = onodo.SelectSingleNode("ENCABEZADO/Cuenta").InnerText.Trim
                        sCanal = onodo.SelectSingleNode("ENCABEZADO/Canal").InnerText.Trim
                        sIdTrxRef = onodo.SelectSingleNode("ENCABEZADO/Referencia").InnerText.Trim
                        sxmlTrx = onodo.SelectSingleNode("ENCABEZADO/IdTrx").InnerText.Trim
                        Dim oxmlRespuesta As XmlDocument = caja_Transferencia(dFecha, sIdTrx, sMemo, oxmlTitulos, dValor, sCuenta, sCanal, sIdTrxRef, 0, sxmlTrx, gsIdKatios)
                        oXmlCaja = New AdminXml(oxmlRespuesta)
                        If CLng(oXmlCaja.XmlTraerValor("/RESPUESTA/ERROR")) <> "0" Then
                            sError = sError & "Error " & oXmlCaja.XmlTraerValor("/RESPUESTA/DESCRIPCION")
                        End If
                        If Not oProceso Is Nothing Then
                            lNumReg = lNumReg + 1
                            ' The percentage is processed nodes times 100 over the total; with 4
                            ' nodes it goes 25, 50, 75 and 100. The process is saved only when the
                            ' value rises above the stored Avance.
                            dAvance = (lNumReg * 100) / lConsecutivo
                            If dAvance > oProceso.Avance Then
                                oProceso.Avance = dAvance
                                updateProceso(oProceso)
                            End If
                        End If
                    Catch ex As Exception
                        ' A missing ENCABEZADO element or a value that cannot be converted lands
                        ' here. The node still counts toward progress, so Avance reaches 100 even
                        ' when some nodes fail.
                        sError = sError & "Error " & ex.Message
                        If Not oProceso Is Nothing Then
                            lNumReg = lNumReg + 1
                            dAvance = (lNumReg * 100) / lConsecutivo
                            If dAvance > oProceso.Avance Then
                                oProceso.Avance = dAvance
                                updateProceso(oProceso)
                            End If
                        End If
                    End Try
                Next
            Catch ex As Exception
                sError = sError & "Error " & ex.Message
            End Try
        Else
            sError = sError & "El archivo " & sPath & " no existe"
        End If
        ' An empty sError means every node succeeded. Otherwise the joined messages are escaped
        ' and returned as the ERROR text in place of a numeric code.
        If sError = "" Then
            oXmlret.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Trace.we7Trace.GetInstance.escribir(1, "Migracion Trx DC Realizada correctamente", "Migracion TRXDC")
        Else
            Trace.we7Trace.GetInstance.escribir(1, "Migracion Trx DC generada con errores : " & sError, "Migracion TRXDC")
            oXmlret.LoadXml("<RESPUESTA><ERROR>" & System.Security.SecurityElement.Escape(sError) & "</ERROR></RESPUESTA>")
        End If
        Trace.we7Trace.GetInstance.escribir(1, "Migracion Personas", "")
        Return oXmlret
    End Function

#End Region

    ''' <summary>
    ''' Predicate for List(Of Festivos).Exists/Find: True for the holiday on gsFFestivo, the date
    ''' the caller sets before each search.
    ''' </summary>
    Private Function buscaFestivo(ByVal pi_oFestivo As Festivos) As Boolean
        ' Date equality compares the time as well as the day, so a holiday stored with a time part
        ' matches only a flow date carrying that same time.
        Return pi_oFestivo.Fecha = gsFFestivo
    End Function

End Class
