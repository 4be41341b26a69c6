' Computes a loan's initial capital from the requested amount plus the administrative charges
' marked for financing. It also provides lookups and removal over the loan's charge lists, a
' field-by-field copy from another loan, the serializable properties, and XML output for a
' charge's intervals. calcularCapitalInicial has two modes: it either evaluates charge rules from
' an Administrativos XML (taken from gxAdministrativos or from the product definition returned by
' FRNLorrinix), or, with bInicial False, sums charges already held in lPrestamosCargosA. Most
' properties are thin wrappers over the gs/gd/gi/gl backing fields, and CopiarPrestamo writes many
' of those fields directly, so a property and its field are the same state. The charge lists set
' by CopiarPrestamo are the ones that buscarCargo, buscarCargoMigr, deleteCargo and the
' non-initial branch of calcularCapitalInicial read.
Imports System.Xml
Imports System.Runtime.Serialization
Imports PrisaDex

Partial Public Class PRSTSM
#Region "DECLARACIONES"
#End Region
#Region "METODOS"
    ''' <summary>
    ''' Starts from CapitalSolicitado and adds each administrative charge whose inclusion flag is 1;
    ''' charges that are not flagged are still computed but leave the result unchanged. With
    ''' bInicial True the charges are computed from rules in XML; with False they are taken as
    ''' already-valued entries of lPrestamosCargosA. Example: CapitalSolicitado 1,000,000 with an
    ''' included FIJO charge of 50,000 and an excluded 4XMIL charge returns 1,050,000. The
    ''' INTINICIALES rule can also change DiasIncorporacion as a side effect.
    ''' </summary>
    Function calcularCapitalInicial(Optional bInicial As Boolean = True) As Decimal
        ' Built from the loan's gsIdLorrinix, so that value must be set before the call; it
        ' supplies both the product XML fallback and the interest-calculation mode.
        Dim oLorrinix As New FRNLorrinix(gsIdLorrinix)
        Dim oDocInsAdm As New System.Xml.XmlDocument
        Dim oNodoAdm As System.Xml.XmlNode
        Dim oPrestamoCargo As New PrisaDex.PrestamosCargos
        Dim sInteresFactor As String
        Dim oXmlSol As New System.Xml.XmlDocument
        Dim nValor As Double
        Dim nPorcentaje, nRPeriodo, dbSeguro As Double
        '   ESTRUCTURA INICA LA CARTERA HACIA EL FUTURO
        Dim nCapitalInicial = CDec(CapitalSolicitado)
        ' Disabling the resolver stops LoadXml from fetching external DTDs or entities. It applies
        ' only when the stored Administrativos text is loaded, because the other branch replaces
        ' oXmlSol with the document returned by FRNLorrinix.
        oXmlSol.XmlResolver = Nothing
        ' An Administrativos document already set on the object takes priority over the product
        ' definition read through FRNLorrinix, so a stored set of charges gives the same result
        ' each time.
        If gxAdministrativos <> "" Then oXmlSol.LoadXml(gxAdministrativos) Else oXmlSol = oLorrinix.empresa_DProductosxFondo(Me.Producto)
        ' Read once before the loop; only the INTINICIALES rule uses it, choosing between LINEAL,
        ' FINANCIERO and a linear fallback for any other value.
        sInteresFactor = oLorrinix.getConfiguracionCalculoFinanciero()
        '   DETERMINACION DE ADMINISTRATIVOS
        If bInicial Then
            Dim oXmlDoc As New System.Xml.XmlDocument
            oXmlDoc.XmlResolver = Nothing
            ' The charge rules are held as XML text in the Administrativos attribute of the first
            ' /RESPUESTA/row. If the row or the attribute is absent, no charge is added and the
            ' result equals CapitalSolicitado.
            If oXmlSol.SelectSingleNode("/RESPUESTA/row") IsNot Nothing Then
                If oXmlSol.SelectSingleNode("/RESPUESTA/row").Attributes("Administrativos") IsNot Nothing Then
                    oXmlDoc.LoadXml(oXmlSol.SelectSingleNode("/RESPUESTA/row").Attributes("Administrativos").Value)
                    Dim sEstado As String
                    ' nValor and sInclidoC are per-node scratch values; both are reset at the end
                    ' of each iteration so one node's amount or inclusion flag never carries into
                    ' the next.
                    nValor = 0
                    Dim sInclidoC As String = "0"
                    For Each oNodoAdm In oXmlDoc.SelectNodes("/Adms/Adm")

                        ' IncluidoC is optional; when it is absent the flag stays at 0 and the
                        ' computed charge is left out of the capital.
                        If oNodoAdm.Attributes("IncluidoC") IsNot Nothing Then sInclidoC = oNodoAdm.Attributes("IncluidoC").Value

                        ' Metodo is read with no null check, so every Adm node must carry it. Its
                        ' value is compared case-insensitively through ToUpper, and a method that
                        ' matches no Case adds nothing.
                        Select Case oNodoAdm.Attributes("Metodo").Value.ToUpper
                            ' Interest for the incorporation days. When Fijas.xml exists and holds
                            ' a fixed amount for this Solicitud, that amount overrides the
                            ' formula.
                            Case "INTINICIALES"

                                Dim oFijas As New System.Xml.XmlDocument
                                oFijas.XmlResolver = Nothing
                                ' If the file is missing, oFijas stays empty and the lookup below
                                ' finds nothing, so the formula is used.
                                If System.IO.File.Exists("C:\Desarrollo\BD\Fijas.xml") Then oFijas.Load("C:\Desarrollo\BD\Fijas.xml")

                                ' A numeric Valor below 2000 replaces DiasIncorporacion on the
                                ' loan before the interest is computed, so the new day count both
                                ' feeds this charge and persists on the object. Larger or
                                ' non-numeric values keep the current day count.
                                If oNodoAdm.Attributes("Valor") IsNot Nothing Then
                                    If IsNumeric(oNodoAdm.Attributes("Valor").Value) Then
                                        If CDbl(oNodoAdm.Attributes("Valor").Value) < 2000 Then
                                            DiasIncorporacion = oNodoAdm.Attributes("Valor").Value
                                        End If
                                    End If
                                End If

                                ' The XPath is built by concatenating Solicitud, so the ID
                                ' attribute must match its text exactly.
                                If oFijas.SelectSingleNode("FIJAS/SOLICITUD[@ID='" & Solicitud & "']") IsNot Nothing Then
                                    nValor = oFijas.SelectSingleNode("FIJAS/SOLICITUD[@ID='" & Solicitud & "']").Attributes("VALOR").InnerText
                                Else
                                    ' Linear mode prorates the monthly rate by days over a 30-day
                                    ' month: CapitalSolicitado 1,000,000, Interes 2 and 15 days
                                    ' give 1,000,000 × 0.02 × 15 / 30 = 10,000.
                                    If sInteresFactor.Trim().ToUpper() = "LINEAL" Then
                                        nValor = CapitalSolicitado * (Interes / 100) * DiasIncorporacion / 30
                                    ElseIf sInteresFactor.Trim().ToUpper() = "FINANCIERO" Then
                                        ' Compounds the monthly rate into an annual one, (1 +
                                        ' i)^12 − 1; with Interes 2 that is about 0.26824.
                                        Dim dInteresAnual As Double = Math.Pow(Me.gdInteres / 100 + 1, 12) - 1
                                        ' FV with no payments and a negative present value returns
                                        ' CapitalSolicitado × (1 + annual)^(days/360), and
                                        ' subtracting the capital leaves only the interest. With
                                        ' the numbers above, 1,000,000 × 1.02^0.5 − 1,000,000 ≈
                                        ' 9,950.5, slightly below the linear 10,000.
                                        nValor = FV(dInteresAnual, Me.DiasIncorporacion / 360, 0, -CapitalSolicitado) - Me.gdCapitalSolicitado
                                    Else
                                        ' Any mode other than LINEAL or FINANCIERO falls back to
                                        ' the linear formula.
                                        nValor = CapitalSolicitado * (Interes / 100) * DiasIncorporacion / 30
                                    End If
                                End If
                                ' Each rule rounds its amount to loParametros.Decimales before
                                ' adding it, so the capital is a sum of rounded charges rather
                                ' than a rounded sum.
                                nValor = Math.Round(nValor, loParametros.Decimales)
                                If sInclidoC = "1" Then
                                    nCapitalInicial = nCapitalInicial + nValor
                                End If
                            Case "SEGUROSOLICITADO"
                                ' Valor is a per-period factor applied to the requested capital
                                ' over the whole term: 1,000,000 × 0.001 × 12 periods = 12,000.
                                ' Valor must be present and numeric for this rule.
                                nValor = CapitalSolicitado * CDbl(oNodoAdm.Attributes("Valor").Value) * Me.Plazo
                                nValor = Math.Round(nValor, loParametros.Decimales)
                                If sInclidoC = "1" Then
                                    nCapitalInicial = nCapitalInicial + nValor
                                End If
                            Case "DIFTASAVT"
                                ' Pmt with a positive present value returns a negative
                                ' end-of-period payment; negating it gives the periodic
                                ' installment at the loan's own rate.
                                Dim nRPeri As Double = Pmt(Me.Interes / 100, Me.Plazo, CapitalSolicitado, 0, DueDate.EndOfPeriod) * -1
                                ' The total of the installments is scaled by Valor as a percentage
                                ' and by 1.16. CInt rounds Valor to a whole number first, so a
                                ' fractional percentage loses its decimals. Example: installment
                                ' 100,000, 12 periods and Valor 10 give 100,000 × 12 × 0.10 × 1.16
                                ' = 139,200.
                                nValor = nRPeri * Me.Plazo * (CInt(oNodoAdm.Attributes("Valor").Value) / 100) * 1.16
                                nValor = Math.Round(nValor, loParametros.Decimales)
                                If sInclidoC = "1" Then
                                    nCapitalInicial = nCapitalInicial + nValor
                                End If
                            Case "FIJO"
                                ' The charge is the literal Valor amount, independent of capital,
                                ' term and rate.
                                nValor = CDbl(oNodoAdm.Attributes("Valor").Value)
                                nValor = Math.Round(nValor, loParametros.Decimales)
                                If sInclidoC = "1" Then
                                    nCapitalInicial = nCapitalInicial + nValor
                                End If
                            Case "4XMIL"
                                ' Four per thousand of the requested capital: 1,000,000 gives
                                ' 4,000.
                                nValor = CapitalSolicitado * 4 / 1000
                                nValor = Math.Round(nValor, loParametros.Decimales)
                                If sInclidoC = "1" Then
                                    nCapitalInicial = nCapitalInicial + nValor
                                End If
                            ' Present-value difference between installments at the Valor rate and
                            ' at the loan's own rate. The amount is held in dbSeguro instead of
                            ' nValor, and it is 0 when Valor is absent.
                            Case "DIFTASAFZ"
                                dbSeguro = 0
                                If oNodoAdm.Attributes("Valor") IsNot Nothing Then
                                    ' Valor may be written with or without a percent sign; both
                                    ' branches produce the same rate, so 3% and 3 are equivalent.
                                    If oNodoAdm.Attributes("Valor").Value.Contains("%") Then
                                        nPorcentaje = CDec(oNodoAdm.Attributes("Valor").Value.Replace("%", "") / 100)
                                        ' Installment that repays CapitalSolicitado over Plazo at
                                        ' the Valor rate; passing the capital as negative makes
                                        ' the installment positive.
                                        nRPeriodo = Pmt(nPorcentaje, Me.Plazo, Me.CapitalSolicitado * -1, 0)
                                        ' Discounting those installments at Interes and
                                        ' subtracting the capital gives the extra amount. Example:
                                        ' 1,000,000, 12 periods, Valor 3% and Interes 2 give an
                                        ' installment of about 100,462 and a present value at 2%
                                        ' of about 1,062,400, so about 62,400 is added when
                                        ' included. A Valor rate below Interes yields a negative
                                        ' amount.
                                        dbSeguro = PV((Me.Interes / 100), Me.Plazo, nRPeriodo, 0) * -1 - CapitalSolicitado
                                    Else
                                        nPorcentaje = CDec(oNodoAdm.Attributes("Valor").Value) / 100
                                        nRPeriodo = Pmt(nPorcentaje, Me.Plazo, Me.CapitalSolicitado * -1, 0)
                                        dbSeguro = PV((Me.Interes / 100), Me.Plazo, nRPeriodo, 0) * -1 - CapitalSolicitado
                                    End If
                                End If
                                dbSeguro = Math.Round(dbSeguro, loParametros.Decimales)
                                If sInclidoC = "1" Then
                                    nCapitalInicial = nCapitalInicial + dbSeguro
                                End If
                        End Select
                        nValor = 0
                        sInclidoC = "0"
                    Next
                End If
            End If
        Else
            ' Non-initial path: the charges are already valued, so only ADMIN entries with
            ' FinIncluido 1 add their ValorCargo. TipoCargo is trimmed and upper-cased, so spacing
            ' and case do not matter, and an empty list returns CapitalSolicitado.
            For Each oPrestamoCargo In Me.lPrestamosCargosA
                If oPrestamoCargo.FinIncluido = 1 AndAlso oPrestamoCargo.TipoCargo.Trim.ToUpper = "ADMIN" Then
                    nCapitalInicial = nCapitalInicial + CDec(oPrestamoCargo.ValorCargo)
                End If
            Next
        End If
        ' The accumulator is Decimal while the rule amounts are Double, so each addition is
        ' computed as Double and converted back to Decimal on assignment.
        Return nCapitalInicial
    End Function
    ''' <summary>
    ''' Returns the first entry of oPrestamosCargos whose upper-cased Nombre equals the argument.
    ''' The argument itself is not upper-cased, so callers must pass it in upper case or nothing
    ''' matches. Entries with a null Nombre are skipped, and Nothing is returned when no entry
    ''' matches.
    ''' </summary>
    Function buscarCargo(Nombre As String) As PrisaDex.PrestamosCargos
        For Each oPrestamosCargos As PrisaDex.PrestamosCargos In Me.oPrestamosCargos
            If oPrestamosCargos.Nombre IsNot Nothing AndAlso oPrestamosCargos.Nombre.ToUpper = Nombre Then
                Return oPrestamosCargos
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same lookup as buscarCargo, but over lPrestamosCargosA, the list that the non-initial path
    ''' of calcularCapitalInicial sums.
    ''' </summary>
    Function buscarCargoMigr(Nombre As String) As PrisaDex.PrestamosCargos
        For Each oPrestamosCargos As PrisaDex.PrestamosCargos In Me.lPrestamosCargosA
            If oPrestamosCargos.Nombre IsNot Nothing AndAlso oPrestamosCargos.Nombre.ToUpper = Nombre Then
                Return oPrestamosCargos
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Removes only the first entry whose upper-cased Nombre equals the argument; later duplicates
    ''' stay in the list.
    ''' </summary>
    Sub deleteCargo(Nombre As String)
        For Each oPrestamosCargos As PrisaDex.PrestamosCargos In Me.oPrestamosCargos
            If oPrestamosCargos.Nombre IsNot Nothing AndAlso oPrestamosCargos.Nombre.ToUpper = Nombre Then
                ' Returning right after Remove is required, because advancing a For Each
                ' enumerator over a list that has just been changed throws.
                Me.oPrestamosCargos.Remove(oPrestamosCargos)
                Return
            End If
        Next
    End Sub
    ''' <summary>
    ''' Copies the loan's data field by field. IdLorrinix, Condiciones, the Administrativos XML and
    ''' the active-user fields are not copied. A later calcularCapitalInicial on this object
    ''' therefore uses its own values for those.
    ''' </summary>
    Sub CopiarPrestamo(lObject As PRSTSM)
        Me.SaldoDesembolsado = lObject.SaldoDesembolsado
        Me.gsNDoc = lObject.NDoc
        Me.gsTDoc = lObject.TDoc
        Me.gsConceptos = lObject.Conceptos
        Me.gsDescripcion = lObject.Descripcion
        Me.gsIdTipoPrestamo = lObject.IdTipoPrestamo
        Me.gddFechaCreacion = lObject.FechaCreacion
        Me.gddFechaInicial = lObject.FechaInicial
        Me.gddFechaDesembolso = lObject.FechaDesembolso

        Me.giPlazo = lObject.Plazo
        Me.SaldoDesembolsado = lObject.SaldoDesembolsado

        Me.gsIdEstado = lObject.IdEstado
        Me.gsEstadoPago = lObject.EstadoPago
        Me.glDiasVencidos = lObject.DiasVencidos
        Me.gsSolidarios = lObject.Solidarios
        Me.gdCtivo = lObject.Ctivo
        Me.gsEmpresa = lObject.Empresa
        Me.gsAsociado1 = lObject.Asociado1
        Me.gsAsociado2 = lObject.Asociado2
        Me.gsAsociado3 = lObject.Asociado3
        Me.gsSubEstado = lObject.SubEstado
        Me.SubEstadoPR = lObject.SubEstadoPR
        Me.gsPGCodigo = lObject.PGCodigo
        Me.gsOFCodigo = lObject.OFCodigo
        Me.gsKAsociada = lObject.KAsociada
        Me.gsComercial = lObject.Comercial
        Me.gsIdPrestamo = lObject.IdPrestamo
        Me.gsNoPrestamo = lObject.NoPrestamo
        Me.gsNombre = lObject.Nombre
        Me.gsTDocFondeador = lObject.gsTDocFondeador
        Me.gsNDocFondeador = lObject.gsNDocFondeador
        Me.gsTDocPagaduria = lObject.gsTDocPagaduria
        Me.gsNDocPagaduria = lObject.gsNDocPagaduria
        Me.NDocEmpresa = lObject.NDocEmpresa
        Me.TDocEmpresa = lObject.TDocEmpresa
        ' gsProducto is what calcularCapitalInicial uses to fetch the product definition when no
        ' Administrativos text is set.
        Me.gsProducto = lObject.gsProducto
        Me.gsPagaduria = lObject.Pagaduria
        ' Capital and rate are copied through their fields, so a later calcularCapitalInicial on
        ' this object starts from the source loan's requested amount and rate.
        Me.gdCapitalInicial = lObject.gdCapitalInicial
        Me.gdCapitalSolicitado = lObject.gdCapitalSolicitado
        Me.gdInteres = lObject.gdInteres
        Me.SaldoInicial = lObject.SaldoInicial
        Me.gsSolicitud = lObject.gsSolicitud
        Me.gsParametros = lObject.gsParametros
        ' The day count is copied too, so the initial-interest formulas see the source's value
        ' unless an INTINICIALES Valor replaces it.
        Me.giDiasIncorporacion = lObject.giDiasIncorporacion
        Me.gsMetodoIncorporacion = lObject.gsMetodoIncorporacion
        Me.PRSTMSSALDOS = lObject.PRSTMSSALDOS


        ' Both charge lists are assigned from the source's PrestamosCargosA. After the copy,
        ' buscarCargo, buscarCargoMigr and deleteCargo all operate on those entries rather than on
        ' any list this object held before.
        Me.lPrestamosCargosA = lObject.PrestamosCargosA
        Me.oPrestamosCargos = lObject.PrestamosCargosA
        Me.PRSTMSCC = lObject.PRSTMSCC
        Me.IMora = lObject.IMora
        Me.IdCuentaOrden = lObject.IdCuentaOrden
        Me.gsTipoAmortizacion = lObject.gsTipoAmortizacion
        Me.Impuestos = lObject.Impuestos
        Me.giMetodologiaPagoFond = lObject.giMetodologiaPagoFond
        Me.gsCuentaRecaudoFond = lObject.gsCuentaRecaudoFond

    End Sub

#End Region
#Region "PROPIEDADES"
    Property TDUsuarioActivo As String
        Get
            Return sTDUsuarioActivo
        End Get
        Set(value As String)
            sTDUsuarioActivo = value
        End Set
    End Property
    Property NDUsuarioActivo As String
        Get
            Return sNDUsuarioActivo
        End Get
        Set(value As String)
            sNDUsuarioActivo = value
        End Set
    End Property
    Property UrlStorage As String
        Get
            Return sUrlStorage
        End Get
        Set(value As String)
            sUrlStorage = value
        End Set
    End Property
    ''' <summary>
    ''' IdLorrinix and IdKatios both read and write gsIdLorrinix. Only IdLorrinix is emitted as an
    ''' XML attribute, so the value appears once in serialized output.
    ''' </summary>
    <Xml.Serialization.XmlAttribute("IdLorrinix")> <DataMember()>
    Public Property IdLorrinix As String
        Get
            Return gsIdLorrinix
        End Get
        Set(value As String)
            gsIdLorrinix = value
        End Set
    End Property
    <Xml.Serialization.XmlIgnore()>
    Public Property IdKatios As String
        Get
            Return gsIdLorrinix
        End Get
        Set(value As String)
            gsIdLorrinix = value
        End Set
    End Property
    <Runtime.Serialization.DataMember()> <Xml.Serialization.XmlAttribute("Solicitud")>
    Public Property Solicitud As String
        Get
            Return gsSolicitud
        End Get
        Set(value As String)
            gsSolicitud = value
        End Set
    End Property
    <Xml.Serialization.XmlAttribute("Comercial")> <DataMember()>
    Public Property Comercial As String
        Get
            Return gsComercial
        End Get
        Set(value As String)
            gsComercial = value
        End Set
    End Property
    <Xml.Serialization.XmlAttribute("KAsociada")> <DataMember()>
    Public Property KAsociada As String
        Get
            Return gsKAsociada
        End Get
        Set(value As String)
            gsKAsociada = value
        End Set
    End Property
    <Xml.Serialization.XmlAttribute("OFCodigo")> <DataMember()>
    Public Property OFCodigo As Decimal
        Get
            Return gsOFCodigo
        End Get
        Set(value As Decimal)
            gsOFCodigo = value
        End Set
    End Property
    <Xml.Serialization.XmlAttribute("PGCodigo")> <DataMember()>
    Public Property PGCodigo As String
        Get
            Return gsPGCodigo
        End Get
        Set(value As String)
            gsPGCodigo = value
        End Set
    End Property
    ''' <summary>
    ''' SubEstadoPR maps gsSubEstadoPrestamo and serializes under the attribute name SubEstado,
    ''' while the SubEstado property below uses SubEstadoA. The attribute names, not the property
    ''' names, decide which field an XML value lands in.
    ''' </summary>
    <DataMember()> <Xml.Serialization.XmlAttribute("SubEstado")>
    Public Property SubEstadoPR As String
        Get
            Return gsSubEstadoPrestamo
        End Get
        Set(value As String)
            gsSubEstadoPrestamo = value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("SubEstadoA")>
    Public Property SubEstado As String
        Get
            Return gsSubEstado
        End Get
        Set(value As String)
            gsSubEstado = value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("Asociado1")>
    Public Property Asociado1 As String
        Get
            Return gsAsociado1
        End Get
        Set(value As String)
            gsAsociado1 = value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("Asociado2")>
    Public Property Asociado2 As String
        Get
            Return gsAsociado2
        End Get
        Set(value As String)
            gsAsociado2 = value
        End Set
    End Property
    <Xml.Serialization.XmlAttribute("Asociado3")> <DataMember()>
    Public Property Asociado3 As String
        Get
            Return gsAsociado3
        End Get
        Set(value As String)
            gsAsociado3 = value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("Empresa")>
    Public Property Empresa As String
        Get
            Return gsEmpresa
        End Get
        Set(value As String)
            gsEmpresa = value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("Ctivo")>
    Public Property Ctivo As Decimal
        Get
            Return gdCtivo
        End Get
        Set(value As Decimal)
            gdCtivo = value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("Solidarios")>
    Public Property Solidarios As String
        Get
            Return gsSolidarios
        End Get
        Set(value As String)
            gsSolidarios = value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("Conceptos")>
    Public Property Conceptos As String
        Get
            Return gsConceptos
        End Get
        Set(value As String)
            gsConceptos = value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("Condiciones")>
    Public Property Condiciones As String
        Get
            Return gsCondiciones
        End Get
        Set(value As String)
            gsCondiciones = value
        End Set
    End Property
    <Xml.Serialization.XmlAttribute("IdEstado")> <DataMember()>
    Public Property IdEstado() As String
        Get
            Return gsIdEstado
        End Get
        Set(ByVal Value As String)
            gsIdEstado = Value
        End Set
    End Property
    ''' <summary>
    ''' The attribute is written in lower case as estadopago; XML attribute matching is
    ''' case-sensitive, so serialized input must use that exact spelling.
    ''' </summary>
    <DataMember()> <Xml.Serialization.XmlAttribute("estadopago")>
    Public Property EstadoPago() As String
        Get
            Return gsEstadoPago
        End Get
        Set(ByVal Value As String)
            gsEstadoPago = Value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("DiasVencidos")>
    Public Property DiasVencidos() As Long
        Get
            Return glDiasVencidos
        End Get
        Set(ByVal Value As Long)
            glDiasVencidos = Value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("Plazo")>
    Public Property Plazo() As Integer
        Get
            Return giPlazo
        End Get
        Set(ByVal Value As Integer)
            giPlazo = Value
        End Set
    End Property
    <Xml.Serialization.XmlAttribute("Descripcion")> <DataMember()>
    Public Property Descripcion() As String
        Get
            Return gsDescripcion
        End Get
        Set(ByVal Value As String)
            gsDescripcion = Value
        End Set
    End Property
    <Xml.Serialization.XmlAttribute("IdTipoPrestamo")> <DataMember()>
    Public Property IdTipoPrestamo() As String
        Get
            Return gsIdTipoPrestamo
        End Get
        Set(ByVal Value As String)
            gsIdTipoPrestamo = Value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("NDoc")>
    Public Property NDoc() As String
        Get
            Return gsNDoc
        End Get
        Set(ByVal Value As String)
            gsNDoc = Value
        End Set
    End Property
    <Xml.Serialization.XmlAttribute("FechaCreacion")> <DataMember()>
    Public Property FechaCreacion() As Date
        Get
            Return gddFechaCreacion
        End Get
        Set(ByVal Value As Date)
            gddFechaCreacion = Value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("FechaInicial")>
    Public Property FechaInicial() As Date
        Get
            Return gddFechaInicial
        End Get
        Set(ByVal Value As Date)
            gddFechaInicial = Value
        End Set
    End Property
    ''' <summary>
    ''' Also written by calcularCapitalInicial when an INTINICIALES rule supplies a numeric Valor
    ''' below 2000.
    ''' </summary>
    <DataMember()> <Xml.Serialization.XmlAttribute("DiasIncorporacion")>
    Public Property DiasIncorporacion() As Integer
        Get
            Return giDiasIncorporacion
        End Get
        Set(ByVal Value As Integer)
            giDiasIncorporacion = Value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("MetodoIncorporacion")>
    Public Property MetodoIncorporacion() As String
        Get
            Return gsMetodoIncorporacion
        End Get
        Set(ByVal Value As String)
            gsMetodoIncorporacion = Value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("FechaDesembolso")>
    Public Property FechaDesembolso() As Date
        Get
            Return gddFechaDesembolso
        End Get
        Set(ByVal Value As Date)
            gddFechaDesembolso = Value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("TDoc")>
    Public Property TDoc() As String
        Get
            Return gsTDoc
        End Get
        Set(ByVal Value As String)
            gsTDoc = Value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("Parametros")>
    Public Property Parametros() As String
        Get
            Return gsParametros
        End Get
        Set(ByVal Value As String)
            gsParametros = Value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("Interes")> <DataMember()>
    Public Property Interes() As Double
        Get
            Return gdInteres
        End Get
        Set(ByVal Value As Double)
            gdInteres = Value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("CapitalInicial")>
    Public Property CapitalInicial() As Double
        Get
            Return gdCapitalInicial
        End Get
        Set(ByVal Value As Double)
            gdCapitalInicial = Value
        End Set
    End Property
    ''' <summary>
    ''' This is the starting value of calcularCapitalInicial and the base of its capital-based
    ''' charge rules.
    ''' </summary>
    <DataMember()> <Xml.Serialization.XmlAttribute("CapitalSolicitado")>
    Public Property CapitalSolicitado() As Double
        Get
            Return gdCapitalSolicitado
        End Get
        Set(ByVal Value As Double)
            gdCapitalSolicitado = Value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("Producto")>
    Public Property Producto() As String
        Get
            Return gsProducto
        End Get
        Set(ByVal Value As String)
            gsProducto = Value
        End Set
    End Property
    ''' <summary>
    ''' The XML attribute is spelled NDocForndedador; that text, not the property name, is what
    ''' serialized data must carry.
    ''' </summary>
    <Xml.Serialization.XmlAttribute("NDocForndedador")> <DataMember()>
    Public Property NDocFondeador() As String
        Get
            Return gsNDocFondeador
        End Get
        Set(ByVal Value As String)
            gsNDocFondeador = Value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("TDocFondeador")>
    Public Property TDocFondeador() As String
        Get
            Return gsTDocFondeador
        End Get
        Set(ByVal Value As String)
            gsTDocFondeador = Value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("NDocPagaduria")>
    Public Property NDocPagaduria() As String
        Get
            Return gsNDocPagaduria
        End Get
        Set(ByVal Value As String)
            gsNDocPagaduria = Value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("TDocPagaduria")>
    Public Property TDocPagaduria() As String
        Get
            Return gsTDocPagaduria
        End Get
        Set(ByVal Value As String)
            gsTDocPagaduria = Value
        End Set
    End Property
    ''' <summary>
    ''' Serialized as a child element rather than an attribute, because it holds a PrestamosSdos
    ''' object.
    ''' </summary>
    <DataMember()> <Xml.Serialization.XmlElement("PRSTMSSALDOS")>
    Public Property PRSTMSSALDOS() As PrestamosSdos
        Get
            Return goPSaldos
        End Get
        Set(ByVal Value As PrestamosSdos)
            goPSaldos = Value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("IdCuentaOrden")>
    Public Property IdCuentaOrden() As String
        Get
            Return gsIdCuentaOrden
        End Get
        Set(ByVal Value As String)
            gsIdCuentaOrden = Value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("IdPrestamo")>
    Public Property IdPrestamo() As String
        Get
            Return gsIdPrestamo
        End Get
        Set(ByVal Value As String)
            gsIdPrestamo = Value
        End Set
    End Property
    <Xml.Serialization.XmlAttribute("NoPrestamo")> <DataMember()>
    Public Property NoPrestamo() As String
        Get
            Return gsNoPrestamo
        End Get
        Set(ByVal Value As String)
            gsNoPrestamo = Value
        End Set
    End Property
    <DataMember()> <Xml.Serialization.XmlAttribute("Nombre")>
    Public Property Nombre() As String
        Get
            Return gsNombre
        End Get
        Set(ByVal Value As String)
            gsNombre = Value
        End Set
    End Property
    ''' <summary>
    ''' Serializes the charge's IntervalosCargos with XmlSerializer, then rewraps the items under an
    ''' INTERVALO root with upper-cased element names. Any exception, including a null charge or
    ''' list, returns an empty string instead of propagating.
    ''' </summary>
    Function getXMLPrstmsIntervalo(inpPrestamoCargo As PrisaDex.PrestamosCargos) As String
        Try
            Dim oXmlDoc As New System.Xml.XmlDocument, ser As System.Xml.Serialization.XmlSerializer

            ser = New System.Xml.Serialization.XmlSerializer(GetType(List(Of PrisaDex.PrstmsCargoIntervalo)))

            'Write the Xml into a MemoryStream
            Using ms As New System.IO.MemoryStream()
                ser.Serialize(ms, inpPrestamoCargo.IntervalosCargos)
                ms.Flush()
                ' Rewinding is required because Serialize leaves the position at the end and Load
                ' reads from the current position.
                ms.Seek(0, System.IO.SeekOrigin.Begin)
                oXmlDoc.Load(ms)
            End Using
            ' InnerXml drops the serializer's own root element and keeps only the items. The
            ' Replace is plain text, so it renames opening and closing tags alike and also changes
            ' that text wherever else it appears in the XML.
            oXmlDoc.LoadXml("<INTERVALO>" & oXmlDoc.DocumentElement.InnerXml.Replace("PrstmsCargoIntervalo", "PRSTMSCARGOINTERVALO") & "</INTERVALO>")
            Return oXmlDoc.OuterXml
        Catch ex As Exception
            Return ""
        End Try
    End Function
#End Region
End Class
