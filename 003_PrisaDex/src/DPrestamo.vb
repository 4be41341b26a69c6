' Carries a set of document, bank, amount, date and flag values for transport, with no methods of
' its own. Every property is a plain get/set over one private field and has both an XmlAttribute
' and a DataMember. XmlSerializer therefore writes each one as an attribute of a DPRESTAMO root
' element, and DataContractSerializer includes it under the property name. Many property names
' match those of DPTitulos, but the two classes share no base type, so values move between them
' only by copying property by property. New instances start with Nothing strings, zero numbers,
' False and DateTime.MinValue.
Imports System.Xml.Serialization 
Imports System.Runtime.Serialization
<Serializable()> _
<XmlRoot("DPRESTAMO")> _
 <DataContract> _
Public Class DPrestamo

    ''' <summary>
    ''' Because of the Serializable attribute, binary serialization stores these private fields by
    ''' name. Renaming a field changes that format, while the XML and data-contract names, which
    ''' come from the property attributes, stay the same.
    ''' </summary>
    Private gsTDocumento As String
    ''' <summary>
    ''' None of the DataMember attributes sets an Order, so DataContractSerializer writes the
    ''' members alphabetically by name and declaration order has no effect.
    ''' </summary>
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
    ''' DateTime attributes are written in xs:dateTime text form. An unset value is written as
    ''' DateTime.MinValue rather than omitted.
    ''' </summary>
    Private gdFVencimiento As DateTime
    <XmlAttribute("FVencimiento")> _
    <DataMember> _
    Public Property FVencimiento() As DateTime
        Get
            Return gdFVencimiento
        End Get
        Set(ByVal value As DateTime)
            gdFVencimiento = value
        End Set
    End Property
    ''' <summary>
    ''' The two bank fields are declared together, but each has a separate property below that
    ''' supplies its serialized name.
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
    <DataMember> _
    <XmlAttribute("Banco")> _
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
    ''' The property is Decimal over a Double field, so every set converts to Double and every get
    ''' converts back. Interes, InteresKI, AbonoK, XMil, VDesembolso, FReserva, FReserva2,
    ''' VNegociado, Costos, Ingresos and Tasa follow the same pattern.
    ''' </summary>
    Private gdValor As Double
    <DataMember> _
    <XmlAttribute("Valor")> _
    Public Property Valor() As Decimal
        Get
            Return gdValor
        End Get
        Set(ByVal value As Decimal)
            gdValor = value
        End Set
    End Property
    Private giDias As Integer
    <XmlAttribute("Dias")> _
 <DataMember> _
    Public Property Dias() As Integer
        Get
            Return giDias
        End Get
        Set(ByVal value As Integer)
            giDias = value
        End Set
    End Property
    Private gdInteres As Double
    ''' <summary>
    ''' Whether XmlAttribute comes before or after DataMember on a property makes no difference;
    ''' both apply either way.
    ''' </summary>
    <XmlAttribute("Interes")> _
   <DataMember> _
    Public Property Interes() As Decimal
        Get
            Return gdInteres
        End Get
        Set(ByVal value As Decimal)
            gdInteres = value
        End Set
    End Property
    Private gdInteresKI As Double
    Private gdAbonoK As Double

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
    <XmlAttribute("AbonoK")> _
<DataMember> _
    Public Property AbonoK() As Decimal
        Get
            Return gdAbonoK
        End Get
        Set(ByVal value As Decimal)
            gdAbonoK = value
        End Set
    End Property
    Private gdXMil As Double
    <XmlAttribute("XMil")> _
  <DataMember> _
    Public Property XMil() As Decimal
        Get
            Return gdXMil
        End Get
        Set(ByVal value As Decimal)
            gdXMil = value
        End Set
    End Property
    Private gdVDesembolso As Double

    <XmlAttribute("VDesembolso")> _
<DataMember> _
    Public Property VDesembolso() As Decimal
        Get
            Return gdVDesembolso
        End Get
        Set(ByVal value As Decimal)
            gdVDesembolso = value
        End Set
    End Property

    ''' <summary>
    ''' When a string property is Nothing, XmlSerializer writes no attribute for it, and reading
    ''' that XML back leaves the property as Nothing. This applies to TDocOrigen, NDocOrigen and the
    ''' other string properties.
    ''' </summary>
    Private gsTDocOrigen As String
    <XmlAttribute("TDocOrigen")> _
 <DataMember> _
    Public Property TDocOrigen() As String
        Get
            Return gsTDocOrigen
        End Get
        Set(ByVal value As String)
            gsTDocOrigen = value
        End Set
    End Property
    Private gsNDocOrigen As String
    <XmlAttribute("NDocOrigen")> _
<DataMember> _
    Public Property NDocOrigen() As String
        Get
            Return gsNDocOrigen
        End Get
        Set(ByVal value As String)
            gsNDocOrigen = value
        End Set
    End Property
    Private gdFReserva As Double

    <XmlAttribute("FReserva")> _
  <DataMember> _
    Public Property FReserva() As Decimal
        Get
            Return gdFReserva
        End Get
        Set(ByVal value As Decimal)
            gdFReserva = value
        End Set
    End Property
    Private gdFReserva2 As Double
    <XmlAttribute("FReserva2")> _
<DataMember> _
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
    ''' <summary>
    ''' Here Costos is Decimal over a Double field, while DPTitulos.Costos is Double throughout.
    ''' Copying between the two classes therefore crosses a Decimal/Double conversion.
    ''' </summary>
    Private gdCostos As Double
    <DataMember> _
    <XmlAttribute("Costos")> _
Public Property Costos() As Decimal
        Get
            Return gdCostos
        End Get
        Set(ByVal value As Decimal)
            gdCostos = value
        End Set
    End Property
    Private gdIngresos As Double
    <DataMember> _
    <XmlAttribute("Ingresos")> _
Public Property Ingresos() As Decimal
        Get
            Return gdIngresos
        End Get
        Set(ByVal value As Decimal)
            gdIngresos = value
        End Set
    End Property
    ''' <summary>
    ''' Boolean attributes are written by XmlSerializer as "true" or "false".
    ''' </summary>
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
    ''' <summary>
    ''' XMilEP, InteresEP, VDesembolsoEP, IngresosEP, FReservaEP and CostosEP are Double in both
    ''' field and property. Their counterparts without the suffix are exposed as Decimal, so moving
    ''' a value between such a pair converts between the two types.
    ''' </summary>
    Private gdXMilEP As Double
    <DataMember> _
    <XmlAttribute("XMilEP")> _
    Public Property XMilEP() As Double
        Get
            Return gdXMilEP
        End Get
        Set(ByVal value As Double)
            gdXMilEP = value
        End Set
    End Property
    Private gdInteresEP As Double
    <DataMember> _
    <XmlAttribute("InteresEP")> _
    Public Property InteresEP() As Double
        Get
            Return gdInteresEP
        End Get
        Set(ByVal value As Double)
            gdInteresEP = value
        End Set
    End Property
    Private gdVDesembolsoEP As Double
    <DataMember> _
    <XmlAttribute("VDesembolsoEP")> _
    Public Property VDesembolsoEP() As Double
        Get
            Return gdVDesembolsoEP
        End Get
        Set(ByVal value As Double)
            gdVDesembolsoEP = value
        End Set
    End Property
    Private gdIngresosEP As Double

    <DataMember> _
    <XmlAttribute("IngresosEP")> _
    Public Property IngresosEP() As Double
        Get
            Return gdIngresosEP
        End Get
        Set(ByVal value As Double)
            gdIngresosEP = value
        End Set
    End Property
    Private gdFReservaEP As Double
    <XmlAttribute("FReservaEP")> _
    <DataMember> _
    Public Property FReservaEP() As Double
        Get
            Return gdFReservaEP
        End Get
        Set(ByVal value As Double)
            gdFReservaEP = value
        End Set
    End Property
    Private gdCostosEP As Double

    <DataMember> _
    <XmlAttribute("CostosEP")> _
    Public Property CostosEP() As Double
        Get
            Return gdCostosEP
        End Get
        Set(ByVal value As Double)
            gdCostosEP = value
        End Set
    End Property
    ''' <summary>
    ''' Capital, Seguro, CapitalVencimiento and CapitalVencimientoCliente are Double throughout, as
    ''' are the matching properties in DPTitulos, so values copy between the classes without
    ''' conversion.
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

    Private gdCapitalVencimientoCliente As Double
    <DataMember> _
        <XmlAttribute("CapitalVencimientoCliente")> _
    Public Property CapitalVencimientoCliente() As Double
        Get
            Return gdCapitalVencimientoCliente
        End Get
        Set(ByVal value As Double)
            gdCapitalVencimientoCliente = value
        End Set
    End Property

    ''' <summary>
    ''' FVencimientoC and FEmisionC are declared after the other properties here but appear earlier
    ''' in DPTitulos. Declaration order affects neither serializer's output names.
    ''' </summary>
    Private gdFVencimientoC As DateTime
    <XmlAttribute("FVencimientoC")> _
    <DataMember> _
    Public Property FVencimientoC() As DateTime
        Get
            Return gdFVencimientoC
        End Get
        Set(ByVal value As DateTime)
            gdFVencimientoC = value
        End Set
    End Property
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

    ''' <summary>
    ''' Anualizado is Decimal in both field and property, matching DPTitulos.Anualizado.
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

    ''' <summary>
    ''' Tasa is Decimal over a Double field, so the Decimal passed to the setter is converted to
    ''' Double and back on each read.
    ''' </summary>
    Private gdTasa As Double
    <DataMember> _
        <XmlAttribute("Tasa")> _
    Public Property Tasa() As Decimal
        Get
            Return gdTasa
        End Get
        Set(ByVal value As Decimal)
            gdTasa = value
        End Set
    End Property


End Class
