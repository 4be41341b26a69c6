' Registers adjustment, accrual, payment and custody project details for a loan, and runs the
' custody process. Each registrar* method builds one detail from the loan's fields and the
' caller's data, appends it to the project, hands it to FRNKatios for registration, and returns
' the project serialized as an XmlDocument. Custody runs from procesarCustodioPRSTMSV2 to
' CRIngresoCustodio, then to Custodiar (accounting rows and procesar), then to add_Custodio (a
' stored procedure), all on one SqlCommand held in goPRSTMSCmd. Refusals and failures come back as
' RESPUESTA documents holding ERROR and DESCRIPCION, not as exceptions.
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports PrisaDex
Imports Entidades = PrisaDex

Partial Public Class PRSTSM

    ' The FRNKatios that loaded this loan (FRNKatios.RegistrarDetalleProyecto.vb sets it), so the
    ' project registrations below run on that instance instead of a new one.
    <NonSerialized()> Private goFrnKatios As FRNKatios
    ''' <summary>
    ''' registrarCambioAjuste and registrarCambioPago look this instance up on every call.
    ''' registrarCambioCausar, the custody methods and the delete methods build a new FRNKatios from
    ''' gsIdKatios instead.
    ''' </summary>
    Public Sub setFrnKatios(ByVal ioFrnKatios As FRNKatios)
        goFrnKatios = ioFrnKatios
    End Sub
    ''' <summary>
    ''' The field is NonSerialized, so a PRSTSM restored by a serialization formatter gives Nothing
    ''' here, and callers fall back to a new FRNKatios built from gsIdKatios.
    ''' </summary>
    Public Function getFrnKatios() As FRNKatios
        Return goFrnKatios
    End Function


    ''' <summary>
    ''' Acts only when the loan's state is not CREADO; otherwise it returns crearError and registers
    ''' nothing. On success it appends one adjustment detail and registers it through
    ''' registrarCambioAjuste, passing the caller's command so the write can join that transaction.
    ''' It then returns the whole project, including the detail as returned by registration.
    ''' </summary>
    Public Function registrarProYAjuste(ByRef ioProyecto As Entidades.ProyAjustes, _
                                  ByVal loListaCuentas As ListaCuentas, _
                                  ByVal xNodeProducto As Xml.XmlNode, _
                                  ByVal isCuentaDestino As String, _
                                  ByVal sParametros As String, _
                                  ByVal sConexion As String, _
                                  Optional ByVal oCmdEjecutar As SqlCommand = Nothing) As Xml.XmlDocument


        ' The state is trimmed and upper-cased before the compare, so " creado " is also refused.
        ' Any other value, such as ACTIVO, goes on to registration.
        If Not gsIdEstado.ToUpper.Trim = "CREADO" Then
            Dim loFrnKatios As FRNKatios
            If Me.getFrnKatios() Is Nothing Then
                loFrnKatios = New FRNKatios(gsIdKatios)
            Else
                loFrnKatios = Me.getFrnKatios()
            End If

            Dim xDocProyCto As New Xml.XmlDocument
            Dim xDocCuenta As New Xml.XmlDocument
            Dim loListaDP As New List(Of Entidades.DPTitulos)
            Dim loProyectoPagoDetalle As New Entidades.ProyAjustesDetalle
            Dim lWTrx As Integer = 1

            Dim idTotal As Decimal = 0

            Dim xContabilidad As New Xml.XmlDocument

            Dim xParam As New Xml.XmlDocument
            Dim sIdDiario As String
            Dim oGlobales As Globales = Globales.GetInstance()


            Try
                ' IDDIARIO has three outcomes. If the node exists, sIdDiario is its trimmed text:
                ' "<PARAMETROS><IDDIARIO> 7 </IDDIARIO></PARAMETROS>" gives "7". If the node is
                ' absent, sIdDiario stays Nothing. If sParametros is not valid XML, sIdDiario is
                ' String.Empty.
                xParam.LoadXml(sParametros)
                If Not xParam.SelectSingleNode("PARAMETROS/IDDIARIO") Is Nothing Then
                    sIdDiario = xParam.SelectSingleNode("PARAMETROS/IDDIARIO").InnerText.Trim
                End If
            Catch ex As Exception
                sIdDiario = String.Empty

            End Try

            loProyectoPagoDetalle.IdPrestamo = Me.IdPrestamo
            loProyectoPagoDetalle.Ctivo = ioProyecto.Ctivo
            loProyectoPagoDetalle.CodCtivo = ioProyecto.CodCtivo
            loProyectoPagoDetalle.Proyecto = ioProyecto.Proyecto
            ' The memo uses the loan's own Ctivo (Me.Ctivo), not the project's. A loan with Ctivo
            ' "123" gets the memo "AJUSTE 123".
            loProyectoPagoDetalle.Memo = "AJUSTE " & Ctivo
            loProyectoPagoDetalle.IdDiarioTRX = sIdDiario
            ioProyecto.Detalle.Add(loProyectoPagoDetalle)
            If Not ioProyecto Is Nothing Then
                ' iPos is left at its default, so the entry that gets registered and replaced is
                ' Detalle(0). That is the new detail when Detalle was empty on entry.
                Me.registrarCambioAjuste(ioProyecto, , oCmdEjecutar)
            End If

            Dim xDoc As New Xml.XmlDocument
            ' XmlSerializer writes into the memory stream and leaves its position at the end. The
            ' Seek back to 0 is needed because XmlDocument.Load reads from the current position
            ' and would otherwise find no root element. The other registrar and delete methods use
            ' the same pattern.
            Dim serializer As New Xml.Serialization.XmlSerializer(GetType(Entidades.ProyAjustes))
            Using stream As New IO.MemoryStream()
                serializer.Serialize(stream, ioProyecto)
                stream.Flush()
                stream.Seek(0, IO.SeekOrigin.Begin)
                xDoc.Load(stream)
            End Using

            Return xDoc
        Else
            Return Me.crearError
        End If


    End Function


    ''' <summary>
    ''' Unlike the adjustment and payment methods, this one has no CREADO check. It builds an
    ''' accrual detail from one installment node. oCmdEjecutar is accepted but not passed to
    ''' registrarCambioCausar.
    ''' </summary>
    Public Function registrarProYCausar(ByRef ioProyecto As Entidades.ProyCausar, _
                                 ByVal xNodeCuota As Xml.XmlNode, _
                                 ByVal sConexion As String, _
                                 Optional ByVal oCmdEjecutar As SqlCommand = Nothing) As Xml.XmlDocument


        Dim loFrnKatios As FRNKatios
        If Me.getFrnKatios() Is Nothing Then
            loFrnKatios = New FRNKatios(gsIdKatios)
        Else
            loFrnKatios = Me.getFrnKatios()
        End If

        Dim loProyectoCausarDetalle As New Entidades.ProyCausarDetalle
        Dim oGlobales As Globales = Globales.GetInstance()

        loProyectoCausarDetalle.Proyecto = ioProyecto.Proyecto
        loProyectoCausarDetalle.IdPrestamo = IdPrestamo
        ' The values come from the node's CuotaCorriente, Capital, Interes and NoCuota attributes.
        ' If any of them is missing, GetNamedItem returns Nothing and the .Value access throws a
        ' NullReferenceException, which this method does not catch. NoCuota goes through CInt, so
        ' "3" becomes 3.
        loProyectoCausarDetalle.ValorCuota = xNodeCuota.Attributes.GetNamedItem("CuotaCorriente").Value
        loProyectoCausarDetalle.ValorCapital = xNodeCuota.Attributes.GetNamedItem("Capital").Value
        loProyectoCausarDetalle.ValorInteres = xNodeCuota.Attributes.GetNamedItem("Interes").Value
        loProyectoCausarDetalle.NoCuota = CInt(xNodeCuota.Attributes.GetNamedItem("NoCuota").Value)
        ' Wrapping the node's outer markup M as <RESPUESTA>M</RESPUESTA> stores the installment as
        ' a single-root XML document.
        loProyectoCausarDetalle.XmlCuota = "<RESPUESTA>" & xNodeCuota.OuterXml & "</RESPUESTA>"
        ioProyecto.Detalle.Add(loProyectoCausarDetalle)
        If Not ioProyecto Is Nothing Then
            ' Registration here goes through registrarCambioCausar, which first registers the
            ' project header and then the detail.
            Me.registrarCambioCausar(ioProyecto)
        End If

        Dim xDoc As New Xml.XmlDocument
        Dim serializer As New Xml.Serialization.XmlSerializer(GetType(Entidades.ProyCausar))
        Using stream As New IO.MemoryStream()
            serializer.Serialize(stream, ioProyecto)
            stream.Flush()
            stream.Seek(0, IO.SeekOrigin.Begin)
            xDoc.Load(stream)
        End Using

        Return xDoc

    End Function

    ''' <summary>
    ''' Uses the same CREADO gate as registrarProYAjuste. It reads VALOR, FECHA, APLICAMORA and
    ''' REFERENCIA from a RESPUESTA document and falls back on defaults when they are missing. It
    ''' then registers one payment detail through registrarCambioPago on the caller's command.
    ''' </summary>
    Public Function registrarProYPago(ByRef ioProyecto As Entidades.ProyPagos, _
                                  ByVal loListaCuentas As ListaCuentas, _
                                  ByVal xNodeProducto As Xml.XmlNode, _
                                  ByVal isCuentaDestino As String, _
                                  ByVal sParametros As String, _
                                  ByVal sConexion As String, _
                                  Optional ByVal oCmdEjecutar As SqlCommand = Nothing) As Xml.XmlDocument


        If Not gsIdEstado.ToUpper.Trim = "CREADO" Then
            Dim loFrnKatios As FRNKatios
            If Me.getFrnKatios() Is Nothing Then
                loFrnKatios = New FRNKatios(gsIdKatios)
            Else
                loFrnKatios = Me.getFrnKatios()
            End If

            Dim xDocProyCto As New Xml.XmlDocument
            Dim xDocCuenta As New Xml.XmlDocument
            Dim loListaDP As New List(Of Entidades.DPTitulos)
            Dim loProyectoPagoDetalle As New Entidades.ProYPagoDetalle
            Dim lWTrx As Integer = 1

            Dim xContabilidad As New Xml.XmlDocument

            Dim xParam As New Xml.XmlDocument
            Dim sIdDiario As String
            Dim oGlobales As Globales = Globales.GetInstance()

            Dim aplicaMora As String
            Dim fechaPago As Date
            Dim valorPago As Double
            Dim referencia As String
            Dim bParamsCargados As Boolean = False

            ' Each field falls back on its own. A missing VALOR uses gdValorCuotaTotal, a missing
            ' FECHA uses the project's FProceso, a missing APLICAMORA uses "TRUE", and a missing
            ' REFERENCIA uses "". For example, "<RESPUESTA><VALOR>150000</VALOR></RESPUESTA>" pays
            ' 150000 on FProceso with mora applied and an empty reference.
            Try
                xParam.LoadXml(sParametros)
                ' This flag is set only after LoadXml succeeds. It lets the catch below tell a
                ' malformed document (use the defaults) apart from a field that fails conversion
                ' (rethrow).
                bParamsCargados = True

                If Not xParam.SelectSingleNode("/RESPUESTA/VALOR") Is Nothing Then
                    ' CDbl and CDate parse using the current culture, so the decimal separator and
                    ' the date order in VALOR and FECHA must match the server's culture settings.
                    valorPago = CDbl(xParam.SelectSingleNode("/RESPUESTA/VALOR").InnerText)
                Else
                    valorPago = gdValorCuotaTotal
                End If
                If Not xParam.SelectSingleNode("/RESPUESTA/FECHA") Is Nothing Then
                    fechaPago = CDate(xParam.SelectSingleNode("/RESPUESTA/FECHA").InnerText)
                Else
                    fechaPago = ioProyecto.FProceso
                End If

                If Not xParam.SelectSingleNode("/RESPUESTA/APLICAMORA") Is Nothing Then
                    aplicaMora = xParam.SelectSingleNode("/RESPUESTA/APLICAMORA").InnerText
                Else
                    aplicaMora = "TRUE"
                End If

                If Not xParam.SelectSingleNode("/RESPUESTA/REFERENCIA") Is Nothing Then
                    referencia = xParam.SelectSingleNode("/RESPUESTA/REFERENCIA").InnerText
                Else
                    referencia = ""
                End If

            Catch ex As Exception
                ' When sParametros is not valid XML, referencia is left as Nothing rather than "".
                ' A field that cannot be converted is raised to the caller.
                If bParamsCargados Then Throw
                valorPago = gdValorCuotaTotal
                fechaPago = ioProyecto.FProceso
                aplicaMora = "TRUE"

            End Try
            Dim idTotPago As Decimal = 0

            loProyectoPagoDetalle.IdPrestamo = Me.IdPrestamo
            loProyectoPagoDetalle.Ctivo = ioProyecto.Ctivo
            loProyectoPagoDetalle.CodCtivo = ioProyecto.CodCtivo
            loProyectoPagoDetalle.Proyecto = ioProyecto.Proyecto
            ' Valor always holds the installment total, while ValorPago holds the amount actually
            ' paid. With gdValorCuotaTotal 200000 and VALOR 150000, the detail carries Valor
            ' 200000 and ValorPago 150000.
            loProyectoPagoDetalle.Valor = gdValorCuotaTotal
            loProyectoPagoDetalle.CantidadTitulos = 0
            loProyectoPagoDetalle.XMLTrx = String.Empty
            loProyectoPagoDetalle.FPago = fechaPago
            loProyectoPagoDetalle.ValorPago = valorPago
            loProyectoPagoDetalle.Memo = "PAGO " & Ctivo
            loProyectoPagoDetalle.AplicaMora = aplicaMora
            loProyectoPagoDetalle.Referencia = referencia
            ioProyecto.Detalle.Add(loProyectoPagoDetalle)
            If Not ioProyecto Is Nothing Then
                ' As in the adjustment flow, the default position 0 is registered, using the
                ' caller's command.
                Me.registrarCambioPago(ioProyecto, , oCmdEjecutar)
            End If

            Dim xDoc As New Xml.XmlDocument
            Dim serializer As New Xml.Serialization.XmlSerializer(GetType(Entidades.ProyPagos))
            Using stream As New IO.MemoryStream()
                serializer.Serialize(stream, ioProyecto)
                stream.Flush()
                stream.Seek(0, IO.SeekOrigin.Begin)
                xDoc.Load(stream)
            End Using

            Return xDoc
        Else
            Return Me.crearError
        End If


    End Function


    ''' <summary>
    ''' Builds the fixed -512 refusal used by the adjustment and payment methods when the loan is
    ''' still CREADO. Descripcion is passed through SecurityElement.Escape so that characters like
    ''' &amp; or &lt; cannot break LoadXml; "A&amp;B" is embedded as "A&amp;amp;B".
    ''' </summary>
    Public Function crearError() As Xml.XmlDocument
        Dim xDoc As New Xml.XmlDocument
        Dim xerror As String = ""
        Dim imensajeError As String = "Se ha excluido el pago del credito: " & System.Security.SecurityElement.Escape(Me.Descripcion) & ", no ha sido desembolsado, por favor verifique "
        Dim iError As Integer = -512
        'queda devuelto el error
        xerror = "<RESPUESTA><ERROR>" & iError & "</ERROR><DESCRIPCION>" & imensajeError & "</DESCRIPCION></RESPUESTA>"

        xDoc.LoadXml(xerror)

        Return xDoc
    End Function

    ''' <summary>
    ''' Sends Detalle(iPos) to the V3 adjustment registration with that FRNKatios instance's current
    ''' user and document type and the optional command. The detail that comes back replaces the
    ''' entry at iPos, so the caller's project shows whatever registration assigned.
    ''' </summary>
    Public Sub registrarCambioAjuste(ByVal ioProyPago As Entidades.ProyAjustes, _
                                Optional ByVal iPos As Integer = 0, _
                                Optional ByVal oCmdEjecutar As SqlCommand = Nothing)
        Dim loFRNKatios As FRNKatios
        If Me.getFrnKatios() Is Nothing Then
            loFRNKatios = New FRNKatios(gsIdKatios)
        Else
            loFRNKatios = Me.getFrnKatios()
        End If
        ioProyPago.Detalle(iPos) = loFRNKatios.registrar_CambioProYAjusteDetalleV3(ioProyPago.Detalle(iPos), loFRNKatios.UsuarioActual, loFRNKatios.TDocUsuarioActual, oCmdEjecutar)

    End Sub

    ''' <summary>
    ''' Always uses a new FRNKatios and never takes a command. The header is registered first. The
    ''' detail at position 0 is registered only when the returned header's Ctivo is not "-1", and
    ''' the result is stored in the returned header's Detalle list.
    ''' </summary>
    Public Sub registrarCambioCausar(ByVal ioProyCausar As Entidades.ProyCausar)
        Dim loFRNKatios As New FRNKatios(gsIdKatios)
        Dim loProyCausar As Entidades.ProyCausar
        loProyCausar = loFRNKatios.registrar_CambioProYCausar(ioProyCausar)
        If loProyCausar.Ctivo <> "-1" Then
            loProyCausar.Detalle(0) = loFRNKatios.registrar_CambioProYCausarDetalle(loProyCausar.Detalle(0))
        End If
    End Sub


    ''' <summary>
    ''' Mirrors registrarCambioAjuste, using the V3 payment-detail registration instead.
    ''' </summary>
    Public Sub registrarCambioPago(ByVal ioProyPago As Entidades.ProyPagos, _
                                       Optional ByVal iPos As Integer = 0, _
                                       Optional ByVal oCmdEjecutar As SqlCommand = Nothing)
        Dim loFRNKatios As FRNKatios
        If Me.getFrnKatios() Is Nothing Then
            loFRNKatios = New FRNKatios(gsIdKatios)
        Else
            loFRNKatios = Me.getFrnKatios()
        End If
        ioProyPago.Detalle(iPos) = loFRNKatios.registrar_CambioProYPagoDetalleV3(ioProyPago.Detalle(iPos), loFRNKatios.UsuarioActual, loFRNKatios.TDocUsuarioActual, oCmdEjecutar)

    End Sub

    ''' <summary>
    ''' Passes the project, the loan id and iID (0 when omitted) to FRNKatios for deletion. It
    ''' returns the project that comes back, serialized to an XmlDocument, although the declared
    ''' return type is Object.
    ''' </summary>
    Public Function eliminarProyPago(ByRef ioProyecto As Entidades.ProyPagos, _
                           ByVal sConexion As String, _
                            Optional ByVal iID As Integer = 0) As Object


        Dim loFRNKatios As New FRNKatios(gsIdKatios)

        Dim xDoc As New Xml.XmlDocument
        Dim xDocCuento As New Xml.XmlDocument
        Dim loListaDP As New List(Of Entidades.DPTitulos)
        Dim loProyectoCustodioDetalle As New Entidades.ProYCustodioDetalle

        Dim loProyectoPago As Entidades.ProyPagos


        loProyectoPago = loFRNKatios.eliminarProYPagoDetalleV3(ioProyecto, Me.IdPrestamo, iID)

        Dim xDocRta As New Xml.XmlDocument
        Dim serializer As New Xml.Serialization.XmlSerializer(GetType(Entidades.ProyPagos))
        Using stream As New IO.MemoryStream()
            serializer.Serialize(stream, loProyectoPago)
            stream.Flush()
            stream.Seek(0, IO.SeekOrigin.Begin)
            xDocRta.Load(stream)
        End Using

        Return xDocRta
    End Function

#Region "Proceso de Custodio(Inicio)"

    ''' <summary>
    ''' Entry point of the custody process. It records the caller's command, sets IdDiario, builds
    ''' an account description and an empty accounting document, and delegates to CRIngresoCustodio.
    ''' It returns that method's reply and hands back the accounting document through
    ''' ixContabilidad.
    ''' </summary>
    Public Function procesarCustodioPRSTMSV2(ByVal ioProyectoCustodioDetalle As Entidades.ProYCustodioDetalle,
                                               ByVal ioProyCustodio As Entidades.ProyCustodio,
                                               ByVal gsConexion As String,
                                               ByVal gsUsuarioActual As String, _
                                               ByVal gsIPOrigen As String,
                                               ByVal iidDiario As String,
                                               ByVal oCmdEjecutar As SqlCommand,
                                               ByRef ixContabilidad As Xml.XmlDocument) As Xml.XmlDocument

        Try
            ' Storing the caller's command in goPRSTMSCmd marks the transaction as caller-owned,
            ' so CRIngresoCustodio neither commits nor rolls it back. Passing Nothing clears the
            ' field, which makes CRIngresoCustodio open and finish its own transaction.
            Me.goPRSTMSCmd = oCmdEjecutar

            ' IdDiario is later sent by add_Custodio as @IdDiario. A non-numeric iidDiario makes
            ' CLng throw, and the catch below answers with code 10003.
            Me.IdDiario = CLng(iidDiario)
            Dim loFRNKatios As New FRNKatios(gsIdKatios)
            Dim opListasCuentas As New ListaCuentas(gsConexion, gsIdKatios)
            Dim xContabilidad As New Xml.XmlDocument
            Dim oCuenta As New Entidades.Cuenta

            Dim xDocCuento As New Xml.XmlDocument


            oCuenta.IdCuenta = String.Empty
            oCuenta.Categoria = "949505"
            ' The name starts with V and a timestamp in yyyy/MM/dd hhmmss form followed by the
            ' loan name. hh is the 12-hour clock, so morning and evening runs at the same clock
            ' time produce the same digits.
            oCuenta.Nombre = "V" & Date.Now.ToString("yyyy/MM/dd hhmmss") & " " & Me.Nombre
            oCuenta.Numero = Me.IdPrestamo
            oCuenta.Moneda = "COPESO"
            oCuenta.Conversion = String.Empty
            oCuenta.FechaInicial = ioProyCustodio.FIngreso
            oCuenta.Saldoinicial = 0
            oCuenta.Tipo = Me.IdTipoPrestamo
            oCuenta.Tasa = Me.Interes
            oCuenta.IdUsuario = Me.TDoc & "-" & Me.NDoc


            Dim dfecha As Date = ioProyCustodio.FIngreso
            Dim idUsuario As String = TDoc & "-" & NDoc

            Dim sDescustodio As String = "Proceso Custodio No." & ioProyCustodio.Proyecto

            ' These three are never assigned, so Nothing reaches CRIngresoCustodio as isDato1,
            ' isDato2 and isIdTrxPCuota.
            Dim tDocOrigen As String
            Dim nDocOrigen As String
            Dim motor As String

            'XML de contabilidad
            xContabilidad.LoadXml("<RESPUESTA></RESPUESTA>")
            Dim scuentaorigen As String = CStr(0)
            ' CRIngresoCustodio reports its own failures as 10008 reply documents instead of
            ' throwing. Those replies come back as the normal return value, and the 10003 reply
            ' below appears only for exceptions that escape.
            xDocCuento = CRIngresoCustodio(dfecha, _
                                        idUsuario, _
                                        sDescustodio, _
                                        xContabilidad, _
                                        0.0, _
                                        scuentaorigen, _
                                        tDocOrigen, _
                                        nDocOrigen, _
                                        motor, _
                                        oCuenta, _
                                        gsConexion, _
                                        ioProyectoCustodioDetalle, _
                                        ioProyCustodio.FIngreso, _
                                        IDDARIO:=Me.IdDiario, _
                                        oCmdEjecutar:=oCmdEjecutar, _
                                        iIdDiario:=iidDiario,
                                        SEstado:=ioProyectoCustodioDetalle.SubEstado, _
                                        Observacion:=ioProyCustodio.Observacion)
            ' The caller receives the same RESPUESTA document that was passed to CRIngresoCustodio
            ' as ixCategorias.
            ixContabilidad = xContabilidad
            Return xDocCuento
        Catch ex As Exception
            Dim xError As New Xml.XmlDocument
            xError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>Error al procesar la Venta</DESCRIPCION></RESPUESTA>")
            Return xError
        End Try

    End Function

    ''' <summary>
    ''' Runs the custody inside one transaction. It posts the custody accounting through Custodiar,
    ''' updates the loan's in-memory state, and writes the custody header through add_Custodio. It
    ''' commits only when it opened the transaction itself and both steps left the error code at
    ''' zero.
    ''' </summary>
    Public Function CRIngresoCustodio(ByVal idfecha As Date, _
                                    ByVal isBeneficiario As String, _
                                    ByVal isDescripcion As String, _
                                    ByVal ixCategorias As Xml.XmlDocument, _
                                    ByVal idTotal As Double, _
                                    ByVal isCuentaOrigen As String, _
                                    ByVal isDato1 As String, _
                                    ByVal isDato2 As String, _
                                    ByVal isIdTrxPCuota As String, _
                                    ByVal oNCuenta As Entidades.Cuenta, _
                                    ByVal gsConexion As String, _
                                    ByVal ioProyectoCustodioDetalle As Entidades.ProYCustodioDetalle, _
                                    ByVal dfecha As Date, ByVal IDDARIO As Decimal, _
                                    ByVal oCmdEjecutar As SqlCommand, ByVal iIdDiario As String, _
                                    Optional ByVal SEstado As String = "", _
                                    Optional ByVal observacion As String = "") As Xml.XmlDocument

        Dim xReply As New Xml.XmlDocument
        Dim opGSQL As New GSQL(gsConexion)
        Dim loFRNKatios As New FRNKatios(gsIdKatios)
        Dim xDocRtaContable As New Xml.XmlDocument
        Dim xDocCuenta As New Xml.XmlDocument
        Dim olistaCuentas As New ListaCuentas(gsConexion, gsIdKatios)
        Dim sNIdTrxP As String
        Dim sNIdTrxS As String

        Dim CtaCxPEvento As String = ""
        Dim CtaCxPLinea As String = ""

        Dim lidtrxp As Long
        Dim sNDtrxP As String

        Dim xDocProcessCust As New Xml.XmlDocument
        Dim dValorCustPrestamoCapital As Decimal = 0
        Dim dValorCustPrestamoInteres As Decimal = 0

        Dim xDocProcessActPrestamo As New Xml.XmlDocument


        Dim oGlobales As Globales = Globales.GetInstance()

        ' A non-null argument takes over goPRSTMSCmd, so a transaction supplied here also counts
        ' as caller-owned.
        If Not oCmdEjecutar Is Nothing Then
            Me.goPRSTMSCmd = oCmdEjecutar
        End If

        If Me.goPRSTMSCmd Is Nothing Then
            ' Only in this branch does this method own the transaction: crearTransaccion fills
            ' lidtrxp and sNDtrxP through its ByRef arguments. If no command comes back, the
            ' connection is closed and code 10008 is returned before any work is done.
            oCmdEjecutar = opGSQL.crearTransaccion(lidtrxp, sNDtrxP)
            If oCmdEjecutar Is Nothing Then
                opGSQL.closeConnection()
                Return oGlobales.ArmarRtaError("10008", "No fue posible crear la transaccion")
            End If
        Else
            oCmdEjecutar = Me.goPRSTMSCmd
        End If

        isIdTrxPCuota = isDato2

        Try
            CtaCxPEvento = IdPrestamo
            ' lidtrxp serves as the shared error code. Custodiar and add_Custodio both write into
            ' it ByRef, and add_Custodio runs even when Custodiar has already set a nonzero value.
            xDocProcessCust = Custodiar(ioProyectoCustodioDetalle, iIdDiario, oCmdEjecutar, lidtrxp)

            ' These loan fields are changed in memory before the error check, so they stay set
            ' even when the method ends by returning 10008.
            Me.IdEstado = "ACTIVO"
            Me.SubEstado = "Custodio"
            Me.CodCtivoCompra = ioProyectoCustodioDetalle.CodCtivo
            Me.CtivoCompra = ioProyectoCustodioDetalle.Ctivo

            'Regitramos la trx de custodio
            add_Custodio(xDocProcessActPrestamo, oCmdEjecutar, gsConexion, ioProyectoCustodioDetalle, dfecha, lidtrxp, sNDtrxP, SEstado, observacion)


            ' A nonzero code becomes an exception so that the failure goes through the single
            ' rollback path. Commit additionally requires an attached transaction and that
            ' goPRSTMSCmd is Nothing, meaning this method created it. On success the Custodiar
            ' reply is returned.
            If lidtrxp = 0 Then
                'si todo es correcto hacemos el commit
                If Not oCmdEjecutar.Transaction Is Nothing Then
                    If Me.goPRSTMSCmd Is Nothing Then
                        oCmdEjecutar.Transaction.Commit()
                        opGSQL.closeConnection()
                    End If
                End If
                Return xDocProcessCust
            Else
                Throw New Exception("Error Registrando Custodio")
            End If

        Catch ex As Exception
            ' This rollback runs only when this method opened the transaction; a
            ' caller-supplied transaction is left to the caller. The reply then carries code 10008
            ' with the exception text.
            If Me.goPRSTMSCmd Is Nothing Then
                oCmdEjecutar.Transaction.Rollback()
            End If
            opGSQL.closeConnection()
            Return oGlobales.ArmarRtaError("10008", ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Writes the custody header through the ADD_CustodioEncabezado stored procedure on the shared
    ''' command. Errors come back through lError and dError rather than as exceptions, which is how
    ''' CRIngresoCustodio sees them.
    ''' </summary>
    Private Sub add_Custodio(ByVal xDocCuenta As Xml.XmlDocument, ByRef oCmdEjecutar As SqlCommand, ByVal gsConexion As String, ByVal ioProyectoCustodioDetalle As Entidades.ProYCustodioDetalle, ByVal dFecha As Date, _
                             Optional ByRef lError As Long = 0, _
                             Optional ByRef dError As String = "", _
                             Optional ByVal Subestado As String = "", _
                             Optional ByVal Observacion As String = "")

        Dim opGSQL As New GSQL(gsConexion)
        Dim oParam As New SqlParameter
        'El grabado se realiza por medio de procedimientos almacenados
        Dim loFRNKatios As New FRNKatios(gsIdKatios)
        Try
            oCmdEjecutar.CommandType = CommandType.StoredProcedure
            ' The command is reused after Custodiar and procesar, so its parameters are cleared
            ' first. Otherwise, parameters left from earlier calls would be sent along with these.
            oCmdEjecutar.Parameters.Clear()
            'adicion encabezado

            oCmdEjecutar.CommandText = "ADD_CustodioEncabezado"
            oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar) : oParam.Value = gsIdKatios

            oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Int) : oParam.Value = Me.IdPrestamo


            oParam = oCmdEjecutar.Parameters.Add("@ProyectoC", SqlDbType.VarChar) : oParam.Value = ioProyectoCustodioDetalle.Proyecto
            ' IdDiario is the value procesarCustodioPRSTMSV2 set from iidDiario.
            oParam = oCmdEjecutar.Parameters.Add("@IdDiario", SqlDbType.BigInt) : oParam.Value = IdDiario
            oParam = oCmdEjecutar.Parameters.Add("@FInicial", SqlDbType.DateTime) : oParam.Value = dFecha


            oParam = oCmdEjecutar.Parameters.Add("@TDocF", SqlDbType.VarChar) : oParam.Value = TDocFondeador
            oParam = oCmdEjecutar.Parameters.Add("@NDocF", SqlDbType.VarChar) : oParam.Value = NDocFondeador

            ' sql_EjecutaSPQuery reports its outcome through the lError and dError references,
            ' which CRIngresoCustodio receives as lidtrxp and sNDtrxP.
            opGSQL.sql_EjecutaSPQuery(oCmdEjecutar, lError, dError)


        Catch ex As Exception
            ' Any exception while preparing or running the procedure is turned into code 4000 with
            ' the exception text, so the caller's nonzero check still fails the custody.
            lError = 4000
            dError = ex.Message

        End Try
    End Sub


#End Region

#Region "Proceso de Custodio(Fin)"
    ''' <summary>
    ''' Refuses with ERROR -1 when get_getProyectoCustodio returns a non-blank value for this loan.
    ''' Otherwise it appends a custody detail that describes the loan, registers detail 0 through
    ''' registrarCambioCustodio, and returns the project serialized. With no declared return type,
    ''' it returns Object.
    ''' </summary>
    Public Function registrarProYCustodio(ByRef ioProyecto As Entidades.ProyCustodio, _
                                     ByVal loListaCuentas As ListaCuentas, _
                                     ByVal xNodeProducto As Xml.XmlNode, _
                                     ByVal isCuentaDestino As String, _
                                     ByVal sParametros As String, _
                                     ByVal sConexion As String)

        Dim loFRNKatios As New FRNKatios(gsIdKatios)
        Dim xDocProyCto As New Xml.XmlDocument
        Dim xDocV As New Xml.XmlDocument
        Dim loListaDP As New List(Of Entidades.DPTitulos)
        Dim loProyectoCustodioDetalle As New Entidades.ProYCustodioDetalle
        Dim lWTrx As Integer = 1
        Dim xParam As New Xml.XmlDocument
        Dim oGlobales As Globales = Globales.GetInstance()

        'Validamos el prestamo Si tiene una venta u otros
        Dim stituloPrestamoSalida As String
        ' Only a blank or empty result lets the registration go on. Any text at all, even a single
        ' character, triggers the -1 reply naming the loan's Ctivo.
        stituloPrestamoSalida = loFRNKatios.get_getProyectoCustodio(IdPrestamo)
        If Not Trim(stituloPrestamoSalida) = String.Empty Then
            'queda devuelto el error
            xDocV.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>PRESTAMO SIN SALIDA " & Me.Ctivo & "</DESCRIPCION></RESPUESTA>")
            Return xDocV
        End If

        Dim valorCapital As Decimal = 0

        loProyectoCustodioDetalle.CantidadTitulos = "0"
        loProyectoCustodioDetalle.CtivoPrestamo = Me.Ctivo
        loProyectoCustodioDetalle.IdPrestamo = Me.IdPrestamo
        loProyectoCustodioDetalle.NombrePrestamo = Me.Descripcion
        loProyectoCustodioDetalle.ProductoPrestamo = Me.Producto

        loProyectoCustodioDetalle.Ctivo = ioProyecto.Ctivo
        loProyectoCustodioDetalle.CodCtivo = ioProyecto.CodCtivo
        ' The project's Estado is stored as the detail's SubEstado. procesarCustodioPRSTMSV2 later
        ' passes it on as SEstado.
        loProyectoCustodioDetalle.SubEstado = ioProyecto.Estado
        loProyectoCustodioDetalle.Proyecto = ioProyecto.Proyecto

        ioProyecto.Detalle.Add(loProyectoCustodioDetalle)
        If Not ioProyecto Is Nothing Then
            Me.registrarCambioCustodio(ioProyecto)
        End If

        Dim xDoc As New Xml.XmlDocument
        Dim serializer As New Xml.Serialization.XmlSerializer(GetType(Entidades.ProyCustodio))
        Using stream As New IO.MemoryStream()
            serializer.Serialize(stream, ioProyecto)
            stream.Flush()
            stream.Seek(0, IO.SeekOrigin.Begin)
            xDoc.Load(stream)
        End Using

        Return xDoc

    End Function


    ''' <summary>
    ''' Asks FRNKatios to delete custody details for this loan and returns the resulting project
    ''' serialized to an XmlDocument.
    ''' </summary>
    Public Function eliminarProyCustodio(ByRef ioProyecto As Entidades.ProyCustodio, _
                           ByVal sConexion As String) As Object


        Dim loFRNKatios As New FRNKatios(gsIdKatios)

        Dim xDoc As New Xml.XmlDocument
        Dim xDocCuento As New Xml.XmlDocument
        Dim loListaDP As New List(Of Entidades.DPTitulos)
        Dim loProyectoCustodioDetalle As New Entidades.ProYCustodioDetalle

        Dim loProyectoCustodio As Entidades.ProyCustodio


        loProyectoCustodio = loFRNKatios.eliminarProYCustodioDetalleV3(ioProyecto, Me.IdPrestamo)


        Dim xDocRta As New Xml.XmlDocument
        Dim serializer As New Xml.Serialization.XmlSerializer(GetType(Entidades.ProyCustodio))
        Using stream As New IO.MemoryStream()
            serializer.Serialize(stream, loProyectoCustodio)
            stream.Flush()
            stream.Seek(0, IO.SeekOrigin.Begin)
            xDocRta.Load(stream)
        End Using

        Return xDocRta
    End Function
    ''' <summary>
    ''' Registers only Detalle(0), using a new FRNKatios and its current user and document type. The
    ''' returned detail replaces that entry.
    ''' </summary>
    Public Sub registrarCambioCustodio(ByVal ioProyCustodio As Entidades.ProyCustodio)
        Dim loFRNKatios As New FRNKatios(gsIdKatios)
        ioProyCustodio.Detalle(0) = loFRNKatios.registrar_CambioProYCustodioDetalleV3(ioProyCustodio.Detalle(0), loFRNKatios.UsuarioActual, loFRNKatios.TDocUsuarioActual)
    End Sub

#End Region


    ''' <summary>
    ''' Posts the custody accounting. It obtains a journal and payment id pair from FRNKatios, adds
    ''' a value row and an update row to oDetalle, builds the accounting XML from oDetalle's header,
    ''' and runs procesar on the shared command. The outcome comes back as a RESPUESTA reply, and
    ''' lError is set for the caller.
    ''' </summary>
    Public Function Custodiar(ByVal oproyCustodio As Entidades.ProYCustodioDetalle, _
                                     ByVal lIddiario As String, _
                                     ByVal oCmdEjecutar As SqlCommand, _
                                     ByRef lError As Long) As Xml.XmlDocument
        Dim loadR As New Xml.XmlDocument
        Dim loFRNKatios As New FRNKatios(gsIdKatios)

        Try
            Dim sCuentaPin As String
            Dim idDiario As Long
            Dim iIdFPago As Long

            ' The result is expected in "a-b" form: "12-34" gives idDiario 12 and iIdFPago 34. A
            ' value with no dash, or a non-numeric part, throws, and the catch returns 10006.
            sCuentaPin = loFRNKatios.get_CtivoFondo("5011", oCmdEjecutar, lError)

            'Actualizo Diario con el Numero de Identificacion de la Cuenta
            idDiario = CLng(sCuentaPin.Split("-"c)(0))
            iIdFPago = CLng(sCuentaPin.Split("-"c)(1))

            Me.oDetalle.addEValor(1, "5018", 0, 0, 0, "Custodio Crédito N° " & Me.IdPrestamo, lIddiario, Me.IdPrestamo, iIdFPago, idDiario)
            Me.oDetalle.addValor("Valor Custodio", "Actualizacion", 0, 0, "0", Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")

            Dim sXMLContabilidad As String

            sXMLContabilidad = sXMLContabilidad & "<DIARIO IdDiario=" & Chr(34) & lIddiario & Chr(34) & ">"
            sXMLContabilidad = sXMLContabilidad & "<TIPOTRX MOTOR=" & Chr(39) & "PRESTAMOS" & Chr(39) & ">"
            ' The header is read after the two rows above are added, so the XML reflects them.
            ' sXMLContabilidad starts as Nothing, which VB's & operator treats as an empty string.
            sXMLContabilidad = sXMLContabilidad & Me.oDetalle.getXMLEncabezadoContabilidad.DocumentElement.InnerXml
            sXMLContabilidad = sXMLContabilidad & "</TIPOTRX>"
            sXMLContabilidad = sXMLContabilidad & "</DIARIO>"

            ' procesar reports failure through lError. That value decides which reply is built
            ' below and also reaches CRIngresoCustodio as lidtrxp.
            Me.procesar("5018", lIddiario, oCmdEjecutar, lError, True, False, "", "", Nothing, False)

            If lError = 0 Then
                ' On success the accounting DIARIO/TIPOTRX block is embedded after ERROR 0. On
                ' failure the reply carries 10006 and no accounting.
                loadR.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & sXMLContabilidad & "</RESPUESTA>")
            Else
                loadR.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>Error Actualizando Prestamo Venta</DESCRIPCION></RESPUESTA>")
            End If

        Catch ex As Exception
            ' Setting lError makes sure CRIngresoCustodio sees a nonzero code and rolls back its
            ' own transaction, even though this method returns normally.
            lError = 10006
            loadR.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>" & ex.Message & " </DESCRIPCION></RESPUESTA>")

        End Try

        Return loadR
    End Function


End Class
