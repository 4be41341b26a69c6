' Registers a purchase of the loan's active sale as a detail row of a purchase project, and
' deletes payment-project details. registrarProyCompra resolves the active sale, loads its terms
' into the loan's members and can re-level the amortization inside a database transaction. It then
' values each unpaid installment title, adds up the kept titles and writes the balances into a TRX
' document that getXMLFlujos turns into flows. The detail is appended to the project,
' registrarCambioCompra is called, and the serialized project is returned. Refusals come back as
' error XML. eliminarProYPagoF hands the deletion to FRNLorrinix and serializes what it returns.
Imports PrisaDex
Imports System.IO
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports ElraZo
Imports System.Xml.Schema


Partial Public Class PRSTSM

    ''' <summary>
    ''' Declared without a return type, so it returns Object. That is an XmlDocument on every path
    ''' except one: Nothing comes back when no transaction command can be created. ioProyecto is
    ''' changed in place. A detail is added, and PTasa may be overwritten when TasaActualVenta is
    ''' set.
    ''' </summary>
    Public Function registrarProyCompra(ByRef ioProyecto As ProyCompra, ByVal loListaCuentas As ListaCuentas, ByVal xNodeProducto As Xml.XmlNode, ByVal isCuentaDestino As String, ByVal sParametros As String, ByVal sConexion As String)

        Dim oxml = New Xml.XmlDocument
        ' A single FRNLorrinix instance serves every lookup below, from adjustments to the sale,
        ' its detail, retentions, funder and company configuration.
        Dim oLorrinix As New FRNLorrinix(gsIdLorrinix)
        ''trae los ajustes posteriores a esa fecha
        If oLorrinix.validarAjustesFuturo(Me.IdPrestamo, ioProyecto.FCompra) > 0 Then
            ' This error is built inline with code -1 and the loan's Ctivo. The later refusals go
            ' through ArmarRtaError with codes 10004 or 10003.
            oxml.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>PRESENTA AJUSTES POSTERIORES A ESA FECHA CREDITO N° " & Me.Ctivo & "</DESCRIPCION></RESPUESTA>")
            Return oxml
        End If
        ' The active sale comes from the project's ProyVentaAsoc when it is not blank. Otherwise
        ' it is looked up by IdCuentaOrden, or with an empty account when that is "0". The result
        ' is kept in a member because valorAldia receives it later.
        If ioProyecto.ProyVentaAsoc IsNot Nothing AndAlso Not ioProyecto.ProyVentaAsoc.Trim.Equals(String.Empty) Then
            Me.sProyectoProyectoVentaActivo = ioProyecto.ProyVentaAsoc
        Else
            If Me.IdCuentaOrden <> "0" Then
                Me.sProyectoProyectoVentaActivo = oLorrinix.get_getProyectoVenta(Me.IdCuentaOrden, Me.IdPrestamo)
            Else
                ''************SE IMPLEMENTA ESTE PARA CONSULTAR LA VENTA DE UN CREDITO SIN             
                Me.sProyectoProyectoVentaActivo = oLorrinix.get_getProyectoVenta("", Me.IdPrestamo)
            End If
        End If
        ' A blank lookup result means there is nothing to buy, so the method stops before loading
        ' any sale data.
        If Trim(Me.sProyectoProyectoVentaActivo) = String.Empty Then
            Dim o = Globales.GetInstance()
            Return o.ArmarRtaError("10004", "No tiene venta activa")
        End If
        '''''' Carga de Parametros
        Me.gxVenta = oLorrinix.get_VentaPrestamo(Me.IdPrestamo, Me.sProyectoProyectoVentaActivo)
        ' The status checks and member loads run only when a VXF node exists. Without it, the loan
        ' members keep whatever values they already held.
        If gxVenta.SelectSingleNode("//VXF") IsNot Nothing Then

            ' A sale whose Estado is TERMINADO is refused as not active.
            If gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Estado") IsNot Nothing AndAlso gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Estado").InnerText.ToUpper = "TERMINADO" Then
                Dim o = Globales.GetInstance()
                Return o.ArmarRtaError("10004", "No tiene venta activa")
            End If

            ' The comparison is textual, so any ValorCompra other than exactly "0" refuses the
            ' purchase. For example, "0.00" would be refused.
            If gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("ValorCompra") IsNot Nothing AndAlso gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("ValorCompra").InnerText.ToUpper <> "0" Then
                Dim o = Globales.GetInstance()
                Return o.ArmarRtaError("10004", "No tiene venta activa")
            End If

            If gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalInicial") IsNot Nothing Then
                ' These attribute strings are assigned as they are and converted implicitly to the
                ' member types.
                Me.CapitalInicial = gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalInicial").Value
            End If

            If gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalSolicitado") IsNot Nothing Then
                Me.CapitalSolicitado = gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalSolicitado").Value
            End If

            If gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Plazo") IsNot Nothing Then
                Me.Plazo = CInt(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Plazo").Value)
            End If
            If gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("ValorCuotaCorriente") IsNot Nothing Then
                Me.ValorCuotaCorriente = CDec(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("ValorCuotaCorriente").Value)
            End If

            If gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("OtrosCargos") IsNot Nothing Then
                ' ValorCuotaCorriente must already be loaded for this sum to work. Example: 1000
                ' plus OtrosCargos 10 gives a ValorCuotaTotal of 1010. When OtrosCargos is absent,
                ' ValorCuotaTotal is not set here.
                Me.ValorCuotaTotal = CDec(CDbl(Me.ValorCuotaCorriente) + CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("OtrosCargos").Value))
            End If

            If gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Interes") IsNot Nothing Then
                ' Interes is read as a percentage per installment period. It is divided by 100
                ' wherever it is used as a rate.
                Me.Interes = gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Interes").Value
            End If
        End If
        '' carga venta del pagare para compra dpcf
        Dim ActivoDet As New Xml.XmlDocument
        ' Each VentaDetalle row describes one installment title. Whether the first row carries
        ' @Proyecto decides between building the detail and the 10003 refusal at the end.
        ActivoDet = oLorrinix.get_VentaDetallexIdPrestamo(Me.IdPrestamo, Me.sProyectoProyectoVentaActivo, "ACTIVO")
        '' carga de retenidos del activo
        Dim xRenditoRetenidoActivo As Xml.XmlDocument = oLorrinix.get_SpreadRetenidoxProyecto(Me.IdPrestamo, Me.sProyectoProyectoVentaActivo)
        Dim dSpreadRetenido As Decimal = 0.0
        If ActivoDet.SelectSingleNode("/RESPUESTA/VentaDetalle/@Proyecto") IsNot Nothing Then
            Dim ProyDet As New ProyCompraDetalle
            Dim vlTitulos As New List(Of DPTitulos)
            Dim oDTitulo As DPTitulos
            ' Only installments numbered above the paid count CPagadasF are candidates for
            ' purchase.
            Dim ivcuota As Integer = Me.PRSTMSSALDOS.CPagadasF
            ' Serves as nper in the monthly methodologies, so each title is discounted by exactly
            ' one period.
            Dim iCantidadTitulosComprados As Integer = 1
            Dim dFechaprimeraCuotadelCreditoDigita As Date = ioProyecto.FCompra

            ' Each retention dated after both the purchase date and the sale's own FCompra
            ' overwrites the previous one, so the last such row wins. When none match,
            ' SpreadRetenido is left unset.
            For Each xRetencion As Xml.XmlNode In xRenditoRetenidoActivo.SelectNodes("RESPUESTA/SpreadRetenido")
                If CDate(xRetencion.Attributes("Fecha").Value) > ioProyecto.FCompra AndAlso CDate(xRetencion.Attributes("Fecha").Value) > CDate(gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("FCompra").Value) Then
                    dSpreadRetenido = CDec(xRetencion.Attributes("Valor").Value)
                    ProyDet.SpreadRetenido = dSpreadRetenido
                End If
            Next

            Dim oXMLParametrosComplemento As System.Xml.XmlDocument = New Xml.XmlDocument
            ' When no parameters are given the document stays empty. Its OuterXml is then an empty
            ' string, and both flags below stay False.
            If sParametros <> String.Empty Then oXMLParametrosComplemento.LoadXml(sParametros)

            '''''Validacion de los atributos
            Dim oxmlAmortizacion As System.Xml.XmlDocument = New Xml.XmlDocument
            Dim lblnNivelar As Boolean = False
            If oXMLParametrosComplemento.OuterXml <> String.Empty Then
                ' The InnerText is converted implicitly to Boolean, so it must read True or False.
                If oXMLParametrosComplemento.DocumentElement.SelectSingleNode("ATRIBUTOS/ATRIBUTO[@ID='NIVELAR']") IsNot Nothing Then
                    lblnNivelar = oXMLParametrosComplemento.DocumentElement.SelectSingleNode("ATRIBUTOS/ATRIBUTO[@ID='NIVELAR']").InnerText
                End If
            End If

            Dim lblnModificarTitulos As Boolean = False
            If oXMLParametrosComplemento.OuterXml <> String.Empty Then
                If oXMLParametrosComplemento.DocumentElement.SelectSingleNode("ATRIBUTOS/ATRIBUTO[@ID='MODTIT']") IsNot Nothing Then
                    lblnModificarTitulos = oXMLParametrosComplemento.DocumentElement.SelectSingleNode("ATRIBUTOS/ATRIBUTO[@ID='MODTIT']").InnerText
                End If
            End If

            ' When leveling is requested, the real amortization up to the purchase date is
            ' recomputed with capital and interest payments applied. The titles loop later reads
            ' this amortization.
            If lblnNivelar Then
                Dim loblnAbonoCapital As Boolean = True
                Dim loblnAbonoIntereses As Boolean = True
                Dim loblnAjustesCapital As Boolean = True
                Dim loblnAjustesInteres As Boolean = False
                Dim loblnNoIncrementarPlazo As Boolean = False
                Dim oxmlAjustePrestamo As New Xml.XmlDocument
                Dim oGsql As New GSQL(sConexion)
                Dim loCmd As SqlClient.SqlCommand
                Dim lontransaccion As Long
                Dim psIdTransaccion As String

                ' crearTransaccion fills lontransaccion and psIdTransaccion by reference. A
                ' Nothing command ends the method after the connection is closed.
                loCmd = oGsql.crearTransaccion(lontransaccion, psIdTransaccion)

                If loCmd Is Nothing Then
                    oGsql.closeConnection()
                    Return Nothing
                End If
                Try
                    Dim sTipoDocumento = Me.IdTipoPrestamo
                    ' PVAR loans use the V2 routine. Every other loan type uses
                    ' getAmortizacionRealTrx, which takes two extra trailing arguments.
                    Select Case sTipoDocumento
                        Case "PVAR"
                            oxmlAmortizacion = getAmortizacionRealTrxV2(loblnAbonoCapital, loblnAbonoIntereses, ioProyecto.FCompra, loCmd, oxmlAjustePrestamo, loblnAjustesCapital, Nothing, loblnNoIncrementarPlazo, False, loblnAjustesInteres, Nothing, True)
                        Case Else
                            oxmlAmortizacion = getAmortizacionRealTrx(loblnAbonoCapital, loblnAbonoIntereses, ioProyecto.FCompra, loCmd, oxmlAjustePrestamo, loblnAjustesCapital, Nothing, loblnNoIncrementarPlazo, False, loblnAjustesInteres, Nothing, True, Nothing, False)
                    End Select

                    'Commit del insert.
                    If lontransaccion = 0 Then
                        ' The commit happens only when crearTransaccion left lontransaccion at 0.
                        ' Otherwise the transaction is not committed here.
                        loCmd.Transaction.Commit()
                    End If
                Catch ex As Exception
                    ' Any failure rolls back and is rethrown. Finally closes the connection on
                    ' both paths.
                    If loCmd.Transaction IsNot Nothing Then loCmd.Transaction.Rollback()
                    Throw
                Finally
                    oGsql.closeConnection()
                End Try
            End If
            ''''Fin validacion de atributos


            Dim lblnTraerTitulos As Boolean = True
            ''''se carga los datosd del documento

            Dim lofondeador As New Fondeador
            Dim lodblAcumVNominalC, lodblInteresC, lodblAbonoC As Decimal

            ' The document type and number are joined as "TDocF-NDoc" to find the funder. The
            ' funder supplies the default methodology and CuotaTotal setting.
            Dim lstrCuenta As String = Me.gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("NDoc").Value
            Dim lstrTipodocumento As String = Me.gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("TDocF").Value

            lofondeador = oLorrinix.get_FondeadoreXDocumento(lstrTipodocumento & "-" & lstrCuenta)

            Dim lstrMetodologia As String
            Dim lblnCuotaTotal As Boolean

            ' A Metodologia on the sale takes precedence over the funder's.
            If Me.gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Metodologia") IsNot Nothing Then
                lstrMetodologia = Me.gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Metodologia").Value
            Else
                lstrMetodologia = lofondeador.Metodologia
            End If
            lblnCuotaTotal = lofondeador.CuotaTotal

            ' The sale's CuotaTotal overrides the funder's only when it reads TRUE or FALSE,
            ' ignoring case and spaces. NULL or any other text keeps the funder value.
            If Me.gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CuotaTotal") IsNot Nothing Then
                If Not Me.gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CuotaTotal").Value.Trim.ToUpper.Equals("NULL") Then
                    If Me.gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CuotaTotal").Value.Trim.ToUpper.Equals("TRUE") Then
                        lblnCuotaTotal = True
                    ElseIf Me.gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CuotaTotal").Value.Trim.ToUpper.Equals("FALSE") Then
                        lblnCuotaTotal = False
                    End If
                End If
            End If

            Dim larrayDatosVenta As String = Nothing
            Dim tasaProyCompraDetallePrestamo As Decimal
            ' TActual is converted implicitly to Decimal. It is used as the rate when the project
            ' asks for the sale's current rate.
            tasaProyCompraDetallePrestamo = Me.gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("TActual").Value
            For Each xVentaD As Xml.XmlNode In ActivoDet.SelectNodes("/RESPUESTA/VentaDetalle")
                ' The Cuota attribute is read here before its own null check below. Rows at or
                ' below the paid count are skipped and leave no trace in the totals.
                If CDbl(xVentaD.Attributes("Cuota").InnerText) > ivcuota Then
                    oDTitulo = New DPTitulos
                    If xVentaD.Attributes("Cuota") IsNot Nothing Then
                        oDTitulo.Cuota = CInt(xVentaD.Attributes("Cuota").InnerText)
                    End If
                    If xVentaD.Attributes("NoDocumento") IsNot Nothing Then
                        oDTitulo.NoCheque = xVentaD.Attributes("NoDocumento").InnerText
                    End If
                    If xVentaD.Attributes("FechaVencimiento") IsNot Nothing Then
                        oDTitulo.FVencimiento = CDate(xVentaD.Attributes("FechaVencimiento").InnerText)
                    End If
                    If xVentaD.Attributes("Banco") IsNot Nothing Then
                        oDTitulo.Banco = xVentaD.Attributes("Banco").InnerText
                    End If
                    If xVentaD.Attributes("CodBanco") IsNot Nothing Then
                        oDTitulo.CodBanco = xVentaD.Attributes("CodBanco").InnerText
                    End If
                    If xVentaD.Attributes("CuentaBancaria") IsNot Nothing Then
                        oDTitulo.CuentaB = xVentaD.Attributes("CuentaBancaria").InnerText
                    End If
                    If xVentaD.Attributes("ValorTitulo") IsNot Nothing Then
                        oDTitulo.ValorTitulo = CDec(xVentaD.Attributes("ValorTitulo").InnerText)
                    End If
                    ' DiasCompra is the number of days from the purchase date to the due date. It
                    ' is negative for a title already past due.
                    oDTitulo.DiasCompra = DateDiff(DateInterval.Day, ioProyecto.FCompra, oDTitulo.FVencimiento)
                    'calculo del abono K y del interes
                    oDTitulo.AbonoK = PV(Me.Interes / 100, Me.Plazo - oDTitulo.Cuota + 1, 0, Pmt(Me.Interes / 100, Me.Plazo, Math.Round(Me.CapitalInicial, oloParametros.Decimales)) * -1 * -1)
                    ' Interest is whatever of the title value is not capital. With the figures
                    ' above and a title worth 106.62, that is 1.06.
                    oDTitulo.InteresKI = oDTitulo.ValorTitulo - oDTitulo.AbonoK

                    oDTitulo.DiasCompra = DateDiff(DateInterval.Day, ioProyecto.FCompra, oDTitulo.FVencimiento)


                    ' Any exception while valuing, including a Nothing methodology, is passed on
                    ' to the caller.
                    Try
                        Select Case lstrMetodologia.Trim.ToUpper
                            Case "+INTERES", "+INTERESPRE"
                                If lblnCuotaTotal Then
                                    ' This branch discounts ValorCuotaTotal; the other discounts
                                    ' ValorCuotaCorriente. Example: PTasa 0.12 gives
                                    ' 0.01 a month, and a cuota of 1010 over one period is valued
                                    ' at 1000.
                                    oDTitulo.VCompra = CDec(Math.Round(PV(ioProyecto.PTasa / 12, iCantidadTitulosComprados, 0, CDbl(Math.Round(Me.ValorCuotaTotal, oloParametros.Decimales))) * -1, oloParametros.Decimales))
                                Else
                                    oDTitulo.VCompra = CDec(Math.Round(PV(ioProyecto.PTasa / 12, iCantidadTitulosComprados, 0, CDbl(Math.Round(Me.ValorCuotaCorriente, oloParametros.Decimales))) * -1, oloParametros.Decimales))
                                End If

                            ' The annual PTasa becomes an effective monthly rate,
                            ' (1+PTasa)^(1/12)-1. The installment is discounted one month. An
                            ' interest term is added: installment × monthly rate ×
                            ' (DiasCompra-30)/30, discounted one period at Interes/100. Example:
                            ' monthly rate 0.01, cuota 1010, 60 days and Interes 1 give 1000 + 10
                            ' = 1010. Under 30 days the added term turns negative.
                            Case "+INTERESXCAPITAL"
                                If lblnCuotaTotal Then
                                    Dim VInteresCompra_K As Double = Math.Round(PV(Math.Pow(1 + ioProyecto.PTasa, 1 / 12) - 1, iCantidadTitulosComprados, 0, CDbl(Math.Round(Me.ValorCuotaTotal, oloParametros.Decimales))) * -1, oloParametros.Decimales)
                                    Dim VInteresCompra_I As Double = Math.Round(PV(Me.Interes / 100, iCantidadTitulosComprados, 0, (CDbl(Math.Round(Me.ValorCuotaTotal, oloParametros.Decimales)) * ((Math.Pow(1 + ioProyecto.PTasa, 1 / 12)) - 1) * (oDTitulo.DiasCompra - 30)) / 30) * (-1), oloParametros.Decimales)
                                    oDTitulo.VCompra = CDec(VInteresCompra_K + VInteresCompra_I)
                                Else
                                    Dim VInteresCompra_K As Double = Math.Round(PV(Math.Pow(1 + ioProyecto.PTasa, 1 / 12) - 1, iCantidadTitulosComprados, 0, CDbl(Math.Round(Me.ValorCuotaCorriente, oloParametros.Decimales))) * (-1), oloParametros.Decimales)
                                    Dim VInteresCompra_I As Double = Math.Round(PV(Me.Interes / 100, iCantidadTitulosComprados, 0, (CDbl(Math.Round(Me.ValorCuotaCorriente, oloParametros.Decimales)) * ((Math.Pow(1 + ioProyecto.PTasa, 1 / 12)) - 1) * (oDTitulo.DiasCompra - 30)) / 30) * (-1), oloParametros.Decimales)
                                    oDTitulo.VCompra = CDec(VInteresCompra_K + VInteresCompra_I)
                                End If
                            ' The number of periods is DiasCompra divided by ValorAnualidad and
                            ' can be fractional. The rate is the sale's TActual when
                            ' TasaActualVenta is set, and PTasa otherwise. Example: rate 0.12, 180
                            ' days and ValorAnualidad 360 give 0.5 periods, so 1000 is valued at
                            ' 944.91.
                            Case Else
                                'casos en que se usa tasa (HU135)
                                If ioProyecto.TasaActualVenta Then
                                    If lblnCuotaTotal Then
                                        oDTitulo.VCompra = CDec(Math.Round(PV(CDbl(tasaProyCompraDetallePrestamo), CDbl(oDTitulo.DiasCompra / ioProyecto.ValorAnualidad), 0, CDbl(Math.Round(Me.ValorCuotaTotal, oloParametros.Decimales))) * -1, oloParametros.Decimales))
                                    Else
                                        oDTitulo.VCompra = CDec(Math.Round(PV(CDbl(tasaProyCompraDetallePrestamo), CDbl(oDTitulo.DiasCompra / ioProyecto.ValorAnualidad), 0, CDbl(Math.Round(Me.ValorCuotaCorriente, oloParametros.Decimales))) * -1, oloParametros.Decimales))
                                    End If
                                Else
                                    If lblnCuotaTotal Then
                                        oDTitulo.VCompra = CDec(Math.Round(PV(ioProyecto.PTasa, oDTitulo.DiasCompra / ioProyecto.ValorAnualidad, 0, CDbl(Math.Round(Me.ValorCuotaTotal, oloParametros.Decimales))) * -1, oloParametros.Decimales))
                                    Else
                                        oDTitulo.VCompra = CDec(Math.Round(PV(ioProyecto.PTasa, oDTitulo.DiasCompra / ioProyecto.ValorAnualidad, 0, CDbl(Math.Round(Me.ValorCuotaCorriente, oloParametros.Decimales))) * -1, oloParametros.Decimales))
                                    End If
                                End If
                        End Select
                    Catch ex As Exception
                        Throw
                    End Try
                    'valida la cuota en la amortizacion y valida si existen titulos modificados que deben ser tenidos en cuenta
                    If lblnNivelar AndAlso oxmlAmortizacion.DocumentElement.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & xVentaD.Attributes("Cuota").InnerText & "']").InnerText <> "" Then lblnTraerTitulos = False

                    If lblnModificarTitulos Then
                        ' When titles are modified, an installment is kept only if the parameters
                        ' list a Titulo for it with Aplica true. A missing entry excludes it.
                        If oXMLParametrosComplemento.DocumentElement.SelectSingleNode("Titulos/Titulo[@Cuota='" & xVentaD.Attributes("Cuota").InnerText & "']") Is Nothing OrElse oXMLParametrosComplemento.DocumentElement.SelectSingleNode("Titulos/Titulo[@Cuota='" & xVentaD.Attributes("Cuota").InnerText & "']").Attributes.GetNamedItem("Aplica").Value = False Then lblnTraerTitulos = False
                    End If

                    ' Only kept titles add to the running totals of purchase value, interest and
                    ' capital.
                    If lblnTraerTitulos Then
                        lodblAcumVNominalC = lodblAcumVNominalC + oDTitulo.VCompra
                        lodblInteresC = lodblInteresC + oDTitulo.InteresKI
                        lodblAbonoC = lodblAbonoC + oDTitulo.AbonoK
                    End If
                    oDTitulo.Comprado = lblnTraerTitulos
                    If lblnTraerTitulos Then vlTitulos.Add(oDTitulo)
                End If
                ' The flag is reset so that each row starts out as included before the checks
                ' above.
                lblnTraerTitulos = True
            Next
            ' The count covers only titles that were kept.
            ProyDet.CantidadTitulos = vlTitulos.Count
            ProyDet.CtivoPrestamo = Me.Ctivo
            ProyDet.IdPrestamo = Me.IdPrestamo
            ProyDet.NombrePrestamo = Me.Descripcion
            ProyDet.ProductoPrestamo = Me.Producto
            ProyDet.ValorCuotaTotal = Me.ValorCuotaTotal
            ' Ctivo and CodCtivo are read through the PrisaDex.Proyecto base type of the project.
            ProyDet.Ctivo = DirectCast(ioProyecto, PrisaDex.Proyecto).Ctivo
            ProyDet.CodCtivo = DirectCast(ioProyecto, PrisaDex.Proyecto).CodCtivo
            ProyDet.ProyVentaAsoc = ioProyecto.ProyVentaAsoc

            '' cargo la metodologia de compra 
            Dim lxmlConfFondo As New Xml.XmlDocument
            Dim sMetodologiaCompra As String = String.Empty
            ' The company configuration decides the total. SUMTIT adds the kept titles' values.
            ' Any other setting, or none, values the whole loan with valorAldia at the purchase
            ' date.
            lxmlConfFondo = oLorrinix.empresa_Configuracion()

            If lxmlConfFondo IsNot Nothing AndAlso lxmlConfFondo.SelectSingleNode("//row/@MetodologiaCompra") IsNot Nothing Then
                sMetodologiaCompra = lxmlConfFondo.SelectSingleNode("//row/@MetodologiaCompra").Value.Trim.ToUpper
            End If

            If sMetodologiaCompra.Trim.ToUpper.Equals("SUMTIT") Then
                ProyDet.VCompra = lodblAcumVNominalC
            Else
                If ioProyecto.TasaActualVenta Then
                    ' The project's PTasa is replaced with TActual before valuing. The change
                    ' stays on ioProyecto and appears in the returned XML.
                    ioProyecto.PTasa = Me.gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("TActual").Value
                    ProyDet.VCompra = CDbl(Me.valorAldia(ioProyecto.FCompra, ioProyecto.PTasa, 0, sProyectoProyectoVentaActivo))
                Else
                    ProyDet.VCompra = CDbl(Me.valorAldia(ioProyecto.FCompra, ioProyecto.PTasa, 0, sProyectoProyectoVentaActivo))
                End If
            End If
            ProyDet.Observacion = ioProyecto.Observacion
            ' SubEstado is copied only when it holds a real selection, meaning neither "0" nor the
            ' "Seleccione" placeholder.
            If (CStr(ioProyecto.SubEstado) <> "0") And (CStr(ioProyecto.SubEstado) <> "Seleccione") Then
                ProyDet.SubEstado = ioProyecto.SubEstado
            End If
            ProyDet.Proyecto = ioProyecto.Proyecto
            ' The TRX document is assembled by string concatenation. Numbers are written with the
            ' current culture's formatting, and isCuentaDestino is inserted unescaped.
            larrayDatosVenta = "<TRX>"

            larrayDatosVenta = larrayDatosVenta & "<CUENTAS>"
            larrayDatosVenta = larrayDatosVenta & "<CUENTA TIPO='IdDestino' " & _
                                                "VALOR='" & isCuentaDestino & "' " & _
                                                "/>"
            larrayDatosVenta = larrayDatosVenta & "</CUENTAS>"

            larrayDatosVenta = larrayDatosVenta & "<MEMOS>"
            larrayDatosVenta = larrayDatosVenta & "</MEMOS>"

            larrayDatosVenta = larrayDatosVenta & "<TERCEROS>"
            larrayDatosVenta = larrayDatosVenta & "</TERCEROS>"

            larrayDatosVenta = larrayDatosVenta & "<SALDOS>"
            larrayDatosVenta = larrayDatosVenta & "<SALDO TIPO='VCompra' VALOR='" & ProyDet.VCompra & "'/>"
            ' The nominal value is kept interest plus kept capital. Example: VCompra 950, capital
            ' 900 and interest 100 give VNominalC 1000 and VDTFCompra 50.
            larrayDatosVenta = larrayDatosVenta & "<SALDO TIPO='VNominalC' VALOR='" & lodblInteresC + lodblAbonoC & "'/>"
            larrayDatosVenta = larrayDatosVenta & "<SALDO TIPO='InteresTC' VALOR='" & lodblInteresC & "'/>"
            larrayDatosVenta = larrayDatosVenta & "<SALDO TIPO='VDTFCompra' VALOR='" & ProyDet.VCompra - CDbl(lodblAbonoC) & "'/>"
            larrayDatosVenta = larrayDatosVenta & "<SALDO TIPO='VNegociadoV' VALOR='" & ProyDet.VCompra & "'/>"
            larrayDatosVenta = larrayDatosVenta & "<SALDO TIPO='CVendidas' VALOR='" & ProyDet.CantidadTitulos & "'/>"

            larrayDatosVenta = larrayDatosVenta & "</SALDOS>"

            larrayDatosVenta = larrayDatosVenta & "</TRX>"

            Dim xmlDocVenta As New Xml.XmlDocument
            xmlDocVenta.LoadXml(larrayDatosVenta)
            ' getXMLFlujos combines the TRX balances with the product node and the account list to
            ' produce the flows stored on the detail.
            ProyDet.XMLFlujos = Me.getXMLFlujos(xNodeProducto, xmlDocVenta, loListaCuentas).OuterXml

            Dim lxmlTemp As New Xml.XmlDocument
            ' The list serializes under the default ArrayOfDPTitulos root element. Rewinding the
            ' stream is required before Load, because otherwise reading starts at the end.
            Dim ldeSerializador As New XmlSerializer(GetType(List(Of DPTitulos)))
            Using ms As New MemoryStream()
                ldeSerializador.Serialize(ms, vlTitulos)
                ms.Flush()
                ms.Seek(0, SeekOrigin.Begin)
                lxmlTemp.Load(ms)
            End Using

            ' The children are rewrapped so the stored XML has TITULOS as its root.
            lxmlTemp.LoadXml("<TITULOS>" & lxmlTemp.DocumentElement.InnerXml & "</TITULOS>")

            ProyDet.XMLTrx = lxmlTemp.OuterXml
            ' The detail is added before registrarCambioCompra runs, so that call sees the new
            ' row.
            ioProyecto.Detalle.Add(ProyDet)
            If Not ioProyecto Is Nothing Then
                registrarCambioCompra(ioProyecto)
            End If

            Dim lxmlMovimientos As New Xml.XmlDocument
            ' The returned XML is the whole project, including the newly added detail and any
            ' PTasa change.
            Dim loSerializador As New XmlSerializer(GetType(ProyCompra))
            Using ms As New MemoryStream()
                loSerializador.Serialize(ms, ioProyecto)
                ms.Flush()
                ms.Seek(0, SeekOrigin.Begin)
                lxmlMovimientos.Load(ms)
            End Using
            Return lxmlMovimientos
        Else
            Dim o = Globales.GetInstance()
            ' This is reached when the sale detail has no @Proyecto.
            Return o.ArmarRtaError("10003", "No hay un No. proyecto Asociado")
        End If
    End Function

    ''' <summary>
    ''' Deletes the loan's detail rows through eliminarProYPagosFDetalle and returns the payment
    ''' project it gives back, serialized to XML.
    ''' </summary>
    Public Function eliminarProYPagoF(ByRef ioProyecto As ProyPagosF, ByVal sConexion As String)
        Dim oxml = New Xml.XmlDocument
        Dim oLorrinix As New FRNLorrinix(gsIdLorrinix)
        Dim ProyDet As New ProyPagosFDetalle
        Dim vlTitulos As New List(Of DPTitulos)
        Dim larrayDatosVenta As String
        Dim oxmlTemp As New Xml.XmlDocument
        Dim oProyPagosF = oLorrinix.eliminarProYPagosFDetalle(ioProyecto, Me.IdPrestamo)
        Dim lxmlMovimientos As New Xml.XmlDocument
        Dim loSerializer As New XmlSerializer(GetType(ProyPagosF))
        Using ms As New MemoryStream
            ' The object returned by FRNLorrinix is what gets serialized here, not ioProyecto. The
            ' stream is rewound before loading so the whole document is read.
            loSerializer.Serialize(ms, oProyPagosF)
            ms.Flush()
            ms.Seek(0, SeekOrigin.Begin)
            lxmlMovimientos.Load(ms)
        End Using
        Return lxmlMovimientos
    End Function
End Class
