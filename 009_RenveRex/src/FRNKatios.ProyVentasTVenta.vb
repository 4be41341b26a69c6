' Builds the accounting entries and the title list for one sale projection detail and stores both
' as XML strings on the detail that is returned. get_ProyVentasTVenta reads the sale's Prod XML,
' picks the VENTA transaction whose TIPO matches the sale's IdEstado, and walks its child nodes.
' Each node's placeholders are resolved against the loan, the sale and the loan activity from
' get_OPrestamoObj, a value formula is chosen by IDREF, and nonzero results go through
' addContabilidad. The loan's DPrestamo installments are then copied into DPTitulos and
' serialized. buscaDPrestamo, verCargos and verCargosTipo are the List predicates used along the
' way.
Imports Trace.FuncionesComunes.CADCadena
Imports Trace.FuncionesComunes
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports Trace
Imports PrisaDex.ContaNIIF

Partial Public Class FRNKatios

#Region "PROY"
    '*********************************************************************************
    ' METODO : get_ProyVentasTVenta
    ' HU     : HU-FRN-207 - Cálculo del negocio (Editar)
    ' OBJETIVO: Generar la contabilidad (XMLFlujos) y los títulos (XMLTrx) del detalle de proyección de la venta
    ' PARAMETROS: oPrestamo PrisaDex.Prestamos : Entidad Generica de Prestamos
    '             oVentas : Venta que se tomo para generar el detalle
    '             iProyVentasDetalle: Objeto detalle de donde se toman las condiciones para segenerar la proyección
    ' CREACION: Junio 02 2017
    '*********************************************************************************

    Public Function get_ProyVentasTVenta(ByVal oPrestamo As PrisaDex.Prestamos, ByVal oVentas As PrisaDex.Ventas, ByVal iProyVentasDetalle As PrisaDex.ProyVentasDetalle) As PrisaDex.ProyVentasDetalle
        ' sContaCredito accumulates the entry XML, sContaDebito holds the node's IDREF formula
        ' key, sViaPgo its TERCERO value, and sListaContaTRC and sNumDoc the document type and
        ' number passed with every entry.
        Dim sContaCredito, sContaDebito, sListaContaTRC, sViaPgo As String, iA As Integer
        Dim sEstado, sIdCuenta As String
        Dim iDPrestamo As PrisaDex.DPrestamo
        Dim xmlDoc2 As New XmlDocument
        Dim iProyVentasDetalle2 As PrisaDex.ProyVentasDetalle
        Dim xNextChild, xListaTRX As XmlNode
        Dim iActividad As PRSTSM
        Dim iTrcProy As PrisaDex.DPTitulos
        Dim lista3 As List(Of PrisaDex.DPTitulos)
        Dim serie3 As XmlSerializer
        Dim streamIn3 As MemoryStream
        Dim dtITotal As Decimal
        Dim cuentad As Cuenta
        Dim lstCuentas As ListaCuentas
        Dim sNumDoc As String
        Dim sListaDocumentos As String
        Dim xnodoDetalladoCta As XmlDocument
        Dim iAdminCta As AdminXml
        Dim Ref1, Ref2, Ref3, Ref4 As String
        Dim iTxError As Exception
        Dim dValor As Double
        Dim sMemo As String
        Dim sCuentaFRNom, sCuentaFrCtaContable, sCuentaFrCategoria As String
        Dim iPrestamoInversion As PrisaDex.PrestamosCargos
        Dim iTotalNeg As Double

        iProyVentasDetalle2 = iProyVentasDetalle
        iA = 1
        dtITotal = 0

        ' Account catalog for the current connection and gsIdKatios, indexed by account id below
        ' to get name, category and accounting code.
        lstCuentas = New ListaCuentas(gsConexion, gsIdKatios)

        ' The sale's IdEstado is both the TIPO selector of the transaction and, trimmed, the
        ' "CREADO" switch of the VCONCECIONARIO and FR2 formulas.
        sListaDocumentos = oVentas.IdEstado
        ' Prod must be well-formed XML or LoadXml throws before anything is built.
        xmlDoc2.LoadXml(oVentas.Prod)
        sContaCredito = "<RESPUESTA>"
        ' The loan activity supplies the charges, installment amount, term, paid installments and
        ' balances used by several formulas.
        iActividad = get_OPrestamoObj(oPrestamo.IdPrestamo, "")

        ' With no matching TRX the loop is skipped, XMLFlujos ends as an empty RESPUESTA element,
        ' and the titles are still serialized.
        If xmlDoc2.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & sListaDocumentos.TrimEnd & "']") IsNot Nothing Then
            '---Traer cabeza de la transacción
            xListaTRX = xmlDoc2.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & sListaDocumentos.TrimEnd & "']")

            '---Valores para insertar
            sMemo = String.Empty
            sNumDoc = String.Empty
            sListaContaTRC = String.Empty
            sCuentaFRNom = String.Empty
            sCuentaFrCategoria = String.Empty
            sCuentaFrCtaContable = String.Empty

            ' lbRta is cleared so that only a message raised during this call is left on the loan.
            oPrestamo.IdTRX = xListaTRX.Attributes.GetNamedItem("IDTRX").Value
            oPrestamo.lbRta = String.Empty

            '-----Traer el nodo que explica la contabilidad
            For Each xNextChild In xListaTRX.ChildNodes
                sMemo = String.Empty
                ' IDREF and OP are read without a null check, so a child node lacking either
                ' attribute raises a NullReferenceException.
                sContaDebito = xNextChild.Attributes.GetNamedItem("IDREF").Value

                '---Identificar el tercero
                If xNextChild.Attributes.GetNamedItem("TERCERO") IsNot Nothing Then
                    sViaPgo = xNextChild.Attributes.GetNamedItem("TERCERO").Value
                Else
                    sViaPgo = ""
                End If

                sEstado = xNextChild.Attributes.GetNamedItem("OP").Value

                '---Identificar cuenta
                If xNextChild.Attributes.GetNamedItem("IDCTA") Is Nothing Then
                    ' Assigning the integer 0 to the string gives "0", which the lookup below
                    ' treats as having no account.
                    sIdCuenta = 0
                Else
                    sIdCuenta = xNextChild.Attributes.GetNamedItem("IDCTA").Value
                End If

                '---Identificar el memo
                If xNextChild.Attributes.GetNamedItem("MEMO") IsNot Nothing Then
                    sMemo = xNextChild.Attributes.GetNamedItem("MEMO").Value
                End If

                dValor = 0

                'Traer Ids y Valores 
                Select Case sIdCuenta

                    Case "@IdPrestamo"
                        sIdCuenta = oPrestamo.IdPrestamo

                    Case "@IdDestino"
                        If oPrestamo.CuentaDestino = "" Then
                            oPrestamo.lbRta = "Debe Seleccionar una Cuenta Destino y actualizar la transacción"
                            ' Leaving the loop keeps entries already built, and processing still
                            ' goes on to close the XML and build the titles; callers see the
                            ' problem only through lbRta.
                            Exit For
                        Else

                            sIdCuenta = oPrestamo.CuentaDestino
                            iProyVentasDetalle.IdCuentaDestino = oPrestamo.CuentaDestino
                        End If


                    Case "@IdPrtOrden"
                        sIdCuenta = 0

                    Case "@IdCuentaFR"
                        sIdCuenta = oPrestamo.CuentaFR
                        If sIdCuenta = "0" Then
                            sIdCuenta = String.Empty
                        End If

                    Case "@IdCuentaFR2"
                        sIdCuenta = oPrestamo.CuentaFR2
                        If sIdCuenta = "0" Then
                            sIdCuenta = String.Empty
                        End If

                    Case "@IdCtaOrden"
                        If Not oPrestamo.IdCuentaOrden Is Nothing Then
                            sIdCuenta = oPrestamo.IdCuentaOrden
                        Else
                            sIdCuenta = 0
                        End If


                End Select

                If sIdCuenta = "" OrElse sIdCuenta = "0" Then
                Else
                    ' Name, category and accounting code are only refreshed here, so a node
                    ' without an account reuses the values of the last node that had one.
                    cuentad = lstCuentas(sIdCuenta, "")
                    sCuentaFRNom = cuentad.Nombre
                    sCuentaFrCategoria = cuentad.Categoria
                    sCuentaFrCtaContable = cuentad.CtaContable
                End If

                If sMemo.StartsWith("@FIJO") Then
                    ' A memo such as "@FIJO/text" yields "text"; the value must contain a slash or
                    ' GetValue(1) throws.
                    sMemo = sMemo.Split("/"c).GetValue(1)
                Else

                    Select Case sMemo
                        Case "@CuentaCNC"
                            sMemo = oVentas.CuentaMemo

                        Case "@Cuenta"
                            If sIdCuenta Is Nothing OrElse sIdCuenta = String.Empty OrElse sIdCuenta = "0" Then
                                sMemo = String.Empty
                            Else
                                ' The memo is built from the account's detail as
                                ' Ref3/Ref1/Ref2/Ref4; if reading a reference throws, the
                                ' exception is kept and the references hold their earlier values.
                                xnodoDetalladoCta = empresa_DetalleInfCuenta(sIdCuenta)
                                iAdminCta = New AdminXml(xnodoDetalladoCta)
                                iAdminCta.SeleccionarNodo("/RESUMEN/RESPUESTA/Cuentas")

                                Try
                                    Ref1 = Trim(iAdminCta.XmlTraerValorAtributo("Ref1"))
                                    Ref2 = Trim(iAdminCta.XmlTraerValorAtributo("Ref2"))
                                    Ref3 = Trim(iAdminCta.XmlTraerValorAtributo("Ref3"))
                                    Ref4 = Trim(iAdminCta.XmlTraerValorAtributo("Ref4"))
                                Catch ex As Exception
                                    iTxError = ex
                                End Try
                                sMemo = Ref3 & "/" & Ref1 & "/" & Ref2 & "/" & Ref4
                            End If

                        ' Any other memo, including none at all, becomes the loan's name.
                        Case Else
                            sMemo = oPrestamo.Nombre
                    End Select

                End If


                '---Identificar datos del documento - Esto se usa cuando se reinvierte.
                Select Case sViaPgo

                    Case "@Fondeador"
                        sNumDoc = oPrestamo.NDocFondeador
                        sListaContaTRC = oPrestamo.TDocFondeador

                    Case "@IDEmpresa"
                        sNumDoc = oVentas.IUEmpresa
                        sListaContaTRC = oVentas.TDocIUEmpresa

                    Case Else
                        ' IdUsuario is expected as "type-number": "A-99" gives document type "A"
                        ' and number "99"; without a hyphen GetValue(1) throws.
                        sNumDoc = oPrestamo.IdUsuario.Split("-"c).GetValue(1)
                        sListaContaTRC = oPrestamo.IdUsuario.Split("-"c).GetValue(0)

                End Select

                '---Traer la información para mostrar
                Select Case sContaDebito

                    Case "INGSOBRESEGUROV"
                        ' Find returns the first charge matched by verCargos or Nothing; with no
                        ' such charge dValor stays 0 and no entry is written.
                        iPrestamoInversion = iActividad.PrestamosCargos.Find(AddressOf verCargos)
                        If Not iPrestamoInversion Is Nothing Then
                            dValor = iPrestamoInversion.Valor * iProyVentasDetalle.CantidadVendidos
                        End If

                    Case "INGSOBREVTASINSEGUROV"
                        ' Negotiated sold value minus own sold capital, less the per-unit charge
                        ' found by method times units sold: 1000 − 400 = 600, a charge of 5 × 10
                        ' units leaves 550.
                        iTotalNeg = Math.Round(oPrestamo.VNegociadoV - oPrestamo.VendidoKPropio, 0)
                        Dim iPrestamoInversion2 As PrisaDex.PrestamosCargos
                        iPrestamoInversion2 = iActividad.PrestamosCargos.Find(AddressOf verCargosTipo)
                        If Not iPrestamoInversion2 Is Nothing Then
                            dValor = iTotalNeg - (iPrestamoInversion2.Valor * iProyVentasDetalle.CantidadVendidos)
                        End If

                    Case "VNOMINAL"
                        ' Remaining installments times the full installment: 100 × (12 − 4 paid) =
                        ' 800.
                        dValor = Math.Round(iActividad.ValorCuotaTotal * (iActividad.Plazo - iActividad.PRSTMSSALDOS.Cpagadas), 0)

                    Case "INTEREST"
                        If iActividad.PRSTMSSALDOS.SaldoCapital = 0 Then
                            ' Interest is the remaining installments less principal, using the
                            ' requested capital when the capital balance is zero: 800 − 600 = 200.
                            dValor = Math.Round(iActividad.ValorCuotaTotal * (iActividad.Plazo - iActividad.PRSTMSSALDOS.Cpagadas) - iActividad.CapitalSolicitado, 0)
                        Else
                            dValor = Math.Round(iActividad.ValorCuotaTotal * (iActividad.Plazo - iActividad.PRSTMSSALDOS.Cpagadas) - iActividad.PRSTMSSALDOS.SaldoCapital, 0)

                        End If

                    Case "AVAL"
                        dValor = Math.Round(oPrestamo.ValorAdmin, 0)

                    Case "VSOLICITADO"
                        ' Initial capital net of the INTINICIALES, ESTUDIO and AVAL discounts of
                        ' the activity.
                        dValor = Math.Round(oPrestamo.CapitalInicial - (iActividad.getDtos("INTINICIALES") + iActividad.getDtos("ESTUDIO") + iActividad.getDtos("AVAL")), 0)

                    Case "INGSOBRETOTAL"
                        dValor = Math.Round(oPrestamo.VTotalNegociado - oPrestamo.CapitalInicial - oPrestamo.NoVendidoXMil, 0)

                    Case "INGSOBRETOTALKI"
                        dValor = Math.Round(oPrestamo.VNegociadoV - oPrestamo.AbonoK, 0)
                    Case "INGSOBREVENTA"
                        dValor = Math.Round(oPrestamo.VNegociadoV - oPrestamo.VendidoKPropio, 0)
                    Case "4XMILVENDIDO"
                        ' Loaded only when CBXMilContable is set; otherwise the zero value
                        ' suppresses the entry.
                        If oPrestamo.CBXMilContable = True Then  'SE MODIFICA PARA QUE LO CARGUE EN EL VALOR VENDIDO XMIL
                            dValor = Math.Round(oPrestamo.VendidoXMil, 0)
                        Else
                            dValor = 0
                        End If

                    Case "4XMILTOTAL"
                        dValor = oPrestamo.TotalXMilV

                    Case "4XMILNOVENDIDO"
                        dValor = oPrestamo.NoVendidoXMil

                    Case "INTERESVENDIDO"
                        '24 02 2017
                        dValor = oPrestamo.VendidoInteres

                    Case "INTERESTOTAL"
                        '24 02 2017
                        dValor = oPrestamo.TotalINV

                    Case "INTERESNOVENDIDO"
                        ' Adds the unsold XMil amount into the unsold interest entry.
                        dValor = oPrestamo.NoVendidoInteres + oPrestamo.NoVendidoXMil

                    Case "INTERESNOVENDIDOKI"
                        dValor = oPrestamo.NoInteresKI

                    Case "FR"
                        dValor = oPrestamo.FReserva

                    Case "VCONSIGNAR"
                        ' When the account is not the literal "@IdDestino" it is recorded on the
                        ' detail as the destination account.
                        If sIdCuenta.Equals("@IdDestino") Then
                        Else
                            iProyVentasDetalle.IdCuentaDestino = sIdCuenta
                        End If

                        If oPrestamo.CBXMilContable = True Then
                            If oPrestamo.FReserva2 <> 0 Then
                                ' Example without XMil: VNegociadoV 1000, CapitalInicial 800,
                                ' ValorAdmin 50, FReserva 100 gives 150; with FReserva2 900 the
                                ' extra (1000 − 900) leaves 50; with CBXMilContable VendidoXMil is
                                ' also subtracted.
                                dValor = Math.Round(oPrestamo.VNegociadoV - oPrestamo.CapitalInicial + oPrestamo.ValorAdmin - oPrestamo.FReserva - (oPrestamo.VNegociadoV - oPrestamo.FReserva2) - oPrestamo.VendidoXMil, 0)
                            Else
                                dValor = Math.Round(oPrestamo.VNegociadoV - oPrestamo.CapitalInicial + oPrestamo.ValorAdmin - oPrestamo.FReserva - oPrestamo.VendidoXMil, 0)
                            End If
                        Else
                            If oPrestamo.FReserva2 <> 0 Then
                                dValor = Math.Round(oPrestamo.VNegociadoV - oPrestamo.CapitalInicial + oPrestamo.ValorAdmin - oPrestamo.FReserva - (oPrestamo.VNegociadoV - oPrestamo.FReserva2), 0)
                            Else
                                dValor = Math.Round(oPrestamo.VNegociadoV - oPrestamo.CapitalInicial + oPrestamo.ValorAdmin - oPrestamo.FReserva, 0)
                            End If
                        End If

                        ' A negative amount to deposit is floored to 0, so no entry is written.
                        If dValor < 0 Then
                            dValor = 0
                        End If

                    ' For CREADO this repeats the VCONSIGNAR formula but keeps only its shortfall:
                    ' a result of −30 posts 30 and any positive result posts nothing.
                    Case "VCONCECIONARIO"
                        Select Case sListaDocumentos.TrimEnd
                            Case "CREADO"
                                If oPrestamo.CBXMilContable = True Then
                                    If oPrestamo.FReserva2 <> 0 Then
                                        dValor = Math.Round(oPrestamo.VNegociadoV - oPrestamo.CapitalInicial + oPrestamo.ValorAdmin - oPrestamo.FReserva - (oPrestamo.VNegociadoV - oPrestamo.FReserva2) - oPrestamo.VendidoXMil, 0)
                                    Else
                                        dValor = Math.Round(oPrestamo.VNegociadoV - oPrestamo.CapitalInicial + oPrestamo.ValorAdmin - oPrestamo.FReserva - oPrestamo.VendidoXMil, 0)
                                    End If
                                Else
                                    If oPrestamo.FReserva2 <> 0 Then
                                        dValor = Math.Round(oPrestamo.VNegociadoV - oPrestamo.CapitalInicial + oPrestamo.ValorAdmin - oPrestamo.FReserva - (oPrestamo.VNegociadoV - oPrestamo.FReserva2), 0)
                                    Else
                                        dValor = Math.Round(oPrestamo.VNegociadoV - oPrestamo.CapitalInicial + oPrestamo.ValorAdmin - oPrestamo.FReserva, 0)
                                    End If
                                End If
                            Case Else
                                ' For states other than CREADO the amount is VNegociadoV −
                                ' FReserva, again posted only when negative.
                                dValor = Math.Round(oPrestamo.VNegociadoV - oPrestamo.FReserva, 0)

                        End Select

                        If dValor < 0 Then
                            dValor = dValor * -1
                        Else
                            dValor = 0
                        End If
                    Case "FR2"
                        Select Case sListaDocumentos.TrimEnd
                            Case "CREADO"
                                ' Equals VNegociadoV − FReserva2: 1000 − 900 = 100.
                                dValor = Math.Round((oPrestamo.FReserva2 - oPrestamo.VNegociadoV) * -1, 0)
                            Case Else
                                ' Percentage PFReserva2 of the value net of the reserve: (1000 −
                                ' 100) × 10 / 100 = 90.
                                dValor = Math.Round(Math.Round(oPrestamo.VNegociadoV - oPrestamo.FReserva, 2) * (oPrestamo.PFReserva2 / 100), 0)
                        End Select

                    Case "@CUOTASPROPIAS"
                        ' Writes one entry per unsold installment against the loan id, with memo
                        ' "VCTO " plus its due date and its own sequence number; the general entry
                        ' below is skipped for this key.
                        For Each iDPrestamo In oPrestamo.DPrestamo.FindAll(AddressOf buscaDPrestamo)
                            sContaCredito = sContaCredito & addContabilidad(iA, sEstado, oPrestamo.IdPrestamo, iDPrestamo.Valor, sListaContaTRC, sNumDoc, oPrestamo.IdPrestamo, sCuentaFrCtaContable, sCuentaFrCategoria, sCuentaFRNom, "VCTO " & iDPrestamo.FVencimiento.ToShortDateString)
                            iA += 1
                        Next

                    Case "VNEGTOTAL"
                        dValor = oPrestamo.VTotalNegociado
                    Case "VNEGVENDIDO"
                        dValor = oPrestamo.VNegociadoV
                    Case "VNEGNOVENDIDO"
                        dValor = oPrestamo.VNegociadoNV
                    Case "VPROPIOKVENDIDO"
                        dValor = oPrestamo.VendidoKPropio

                End Select


                ' Entries with zero value or an empty account are dropped; an account of "0" is
                ' still written when the value is nonzero.
                If sContaDebito = "@CUOTASPROPIAS" OrElse dValor = 0 OrElse sIdCuenta Is Nothing OrElse sIdCuenta = String.Empty Then
                Else
                    '03032017
                    dValor = Math.Round(dValor, 0)
                    ' iA numbers each entry in the order written, shared with the @CUOTASPROPIAS
                    ' entries.
                    sContaCredito = sContaCredito & addContabilidad(iA, sEstado, sIdCuenta, dValor, sListaContaTRC, sNumDoc, oPrestamo.IdPrestamo, sCuentaFrCtaContable, sCuentaFrCategoria, sCuentaFRNom, sMemo)
                    iA = iA + 1
                End If
            Next

        End If

        ' Closes the RESPUESTA wrapper opened before the loop, giving XMLFlujos one root.
        sContaCredito = sContaCredito & "</RESPUESTA>"

        oPrestamo.Total = dtITotal
        lista3 = New List(Of PrisaDex.DPTitulos)
        iTrcProy = New PrisaDex.DPTitulos
        ' Every installment is copied, sold or not, unlike the @CUOTASPROPIAS entries.
        For Each iDPrestamo In oPrestamo.DPrestamo

            iTrcProy.Anualizado = iDPrestamo.Anualizado
            iTrcProy.Banco = iDPrestamo.Banco
            iTrcProy.Capital = iDPrestamo.Capital
            iTrcProy.CapitalVencimiento = iDPrestamo.CapitalVencimiento
            iTrcProy.CodBanco = iDPrestamo.CodBanco
            iTrcProy.Cuota = iDPrestamo.Cuota
            iTrcProy.TDocumento = iDPrestamo.TDocumento
            iTrcProy.DiasVenta = iDPrestamo.Dias
            iTrcProy.FVencimiento = iDPrestamo.FVencimiento
            iTrcProy.FVencimientoC = iDPrestamo.FVencimientoC
            iTrcProy.Vendido = iDPrestamo.Vendido
            iTrcProy.ValorTitulo = iDPrestamo.Valor
            iTrcProy.VDesembolso = iDPrestamo.VDesembolso
            iTrcProy.Interes = iDPrestamo.Interes
            iTrcProy.AbonoK = iDPrestamo.AbonoK

            iTrcProy.CapitalVencimiento = iDPrestamo.CapitalVencimiento
            iTrcProy.Capital = iDPrestamo.Capital
            iTrcProy.TipoF = iDPrestamo.TipoF

            iTrcProy.VNegociado = iDPrestamo.VNegociado
            lista3.Add(iTrcProy)
            ' A fresh object per installment keeps each list item separate; reusing one would add
            ' the same reference repeatedly.
            iTrcProy = New PrisaDex.DPTitulos
        Next

        '03032017
        Dim xmlDoc3 As New XmlDocument
        ' XmlSerializer writes a List under its default ArrayOfDPTitulos root, which is replaced
        ' by TITULOS below.
        serie3 = New XmlSerializer(GetType(System.Collections.Generic.List(Of PrisaDex.DPTitulos)))

        'Crear un stream de memoria
        streamIn3 = New MemoryStream()
        Try

            'Serializar los datos sobre el stream de memoria
            serie3.Serialize(streamIn3, lista3)
            'Limpiar el stream
            streamIn3.Flush()
            'devolver la posición del stream al principio
            streamIn3.Seek(0, SeekOrigin.Begin)
            ' The stream is rewound first so Load reads the serialized XML from its start.
            xmlDoc3.Load(streamIn3)

        Finally
            'eliminar el stream
            If Not streamIn3 Is Nothing Then
                streamIn3.Dispose()
            End If
        End Try
        ' Only the inner XML is kept, rewrapping the serialized titles under a TITULOS root.
        xmlDoc3.LoadXml("<TITULOS>" + xmlDoc3.DocumentElement.InnerXml + "</TITULOS>")
        ' The returned detail carries the titles in XMLTrx and the accounting entries in
        ' XMLFlujos.
        iProyVentasDetalle2.XMLTrx = xmlDoc3.OuterXml
        iProyVentasDetalle2.XMLFlujos = sContaCredito

        Return iProyVentasDetalle2
    End Function

    ''' <summary>
    ''' Predicate for FindAll: selects installments not yet sold.
    ''' </summary>
    Private Function buscaDPrestamo(ByVal pi_oPrestamo As PrisaDex.DPrestamo) As Boolean
        Dim objetoEncontrado As Boolean = False
        If pi_oPrestamo.Vendido = False Then
            objetoEncontrado = True
        End If
        Return objetoEncontrado
    End Function

#End Region

    ''' <summary>
    ''' Predicates for the loan's charges: the annual life insurance charge (SEGUROVA), by its
    ''' name and by its calculation method.
    ''' </summary>
    Private Function verCargos(ByVal pi_oCargo As PrisaDex.PrestamosCargos) As Boolean
        ' UCase makes the name match case-insensitive.
        Return UCase(pi_oCargo.Nombre) = "SEGUROVA"
    End Function

    Private Function verCargosTipo(ByVal pi_oCargo As PrisaDex.PrestamosCargos) As Boolean
        ' Same match made on the charge's calculation method instead of its name.
        Return UCase(pi_oCargo.Metodo) = "SEGUROVA"
    End Function

End Class
