' Carries the data for one item as a set of properties, each stored in a private field, and adds
' one calculation of a fixed periodic instalment. Every property has both an XmlAttribute and a
' DataMember attribute. As a result, XmlSerializer writes each one as an attribute of a DPTitulos
' root element, and DataContractSerializer includes it under the property name. CalculoCuotaFija
' reads no instance state; it works only on its arguments. It can also write a recomputed rate
' back through its ByRef rate argument. No constructor is declared, so the implicit parameterless
' one that both serializers need is present.
Imports System.Xml.Serialization 
Imports System.Runtime.Serialization
<Serializable()> _
 <DataContract> _
<XmlRoot("DPTitulos")> _
Public Class DPTitulos
    ''' <summary>
    ''' Each property wraps one private field. Because of the Serializable attribute, binary
    ''' serialization uses these field names, so renaming a field changes that format even though
    ''' the XML and data-contract names come from the attributes on the properties.
    ''' </summary>
    Private gsTDocumento As String
    <DataMember> _
    <XmlAttribute("TDocumento")> _
    Public Property TDocumento() As String
        Get
            Return gsTDocumento
        End Get
        Set(ByVal value As String)
            gsTDocumento = value
        End Set
    End Property
    Private gsNoCheque As String
    <DataMember> _
    <XmlAttribute("NoCheque")> _
    Public Property NoCheque() As String
        Get
            Return gsNoCheque
        End Get
        Set(ByVal value As String)
            gsNoCheque = value
        End Set
    End Property

    ''' <summary>
    ''' DateTime properties are written as XML attributes in xs:dateTime text form. An unset field
    ''' holds DateTime.MinValue and is written as that value rather than omitted.
    ''' </summary>
    Private gdFEmisionC As DateTime
    <DataMember> _
    <XmlAttribute("FEmisionC")> _
    Public Property FEmisionC() As DateTime
        Get
            Return gdFEmisionC
        End Get
        Set(ByVal value As DateTime)
            gdFEmisionC = value
        End Set
    End Property

    Private gdFVencimiento As DateTime
    <DataMember> _
    <XmlAttribute("FVencimiento")> _
    Public Property FVencimiento() As DateTime
        Get
            Return gdFVencimiento
        End Get
        Set(ByVal value As DateTime)
            gdFVencimiento = value
        End Set
    End Property
    Private gdFVencimientoC As DateTime
    <DataMember> _
    <XmlAttribute("FVencimientoC")> _
    Public Property FVencimientoC() As DateTime
        Get
            Return gdFVencimientoC
        End Get
        Set(ByVal value As DateTime)
            gdFVencimientoC = value
        End Set
    End Property

    ''' <summary>
    ''' Both bank fields are declared together, but each has its own property below, and the
    ''' serialized names come from those properties.
    ''' </summary>
    Private gsBanco As String
    Private gsCodBanco As String
    <XmlAttribute("CodBanco")> _
 <DataMember> _
    Public Property CodBanco() As String
        Get
            Return gsCodBanco
        End Get
        Set(ByVal value As String)
            gsCodBanco = value
        End Set
    End Property
    <XmlAttribute("Banco")> _
  <DataMember> _
    Public Property Banco() As String
        Get
            Return gsBanco
        End Get
        Set(ByVal value As String)
            gsBanco = value
        End Set
    End Property
    Private gsCuentaB As String
    <XmlAttribute("CuentaB")> _
 <DataMember> _
    Public Property CuentaB() As String
        Get
            Return gsCuentaB
        End Get
        Set(ByVal value As String)
            gsCuentaB = value
        End Set
    End Property


    ''' <summary>
    ''' The field is Double while the property is Decimal, so the setter converts to Double and the
    ''' getter converts back, and values pass through Double precision. VCompra, InteresKI, Interes,
    ''' AbonoK, XMil, VDesembolso, FReserva, FReserva2 and VNegociado follow the same pattern.
    ''' </summary>
    Private gdValorTitulo As Double
    <DataMember> _
    <XmlAttribute("ValorTitulo")> _
    Public Property ValorTitulo() As Decimal
        Get
            Return gdValorTitulo
        End Get
        Set(ByVal value As Decimal)
            gdValorTitulo = value
        End Set
    End Property
    Private giCuota As Integer
    <DataMember> _
    <XmlAttribute("Cuota")> _
    Public Property Cuota() As Integer
        Get
            Return giCuota
        End Get
        Set(ByVal value As Integer)
            giCuota = value
        End Set
    End Property
    Private giDiasCompra As Integer
    <DataMember> _
    <XmlAttribute("DiasCompra")> _
    Public Property DiasCompra() As Integer
        Get
            Return giDiasCompra
        End Get
        Set(ByVal value As Integer)
            giDiasCompra = value
        End Set
    End Property
    Private gdVCompra As Double
    <DataMember> _
    <XmlAttribute("VCompra")> _
    Public Property VCompra() As Decimal
        Get
            Return gdVCompra
        End Get
        Set(ByVal value As Decimal)
            gdVCompra = value
        End Set
    End Property
    Private gbVendido As Boolean
    <DataMember> _
    <XmlAttribute("Vendido")> _
    Public Property Vendido() As Boolean
        Get
            Return gbVendido
        End Get
        Set(ByVal value As Boolean)
            gbVendido = value
        End Set
    End Property
    Private gbComprado As Boolean
    <DataMember> _
    <XmlAttribute("Comprado")> _
    Public Property Comprado() As Boolean
        Get
            Return gbComprado
        End Get
        Set(ByVal value As Boolean)
            gbComprado = value
        End Set
    End Property
    Private giDiasVenta As Integer
    <DataMember> _
    <XmlAttribute("DiasVenta")> _
    Public Property DiasVenta() As Integer
        Get
            Return giDiasVenta
        End Get
        Set(ByVal value As Integer)
            giDiasVenta = value
        End Set
    End Property
    Private gdInteresKI As Double
    <DataMember> _
    <XmlAttribute("InteresKI")> _
    Public Property InteresKI() As Decimal
        Get
            Return gdInteresKI
        End Get
        Set(ByVal value As Decimal)
            gdInteresKI = value
        End Set
    End Property
    Private gdInteres As Double
    <DataMember> _
    <XmlAttribute("Interes")> _
    Public Property Interes() As Decimal
        Get
            Return gdInteres
        End Get
        Set(ByVal value As Decimal)
            gdInteres = value
        End Set
    End Property

    Private gdAbonoK As Double

    <DataMember> _
    <XmlAttribute("AbonoK")> _
    Public Property AbonoK() As Decimal
        Get
            Return gdAbonoK
        End Get
        Set(ByVal value As Decimal)
            gdAbonoK = value
        End Set
    End Property
    Private gdXMil As Double

    <DataMember> _
    <XmlAttribute("XMil")> _
    Public Property XMil() As Decimal
        Get
            Return gdXMil
        End Get
        Set(ByVal value As Decimal)
            gdXMil = value
        End Set
    End Property
    Private gdVDesembolso As Double

    <DataMember> _
    <XmlAttribute("VDesembolso")> _
    Public Property VDesembolso() As Decimal
        Get
            Return gdVDesembolso
        End Get
        Set(ByVal value As Decimal)
            gdVDesembolso = value
        End Set
    End Property
    Private gdFReserva As Double

    <DataMember> _
    <XmlAttribute("FReserva")> _
    Public Property FReserva() As Decimal
        Get
            Return gdFReserva
        End Get
        Set(ByVal value As Decimal)
            gdFReserva = value
        End Set
    End Property
    Private gdFReserva2 As Double

    <DataMember> _
    <XmlAttribute("FReserva2")> _
    Public Property FReserva2() As Decimal
        Get
            Return gdFReserva2
        End Get
        Set(ByVal value As Decimal)
            gdFReserva2 = value
        End Set
    End Property
    Private gdVNegociado As Double

    <DataMember> _
    <XmlAttribute("VNegociado")> _
    Public Property VNegociado() As Decimal
        Get
            Return gdVNegociado
        End Get
        Set(ByVal value As Decimal)
            gdVNegociado = value
        End Set
    End Property
    Private gsTipoF As String
    <DataMember> _
    <XmlAttribute("TipoF")> _
    Public Property TipoF() As String
        Get
            Return gsTipoF
        End Get
        Set(ByVal value As String)
            gsTipoF = value
        End Set
    End Property
    ''' <summary>
    ''' Capital, Seguro, CapitalVencimiento and Costos are Double in both field and property, so no
    ''' conversion happens on get or set.
    ''' </summary>
    Private gdCapital As Double
    <DataMember> _
    <XmlAttribute("Capital")> _
    Public Property Capital() As Double
        Get
            Return gdCapital
        End Get
        Set(ByVal value As Double)
            gdCapital = value
        End Set
    End Property
    Private gdSeguro As Double
    <DataMember> _
    <XmlAttribute("Seguro")> _
    Public Property Seguro() As Double
        Get
            Return gdSeguro
        End Get
        Set(ByVal value As Double)
            gdSeguro = value
        End Set
    End Property

    Private gdCapitalVencimiento As Double
    <DataMember> _
      <XmlAttribute("CapitalVencimiento")> _
    Public Property CapitalVencimiento() As Double
        Get
            Return gdCapitalVencimiento
        End Get
        Set(ByVal value As Double)
            gdCapitalVencimiento = value
        End Set
    End Property


    ''' <summary>
    ''' Unlike most amounts here, both the field and the property are Decimal.
    ''' </summary>
    Private gdAnualizado As Decimal
    <DataMember> _
     <XmlAttribute("Anualizado")> _
    Public Property Anualizado() As Decimal
        Get
            Return gdAnualizado
        End Get
        Set(ByVal value As Decimal)
            gdAnualizado = value
        End Set
    End Property
    Private gdCostos As Double
    <DataMember> _
    <XmlAttribute("Costos")> _
    Public Property Costos() As Double
        Get
            Return gdCostos
        End Get
        Set(ByVal value As Double)
            gdCostos = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the fixed instalment that repays idValor over iiPlazo periods at idInteres percent
    ''' per period, using valor * i * (1+i)^n / ((1+i)^n - 1) with i = idInteres / 100. When iiAprox
    ''' is 1 to 3, the instalment is rounded to a multiple of 10^iiAprox. The ByRef idInteres is
    ''' then overwritten with the rate that the rounded instalment implies, so the caller's variable
    ''' changes.
    ''' </summary>
    Public Function CalculoCuotaFija(ByVal idValor As Double, ByRef idInteres As Double, ByVal iiPlazo As Integer, ByVal iiAprox As Integer) As Double
        Dim vlDblValorCuota As Double = 0
        Dim lsEntero As String
        Dim ldblDecimal As Decimal
        Dim vlDblValor As Double
        Dim ldblInteres As Double
        Dim lsStgDecimal As String
        Dim iiFactor As Decimal
        ldblInteres = 0
        iiFactor = 0
        vlDblValorCuota = 0
        ' With a rate of zero or less nothing is computed: vlDblValor keeps its default of 0, the
        ' function returns 0, and idInteres is left as passed.
        If idInteres > 0 Then
            ' Math.Pow returns Double, which is stored in the Decimal iiFactor and converted back
            ' for the next line. Example: idValor 1,000,000, idInteres 2, iiPlazo 12 gives a
            ' factor of 1.02^12 ≈ 1.268242 and an instalment of 1,000,000 * 0.02 * 1.268242 /
            ' 0.268242 ≈ 94,559.60.
            iiFactor = Math.Pow(1 + idInteres / 100, iiPlazo)
            vlDblValor = idValor * (idInteres / 100) * Convert.ToDouble(iiFactor) / (Convert.ToDouble(iiFactor - 1))
            vlDblValorCuota = vlDblValor
            ' Only 1, 2 or 3 round to tens, hundreds or thousands. Other nonzero values skip this
            ' block and reach only the whole-number rounding at the end.
            If iiAprox > 0 And iiAprox < 4 Then
                ' The custom format turns the instalment into a whole-number string without
                ' separators, so 94,559.60 becomes "94560". The last iiAprox digits are then split
                ' off as the part to round.
                lsStgDecimal = Format(vlDblValor, "#########")
                lsEntero = Strings.Left(lsStgDecimal, lsStgDecimal.Length - iiAprox)
                lsStgDecimal = Strings.Right(lsStgDecimal, iiAprox)
                ldblDecimal = CType(lsStgDecimal, Double) / (Math.Pow(10, iiAprox))
                ' The comparison is strictly greater than one half. With iiAprox 2, "94560" yields
                ' 0.60 and rounds up to (945 + 1) * 100 = 94,600, while a remainder of exactly
                ' 0.50 rounds down.
                If Convert.ToDouble(ldblDecimal) > 0.5 Then
                    vlDblValor = (CType(lsEntero, Double) + 1) * Math.Pow(10, iiAprox)
                Else
                    vlDblValor = CType(lsEntero, Double) * Math.Pow(10, iiAprox)
                End If

                If idInteres > 0 Then
                    ' Rate solves for the periodic rate at which iiPlazo payments of the rounded
                    ' instalment, negated as an outflow, repay idValor. For 94,600 it gives a
                    ' value a little above 0.02.
                    ldblInteres = Rate(iiPlazo, vlDblValor * -1, idValor)
                Else
                    ldblInteres = 0
                End If
                ' The rate is converted back to percent and rounded to six decimals before it
                ' reaches the caller through the ByRef argument.
                idInteres = Math.Round(ldblInteres * 100, 6)
            End If
        End If
        ' iiAprox 0 keeps two decimals, 94,559.60 in the example. Any other value rounds to a
        ' whole number, which leaves an already rounded multiple of 10^iiAprox such as 94,600
        ' unchanged.
        If iiAprox = 0 Then
            vlDblValor = Math.Round(vlDblValor, 2)
        Else
            vlDblValor = Math.Round(vlDblValor, 0)
        End If
        Return vlDblValor
    End Function
    ''' <summary>
    ''' As an auto-implemented property, it has a generated backing field. It is serialized as the
    ''' Fianza attribute and data member like the explicit properties.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("Fianza")> Public Property Fianza As Decimal
End Class
