' Runs batches of "project" records (sales, purchases, causations, custody, payments, resales and
' funder payments) through the accounting layer and reports the outcome as a RESPUESTA/ERROR
' XmlDocument, where "0" means success and 10003 means some detail failed. procesarProyecto and
' actualizarProyectos turn the serialized project string into a typed object with
' serializarProyecto and hand it to a handler chosen by the process id. The handlers loop over the
' project's Detail list and post or register one detail at a time, record a status for each
' detail, and, when a ProcesosEA is supplied, push a progress percentage through updateProceso.
' caja_AdministrativoProyectos posts one cash movement through Caja and then moves the project's
' state with RNProceso.cambiarEstado.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.XPath
Imports KatiosEntidades.ActasObserva
Imports KatiosEntidades.A_Distribuir
Imports KatiosEntidades.A_Ventas
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Math
Imports GSOLib


Partial Public Class FRNKatios

    ''' <summary>
    ''' Posts the movement first and changes the project state only afterwards, so a failed cash
    ''' post never touches the state. sIdDiarioXParametro is not passed to Caja; it is used only to
    ''' override the journal id handed to cambiarEstado.
    ''' </summary>
    Public Function caja_AdministrativoProyectos(ByVal idfecha As Date, ByVal isTDoc As String,
                            ByVal isNDoc As String, ByVal isDescripcion As String,
                            ByVal ixCategoria As XmlDocument, ByVal idTotal As Double,
                            ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String,
                            ByVal idTasa As Decimal, ByVal idTrx As String, ByVal isRef2 As String, ByVal ioProyecto As PrisaDex.Proyecto, ByVal isIdProceso As String, Optional idPrestamo As String = "", Optional estado As String = "", Optional subestado As String = "", Optional sIdDiarioXParametro As String = "") As XmlDocument
        Dim oListaCuentas As ListaCuentas
        ' The account list is built for the same connection and Katios id as the Caja that uses
        ' it, together with the document type and number and the origin IP.
        oListaCuentas = New ListaCuentas(Me.gsConexion, Me.gsIdKatios)
        Dim oCaja As Caja
        oCaja = New Caja(oListaCuentas, Me.gsConexion, Me.gsIdKatios, isTDoc, isNDoc, gsIPOrigen)
        Dim xRta As XmlDocument
        ' The argument order differs from this method's own signature: isCuentaOrigen, idTasa,
        ' idTrx and isRef2 come before isDato1 and isDato2 here.
        xRta = oCaja.AdministrativoProyectos(idfecha, isTDoc, isNDoc, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, idTasa, idTrx, isRef2, isDato1, isDato2, ioProyecto, isIdProceso, idPrestamo, estado, subestado)

        ' With "ACCMP", Caja's response is returned as it is, even on success, so no project state
        ' is changed.
        If isDato2 = "ACCMP" Then 'ACCION Administrativo: Permitir modificar la caja solo sin afectar el estados de los proybiculos
            Return xRta
        End If
        ' Caja's response must contain /RESPUESTA/ERROR, and the state changes only when its text
        ' is exactly "0".
        If xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then
            Dim idProyecto As String
            ' An empty general state defaults to "PROCESO" so that cambiarEstado always receives
            ' one; this changes the caller's object.
            If String.IsNullOrEmpty(ioProyecto.EstadoGeneral) Then
                ioProyecto.EstadoGeneral = "PROCESO"
            End If
            ' The id comes from the Proyecto property of the subtype that matches the process id,
            ' so the casts throw InvalidCastException if ioProyecto is of another subtype; any
            ' other process id uses Ctivo.
            If isIdProceso = "VENTA" Then
                idProyecto = CType(ioProyecto, PrisaDex.ProyVentas).Proyecto
            ElseIf isIdProceso = "COMPRA" Then
                idProyecto = CType(ioProyecto, PrisaDex.ProyCompra).Proyecto
            ElseIf isIdProceso = "CAUSAR" Then
                idProyecto = CType(ioProyecto, PrisaDex.ProyCausar).Proyecto
            Else
                idProyecto = ioProyecto.Ctivo
            End If

            'necesitamos obtener el IdDiario en la respuesta
            Dim idDiarioProyecto As String

            Try
                ' A journal id passed in by the caller wins over the IdDiario attribute of the
                ' response's TRANSACCION element.
                If sIdDiarioXParametro <> "" Then
                    idDiarioProyecto = sIdDiarioXParametro
                Else
                    idDiarioProyecto = xRta.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario").Value
                End If

            Catch ex As Exception
                'Si no puede obtener el iddiario se setea en cero para que no impacte el cambio de estado
                idDiarioProyecto = 0
            End Try


            ' The state change runs under the current user's document type and user, for the same
            ' Katios id.
            Dim oRnp As New RNProceso(Me.gsIdKatios, TDocUsuarioActual, Me.gsUsuarioActual)
            Dim iRta As Integer = 0


            'se agrega el parametro idDiario a la actualizacion del proyecto
            If isDato2 = "RAPV" Then
                ' The key sent is the project id and CodCtivo joined by "*", for example "P10*3".
                ' "RAPV" adds a True flag and "CEPV" adds False, True; every other value calls the
                ' shorter form.
                iRta = oRnp.cambiarEstado(Me.gsIdKatios, isIdProceso.ToUpper, idProyecto & "*" & ioProyecto.CodCtivo, ioProyecto.EstadoP, ioProyecto.Estado, ioProyecto.EstadoPA, ioProyecto.EstadoA, ioProyecto.EstadoGeneral, ioProyecto.TDocF, ioProyecto.NDocF, idDiarioProyecto, True)
            ElseIf isDato2 = "CEPV" Then
                iRta = oRnp.cambiarEstado(Me.gsIdKatios, isIdProceso.ToUpper, idProyecto & "*" & ioProyecto.CodCtivo, ioProyecto.EstadoP, ioProyecto.Estado, ioProyecto.EstadoPA, ioProyecto.EstadoA, ioProyecto.EstadoGeneral, ioProyecto.TDocF, ioProyecto.NDocF, idDiarioProyecto, False, True)
            Else
                iRta = oRnp.cambiarEstado(Me.gsIdKatios, isIdProceso.ToUpper, idProyecto & "*" & ioProyecto.CodCtivo, ioProyecto.EstadoP, ioProyecto.Estado, ioProyecto.EstadoPA, ioProyecto.EstadoA, ioProyecto.EstadoGeneral, ioProyecto.TDocF, ioProyecto.NDocF, idDiarioProyecto)
            End If
            ' Any non-zero result replaces the whole response with a generic error that carries
            ' that code, which drops Caja's transaction data.
            If (iRta <> 0) Then
                xRta.LoadXml("<RESPUESTA><ERROR>" & iRta & "</ERROR><DESCRIPCION>" & "Error no Esperado" & "</DESCRIPCION></RESPUESTA>")
            End If
        End If
        Return xRta

    End Function

    ''' <summary>
    ''' Only "VENTA" is handled; for any other process id the Select matches nothing and the
    ''' function returns Nothing.
    ''' </summary>
    Public Function actualizarProyectos(ByVal isProyecto As String, ByVal isIdProceso As String, Optional ByVal oProceso As PrisaDex.ProcesosEA = Nothing) As XmlDocument
        Dim oProyecto As PrisaDex.Proyecto
        oProyecto = Me.serializarProyecto(isProyecto, isIdProceso)
        Select Case isIdProceso
            Case "VENTA"
                Dim oProyectoVenta As PrisaDex.ProyVentas
                oProyectoVenta = CType(oProyecto, PrisaDex.ProyVentas)
                Return actualizarVenta(oProyectoVenta, isProyecto, oProceso)
        End Select
    End Function

    ''' <summary>
    ''' For each sale detail, serializes the current working copy of the project and sends it with
    ''' the detail's loan id to registrarDetalleProyecto. The working copy is then replaced by the
    ''' response, so each later detail is sent on top of the earlier results. Returns code 0 only
    ''' when no detail failed and every detail was counted as executed.
    ''' </summary>
    Public Function actualizarVenta(ByVal ioProyectoVenta As PrisaDex.ProyVentas, ByVal sProyectoSerializado As String, Optional ByVal oProceso As PrisaDex.ProcesosEA = Nothing) As XmlDocument
        Dim xRta As New XmlDocument
        Dim isw As Integer = 1
        Dim iError As Integer = 0
        ' iTotDetalle is the divisor for the progress percentage.
        Dim iTotDetalle As Integer = ioProyectoVenta.Detalle.Count
        Dim ultLog As String

        Dim iProgress As Integer = 0
        Dim iAvance As Integer = 0

        Dim oProyOK As New PrisaDex.ProyVentas
        Dim oGsql As New GSQL(Me.gsConexion)

        Dim sProyAEnviar As String
        Dim xProy As New XmlDocument
        Dim xCtaOrigen As New XmlDocument
        Dim xCtaDestino As New XmlDocument
        Dim oRnp As New RNProceso(Me.gsIdKatios, TDocUsuarioActual, gsUsuarioActual)
        Dim sEstado As String = "P"
        Dim sIdDiario As String = "0"
        Dim xRtaTrx As New XmlDocument


        Dim oSerializer As New XmlSerializer(GetType(PrisaDex.ProyVentas))

        Dim nTotalDetallesProyecto As Integer
        Dim nTotalDetallesExecute As Integer = 0

        nTotalDetallesProyecto = ioProyectoVenta.Detalle.Count

        Dim sVparciales As Boolean = True
        Dim sMproyectos As Boolean = False
        Try
            ' Both flags are read from the Katios row of this instance; single quotes are doubled,
            ' and a Nothing id becomes "". If either query throws, both fall back to partial sales
            ' on and multiple projects off, even when the first query had already succeeded.
            sVparciales = Me.ejecutarQueryGenerico("SELECT VParciales FROM Katios WHERE IDKATIOS='" & If(Me.Idkatios, "").Replace("'", "''") & "'", "2", "0")
            sMproyectos = Me.ejecutarQueryGenerico("SELECT MProyectos FROM Katios WHERE IDKATIOS='" & If(Me.Idkatios, "").Replace("'", "''") & "'", "2", "0")
        Catch ex As Exception
            sVparciales = True
            sMproyectos = False
        End Try

        Dim strParamatros As String
        ' Builds a parameter string such as
        ' "<PARAMETROS><VPARCIALES>TRUE</VPARCIALES><MPROYECTOS>FALSE</MPROYECTOS><ACTUALIZA>TRUE</ACTUALIZA></PARAMETROS>",
        ' which goes unchanged to every detail.
        strParamatros = "<PARAMETROS>"
        If sVparciales Then
            strParamatros &= "<VPARCIALES>TRUE</VPARCIALES>"
        Else
            strParamatros &= "<VPARCIALES>FALSE</VPARCIALES>"
        End If
        If sMproyectos Then
            strParamatros &= "<MPROYECTOS>TRUE</MPROYECTOS>"
        Else
            strParamatros &= "<MPROYECTOS>FALSE</MPROYECTOS>"
        End If
        strParamatros &= "<ACTUALIZA>TRUE</ACTUALIZA>"

        strParamatros &= "</PARAMETROS>"

        'Validar si la venta es Heredada para mandar esta marca de tal forma que se haga la actualizacion del credito asociado.
        Dim sFechaProxPago As Boolean = ioProyectoVenta.Heredada
        If sFechaProxPago Then
            strParamatros &= "<FECHAPAGO>HEREDADA</FECHAPAGO>"
        Else
            strParamatros &= "<FECHAPAGO>CUOTA</FECHAPAGO>"
        End If

        Dim oProyOKData As PrisaDex.ProyVentas
        Dim sProyectoSerializadoOK As String
        ' The working copy starts as the very object the caller passed in, not a copy, and from
        ' the first detail on it is replaced by each response.
        oProyOKData = ioProyectoVenta

        For Each detPrst_Act As PrisaDex.ProyVentasDetalle In ioProyectoVenta.Detalle
            Try
                If Not oProceso Is Nothing Then
                    ' The percentage is taken before the counter moves, so 4 details report 0, 25,
                    ' 50 and 75; with 3 details CInt rounds to 0, 33 and 67.
                    iAvance = CInt(iProgress / iTotDetalle * 100)
                    oProceso.Avance = iAvance
                    updateProceso(oProceso)
                    iProgress += 1
                End If

                isw = 1 'se resetea la bandera de error del procedimiento
                xProy = New XmlDocument
                ' The project is serialized into memory, and the stream is rewound to position 0
                ' so that XmlDocument.Load reads it from the start. The Finally block disposes the
                ' stream even if serialization throws.
                oSerializer = New XmlSerializer(GetType(PrisaDex.ProyVentas))
                Dim sProyectoStream As Stream = New MemoryStream()
                Try
                    oSerializer.Serialize(sProyectoStream, oProyOKData)
                    sProyectoStream.Flush()
                    sProyectoStream.Seek(0, SeekOrigin.Begin)
                    xProy.Load(sProyectoStream)
                Finally
                    If Not sProyectoStream Is Nothing Then

                        CType(sProyectoStream, IDisposable).Dispose()
                    End If
                End Try

                Dim xRtaRegProy As New XmlDocument

                'Registra un detalle del proyecto
                xRtaRegProy = registrarDetalleProyecto(xProy.OuterXml, detPrst_Act.IdPrestamo, "VENTA", CStr(ioProyectoVenta.idcuentaDestino), strParamatros, CDec(ioProyectoVenta.PTasa))

                'Actualizar el proyecto con la respuesta obtenida del componente de memoria
                oProyOKData = serializarProyecto(xRtaRegProy.OuterXml)
                ' The mere presence of an ERROR child counts as a failure, whatever its text. The
                ' working copy has already been replaced by that response, so the next detail
                ' builds on it. A failed detail is given status -1 with journal id "0".
                If Not xRtaRegProy.DocumentElement.SelectSingleNode("ERROR") Is Nothing Then
                    iError = iError + 1
                    updateStatusProyectoDetalleProceso("PROYVENTADETALLE", "0", detPrst_Act.Ctivo, detPrst_Act.CodCtivo, detPrst_Act.Proyecto, CStr(detPrst_Act.IdPrestamo), -1, "Error realizando actualizacion", "")
                Else
                    nTotalDetallesExecute = nTotalDetallesExecute + 1
                End If

            Catch ex As Exception
                ' A thrown exception counts as an error and updates progress, but unlike the ERROR
                ' path it records no status for the detail.
                If Not oProceso Is Nothing Then
                    iProgress += 1
                    iAvance = CInt(iProgress / iTotDetalle * 100)
                    oProceso.Avance = iAvance
                    updateProceso(oProceso)
                End If
                iError = iError + 1
            End Try
        Next 'proyecto

        Dim respuesta As Boolean
        Try
            Dim xDoc As New XmlDocument
            If iError = 0 Then
                ' Success needs both zero errors and an executed count equal to the detail count;
                ' for example, 5 details with 5 accepted responses return code 0. On success
                ' oProceso is left as it is, with no 100 and no final state set here.
                respuesta = nTotalDetallesExecute = nTotalDetallesProyecto
                If respuesta = True Then
                    xDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>TODO EL DETALLE DEL PROYECTO SE HA EJECUTADO EXITOSAMENTE</DESCRIPCION></RESPUESTA>")
                    Return xDoc
                Else
                    If Not oProceso Is Nothing Then
                        oProceso.Avance = 100
                        oProceso.Estado = "ERROR"
                        updateProceso(oProceso)
                    End If
                    xDoc.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>OCURRIO ALGUN ERROR ACTUALIZANDO EL DETALLE DEL PROYECTO</DESCRIPCION></RESPUESTA>")
                    Return xDoc
                End If
            Else
                If Not oProceso Is Nothing Then
                    oProceso.Avance = 100
                    oProceso.Estado = "ERROR"
                    updateProceso(oProceso)
                End If
                xDoc.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>OCURRIO ALGUN ERROR ACTUALIZANDO EL DETALLE DEL PROYECTO</DESCRIPCION></RESPUESTA>")
                Return xDoc
            End If

        Catch ex As Exception
            ' Any failure while building the reply marks the process as ERROR and returns 10003
            ' with its own description.
            If Not oProceso Is Nothing Then
                oProceso.Avance = 100
                oProceso.Estado = "ERROR"
                updateProceso(oProceso)
            End If
            Dim xDocEx As New XmlDocument
            xDocEx.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
            Return xDocEx
        End Try

    End Function

    ''' <summary>
    ''' Each case casts the object returned by serializarProyecto to its own subtype and also passes
    ''' on the original string. "REINTEGRO" and unknown ids return Nothing, and "REVENTA" is called
    ''' without the progress object.
    ''' </summary>
    Public Function procesarProyecto(ByVal isProyecto As String, ByVal isIdProceso As String, Optional ByVal oProceso As PrisaDex.ProcesosEA = Nothing) As XmlDocument
        Dim oProyecto As PrisaDex.Proyecto
        oProyecto = Me.serializarProyecto(isProyecto, isIdProceso)
        Select Case isIdProceso
            Case "VENTA"
                Dim oPyVenta As PrisaDex.ProyVentas
                oPyVenta = CType(oProyecto, PrisaDex.ProyVentas)
                Return procesarVentaV3(oPyVenta, isProyecto, oProceso)
            Case "COMPRA"
                Dim oPyCompra As PrisaDex.ProyCompra
                oPyCompra = CType(oProyecto, PrisaDex.ProyCompra)
                Return procesarCompraV3(oPyCompra, isProyecto, oProceso)
            Case "CAUSAR"
                Dim oPyCausar As PrisaDex.ProyCausar
                oPyCausar = CType(oProyecto, PrisaDex.ProyCausar)
                Return procesarCausar(oPyCausar, isProyecto, oProceso)
            Case "CUSTODIO"
                Dim oPyCustodio As PrisaDex.ProyCustodio
                oPyCustodio = CType(oProyecto, PrisaDex.ProyCustodio)
                Return procesarCustodio(oPyCustodio, isProyecto, oProceso)
            Case "PAGO"
                Dim oProyPago As PrisaDex.ProyPagos
                oProyPago = CType(oProyecto, PrisaDex.ProyPagos)
                Return procesarProyectoPagoCliente(oProyPago, isProyecto, oProceso)
            Case "REINTEGRO"

            Case "REVENTA"
                Dim oProyVenta As PrisaDex.ProyVentas
                oProyVenta = CType(oProyecto, PrisaDex.ProyVentas)
                Return procesarReVenta(oProyVenta, isProyecto)
            Case "PAGOF"
                Dim oProyPagosFondeado As PrisaDex.ProyPagosF
                oProyPagosFondeado = CType(oProyecto, PrisaDex.ProyPagosF)
                Return procesarPPagoFondeadorV2(oProyPagosFondeado, isProyecto, oProceso)
            Case Else

        End Select

    End Function

    ''' <summary>
    ''' Procesa el detalle de un proyecto de pago a fondeador
    ''' </summary>
    ''' <param name="iOProyecto">Proyecto</param>
    ''' <param name="sProyectoSerializado">Proyecto Serializado</param>
    ''' <param name="oProceso">OProcesos</param>
    ''' <returns>Devuelve un XmlDocument</returns>
    Public Function procesarPPagoFondeadorV2(ByVal iOProyecto As PrisaDex.ProyPagosF, ByVal sProyectoSerializado As String, ByVal oProceso As PrisaDex.ProcesosEA) As XmlDocument
        '========================================================================
        'POS: Crea una transaccion de pago.
        '========================================================================
        Dim oCmd As SqlCommand
        ' Ensures one header journal transaction for the project, then posts each pending detail
        ' as a child transaction in its own database transaction: it creates the journal entry,
        ' then calls Trx_PagoCuotaFondeador with the detail's stored request, and commits or rolls
        ' back from that call's ERROR code. Detail and project states are recorded along the way.
        Dim sServicio As String
        Dim oGSQL As New GSQL(Me.gsConexion)
        Dim xRta As New XmlDocument
        Dim sClase As String = "P"
        Dim sCodCtivo, sCtivo, sIdDiarioTrx As String
        Dim sIdDiario As String = "0"
        Dim sIdTrx As String
        Dim nProgress As Decimal

        Dim oAtrib As XmlNode
        Dim xAtributo As XmlAttribute
        Dim oTrxFondeador As New XmlDocument

        Dim iProgress As Integer = 0
        Dim xRtaPagoN As New XmlDocument
        Dim iRta As Integer = 1
        Dim xDocFondeador As New XmlDocument
        Dim xParamTRXCompraDtl As New XmlDocument
        Dim oParamsProd As New XmlDocument
        Dim iError As Integer = 0

        ' When a process object is given, the user identity on this instance is overwritten with
        ' the one stored on it, and every later call in this run uses it.
        If Not oProceso Is Nothing Then
            TDocUsuarioActual = oProceso.TDoc
            UsuarioActual = oProceso.NDoc
        End If
        Dim oXRtaTRX As New XmlDocument
        'Inicio de la creacion del encabezado

        If iOProyecto.Detalle.Count > 0 Then
            ' sClase stays "P" when there are no details; otherwise every detail transaction is
            ' created with class "H" under the header sIdDiario.
            sClase = "H"
            ' The header is created only while the project has no IdDiario, so a rerun reuses the
            ' stored header and its details attach to it. oCmd is still Nothing at this point.
            If iOProyecto.IdDiario = 0 Then

                xRta = crearTransaccionDiario("5011", iOProyecto.valorTotalIncluidas, iOProyecto.TDocFondeador & "-" & iOProyecto.NDocFondeador, iOProyecto.Nombre, "17", "PPPF", String.Empty, oCmd, "P", "0", "0", "", TDocUsuarioActual, UsuarioActual, "", "", "")

                ' A missing IdDiario here is thrown outside any Try, so it reaches the caller
                ' before any detail runs.
                If xRta.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                    Throw New Exception("Error al crear la transaccion principal de la venta")
                Else
                    sIdDiario = xRta.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                End If
                ' Stores the new header id on the project so that later runs take the else branch.
                updateStatusProyectoProceso("PROYPAGOF", sIdDiario, iOProyecto.Ctivo, iOProyecto.CodCtivo, iOProyecto.Proyecto)
            Else
                sIdDiario = CStr(iOProyecto.IdDiario)
            End If
            ' The project is marked "PROC" under its header id. With no details, no header exists
            ' and sIdDiario stays "0" for the final state change.
            cambiarEstadoProyectos("PROYPAGOF", sIdDiario, "PROC")
        End If

        Dim nTotalDetallesProyecto As Decimal = CDec(iOProyecto.Detalle.Count)
        Dim nTotalDetallesExecute As Integer = 0
        Dim nTotalDetallesProyecto_Int As Integer = iOProyecto.Detalle.Count


        For Each detPrst As PrisaDex.ProyPagosFDetalle In iOProyecto.Detalle
            Try
                'Muestra el avance del proceso en la pantalla
                If Not oProceso Is Nothing Then
                    iProgress = iProgress + 1
                    ' Progress moves before the percentage is taken, so 4 details report 25, 50,
                    ' 75 and 100.
                    nProgress = (iProgress / nTotalDetallesProyecto) * 100
                    oProceso.Avance = Convert.ToInt32(nProgress)
                    updateProceso(oProceso)
                End If

                ' Only Pendiente, NoOk_Ejecucion and Reintento details are posted; any other
                ' status, such as Ok_Ejecucion, counts as executed without posting, so a rerun
                ' finishes only the details still pending.
                If (detPrst.StatusDetalle = enumStatusDetalle.Pendiente) Or _
                    (detPrst.StatusDetalle = enumStatusDetalle.NoOk_Ejecucion) Or _
                    (detPrst.StatusDetalle = enumStatusDetalle.Reintento) Then
                    ' Each detail opens its own transaction. If it cannot be opened, the method
                    ' returns Nothing at once, leaving the project in "PROC" and the progress
                    ' object unchanged.
                    oCmd = oGSQL.crearTransaccion(iRta, sServicio)
                    If oCmd Is Nothing Then
                        oGSQL.closeConnection()
                        Return Nothing
                    End If

                    ' Reset so that only the ERROR code of the fund transaction decides commit or
                    ' rollback.
                    iRta = 1
                    Dim oDatosPrst As PRSTSM
                    ' Loads the loan by its id; its Producto selects the fund configuration, not
                    ' the loan itself.
                    oDatosPrst = get_OPrestamoObj(detPrst.IdPrestamo, "")

                    'Obtiene el Documento de la empresa con base al producto, no para el prestamo
                    xDocFondeador = empresa_DProductosxFondo(oDatosPrst.Producto)

                    Dim nCategoria As XmlNode

                    'obtiene la categoria del producto
                    nCategoria = xDocFondeador.SelectSingleNode("/RESPUESTA/row")
                    ' Reads the first row's TrxsPPal, but "//TrxsPPal" searches the whole response
                    ' document and not only that row.
                    oParamsProd.LoadXml(nCategoria.SelectSingleNode("//TrxsPPal").InnerXml)
                    ' The configuration must hold a PAGOFONDEADOR TRX with a non-blank IDTRX,
                    ' otherwise the detail fails with a specific message.
                    If oParamsProd.SelectSingleNode("//TRX[@TRX='PAGOFONDEADOR']") Is Nothing Then Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
                    If oParamsProd.SelectSingleNode("//TRX[@TRX='PAGOFONDEADOR' and @IDTRX]") Is Nothing Then Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")

                    sIdTrx = oParamsProd.SelectSingleNode("//TRX[@TRX='PAGOFONDEADOR']").Attributes.GetNamedItem("IDTRX").Value.Trim
                    If sIdTrx.Trim.Equals(String.Empty) Then Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")


                    ' The child entry carries the detail's ValorAPagar, the loan's trimmed
                    ' TDoc-NDoc as reference and the loan id. Passing oCmd, sClase and sIdDiario
                    ' places it inside this detail's transaction and under the header.
                    xRta = crearTransaccionDiario(sIdTrx, Convert.ToDouble(detPrst.ValorAPagar), oDatosPrst.TDoc.Trim & "-" & oDatosPrst.NDoc.Trim, "PAGO FONDEADOR " & oDatosPrst.Descripcion, oDatosPrst.IdPrestamo, String.Empty, String.Empty, oCmd, sClase, sIdDiario, "0", "", "", "", "", "", "")
                    ' The entry is accepted only when ERROR is "0" and IdDiario, CodCtivo and
                    ' Ctivo are all present.
                    If xRta.SelectSingleNode("//ERROR").InnerText <> "0" Then Throw New Exception("Error creando transaccion en el diario")

                    If xRta.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then Throw New Exception("Error al crear la transaccion")
                    If xRta.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then Throw New Exception("Error al crear la transaccion")
                    If xRta.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then Throw New Exception("Error al crear la transaccion")
                    sIdDiarioTrx = xRta.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                    sCodCtivo = xRta.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
                    sCtivo = xRta.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText

                    ' The detail's stored XmlTrx is the request; it gains an ATRIBUTO with ID
                    ' IDDIARIO holding the child entry id and one with ID CPGO holding "17".
                    oTrxFondeador.LoadXml(detPrst.XmlTrx)

                    oAtrib = oTrxFondeador.CreateElement("ATRIBUTO")
                    oAtrib.InnerText = sIdDiarioTrx
                    xAtributo = oTrxFondeador.CreateAttribute("ID")
                    xAtributo.Value = "IDDIARIO"
                    oAtrib.Attributes.Append(xAtributo)
                    oTrxFondeador.DocumentElement.AppendChild(oAtrib)

                    oAtrib = oTrxFondeador.CreateElement("ATRIBUTO")
                    oAtrib.InnerText = "17"
                    xAtributo = oTrxFondeador.CreateAttribute("ID")
                    xAtributo.Value = "CPGO"
                    oAtrib.Attributes.Append(xAtributo)
                    oTrxFondeador.DocumentElement.AppendChild(oAtrib)

                    ' Pagos is inserted by text replacement, so the stored request must end with
                    ' "</PARAMETROS>". Valor uses the default string conversion of ValorAPagar, so
                    ' 1500.5 is written with the current culture's decimal separator.
                    oTrxFondeador.LoadXml(oTrxFondeador.OuterXml.Replace("</PARAMETROS>", "<Pagos><Pago Cuenta='21' Valor='" & detPrst.ValorAPagar & "' Memo=''/></Pagos></PARAMETROS>"))

                    oXRtaTRX = Trx_PagoCuotaFondeador(oTrxFondeador.DocumentElement, Nothing)

                    ' The ERROR text goes through CDec before Int32, so "0" and "0.00" both count
                    ' as success.
                    iRta = Convert.ToInt32(CDec(oXRtaTRX.SelectSingleNode("RESPUESTA/ERROR").InnerText))


                    ' On success the transaction is committed and closed before the detail is
                    ' marked Ok_Ejecucion with the child entry id; on failure it is rolled back
                    ' and the detail is marked NoOk_Ejecucion with id "0".
                    If iRta = 0 Then
                        nTotalDetallesExecute += 1
                        If Not oCmd.Transaction Is Nothing Then
                            oCmd.Transaction.Commit()
                        End If
                        If oCmd.Connection.State = ConnectionState.Open Then
                            oCmd.Connection.Close()
                        End If
                        updateStatusProyectoDetalleProceso("PROYPAGOFDETALLE", sIdDiarioTrx, detPrst.Ctivo, detPrst.CodCtivo, detPrst.ProyectoPF, CStr(detPrst.IdPrestamo), enumStatusDetalle.Ok_Ejecucion, "OK - PROCESO", "")
                    Else
                        iError += 1
                        If Not oCmd.Transaction Is Nothing Then
                            oCmd.Transaction.Rollback()
                        End If
                        If oCmd.Connection.State = ConnectionState.Open Then
                            oCmd.Connection.Close()
                        End If
                        updateStatusProyectoDetalleProceso("PROYPAGOFDETALLE", "0", detPrst.Ctivo, detPrst.CodCtivo, detPrst.ProyectoPF, CStr(detPrst.IdPrestamo), enumStatusDetalle.NoOk_Ejecucion, "Error realizando pago", "")
                    End If
                Else
                    nTotalDetallesExecute = nTotalDetallesExecute + 1
                End If
            Catch ex As Exception
                'Muestra el avance del proceso en la pantalla
                If Not oProceso Is Nothing Then
                    ' Any exception, including a missing configuration, rolls back this detail's
                    ' transaction and marks the detail NoOk_Ejecucion, and the loop moves on to
                    ' the next detail.
                    iProgress = iProgress + 1
                    nProgress = (iProgress / nTotalDetallesProyecto) * 100
                    oProceso.Avance = Convert.ToInt32(nProgress)
                    updateProceso(oProceso)
                End If

                iError += 1
                If Not oCmd.Transaction Is Nothing Then
                    oCmd.Transaction.Rollback()
                End If
                If oCmd.Connection.State = ConnectionState.Open Then
                    oCmd.Connection.Close()
                End If
                updateStatusProyectoDetalleProceso("PROYPAGOFDETALLE", "0", detPrst.Ctivo, detPrst.CodCtivo, detPrst.ProyectoPF, CStr(detPrst.IdPrestamo), enumStatusDetalle.NoOk_Ejecucion, "Error procesando detalle pago", "")

            End Try

        Next

        Dim respuesta As Boolean
        Try
            Dim xDoc As New XmlDocument
            If iError = 0 Then
                ' As in the sale update, success needs zero errors and every detail counted,
                ' whether it was posted now or skipped as already done.
                respuesta = nTotalDetallesExecute = nTotalDetallesProyecto_Int
                If respuesta = True Then
                    'Cambia el estado del proyecto si todo el detalle ha concluido de forma satisfactoria
                    cambiarEstadoProyectos("PROYPAGOF", sIdDiario, "OKPRO")
                    If Not oProceso Is Nothing Then
                        Dim xDocVal As New XmlDocument
                        Dim sBase As String
                        oProceso.Avance = 100
                        ' The "pathBase" setting must exist; without it ToString throws and the
                        ' catch below returns 10003 even though the project is already OKPRO.
                        sBase = ConfigurationManager.AppSettings("pathBase").ToString()
                        ' The validation procedure gets the project id and TIPO1 4 and writes to a
                        ' timestamped path under Docs/PlantillaDC; the process then records that
                        ' path with ".csv" and ends as TERMINADO.
                        xDocVal.LoadXml("<DATOS><PROYECTO>" & iOProyecto.Proyecto & "</PROYECTO>" &
                                        "<TIPO1>4</TIPO1></DATOS>")

                        Dim sPathOut As String = sBase & "/Docs/PlantillaDC/MigracionPagoF_" & Format(Now, "yyyyMMddHHmmsss")

                        ejecutarStoredGen("SP_GETVALIDACIONPROYECTO", xDocVal, sPathOut, oProceso, 0)
                        oProceso.Archivo = sPathOut & ".csv"
                        oProceso.Estado = "TERMINADO"
                        updateProceso(oProceso)
                    End If

                    xDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>TODO EL DETALLE DEL PROYECTO SE HA EJECUTADO EXITOSAMENTE</DESCRIPCION></RESPUESTA>")
                    Return xDoc
                Else
                    If Not oProceso Is Nothing Then
                        oProceso.Avance = 100
                        oProceso.Estado = "ERROR"
                        updateProceso(oProceso)
                    End If
                    ' Either failure path marks the project "ERPRO" under its header id, so it can
                    ' be processed again.
                    cambiarEstadoProyectos("PROYPAGOF", sIdDiario, "ERPRO")
                    xDoc.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>OCURRIO ALGUN ERROR PROCESANDO EL DETALLE DEL PROYECTO</DESCRIPCION></RESPUESTA>")
                    Return xDoc
                End If
            Else
                If Not oProceso Is Nothing Then
                    oProceso.Avance = 100
                    oProceso.Estado = "ERROR"
                    updateProceso(oProceso)
                End If
                cambiarEstadoProyectos("PROYPAGOF", sIdDiario, "ERPRO")
                xDoc.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>OCURRIO ALGUN ERROR PROCESANDO EL DETALLE DEL PROYECTO</DESCRIPCION></RESPUESTA>")
                Return xDoc
            End If
        Catch ex As Exception
            ' An exception here marks only the process object as ERROR; the project state is left
            ' as it was.
            If Not oProceso Is Nothing Then
                oProceso.Avance = 100
                oProceso.Estado = "ERROR"
                updateProceso(oProceso)
            End If
            Dim xDocEx As New XmlDocument
            xDocEx.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
            Return xDocEx
        End Try
    End Function

End Class
