Imports System.Collections.Generic
Imports System.Xml.Serialization

''' <summary>
''' Funder payment project. The inherited Proyecto members are written on the same root element as
''' these, and its Detalle lines follow as repeated ProyPagosFDetalle elements with no wrapper.
''' </summary>
<XmlRoot("ProyPagosF")> <Serializable> <System.Runtime.Serialization.DataContract()> Public Class ProyPagosF
    Inherits Proyecto
    ''' <summary>
    ''' Each get returns the same list object held in goDetalle, so items added through it change
    ''' this instance. Nothing here creates a list, so Detalle stays Nothing until a caller or a
    ''' deserializer assigns one.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlElement("ProyPagosFDetalle")> Public Property Detalle() As List(Of ProyPagosFDetalle)
        Get
            Return goDetalle
        End Get
        Set(ByVal value As List(Of ProyPagosFDetalle))
            goDetalle = value
        End Set
    End Property
    Private goDetalle As List(Of ProyPagosFDetalle)

    ''' <summary>
    ''' CuentaO and CuentaD are plain pass-through strings. The XmlSerializer leaves out a string
    ''' attribute whose value is Nothing, so an unset account produces no attribute rather than an
    ''' empty one.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("CuentaO")> Public Property CuentaO() As String
        Get
            Return gsCuentaO
        End Get
        Set(ByVal value As String)
            gsCuentaO = value
        End Set
    End Property
    Private gsCuentaO As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("CuentaD")> Public Property CuentaD() As String
        Get
            Return gsCuentaD
        End Get
        Set(ByVal value As String)
            gsCuentaD = value
        End Set
    End Property
    Private gsCuentaD As String

    ''' <summary>
    ''' The attribute and property are named IdCuentaDestino, but the value is stored in gsIdCuenta.
    ''' Code that reads the field directly must use that name.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("IdCuentaDestino")> Public Property IdCuentaDestino() As String
        Get
            Return gsIdCuenta
        End Get
        Set(ByVal value As String)
            gsIdCuenta = value
        End Set
    End Property
    Private gsIdCuenta As String

    ''' <summary>
    ''' Date attributes are always written. An unset FechaF or fechaPago goes out as
    ''' 0001-01-01T00:00:00.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("FechaF")> Public Property FechaF() As Date
        Get
            Return gdFechaFinal
        End Get
        Set(ByVal value As Date)
            gdFechaFinal = value
        End Set
    End Property
    Private gdFechaFinal As Date

    ''' <summary>
    ''' Separate from the inherited TDocF and NDocF, so setting one pair leaves the other unchanged.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("NDocFondeador")> Public Property NDocFondeador() As String
        Get
            Return gsNDocFondeador
        End Get
        Set(ByVal value As String)
            gsNDocFondeador = value
        End Set
    End Property
    Private gsNDocFondeador As String


    ''' <summary>
    ''' The XML attribute name matches the property name, so renaming the property alone leaves the
    ''' XML output unchanged.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("TDocFondeador")> Public Property TDocFondeador() As String
        Get
            Return gsTDocFondeador
        End Get
        Set(ByVal value As String)
            gsTDocFondeador = value
        End Set
    End Property
    Private gsTDocFondeador As String



    ''' <summary>
    ''' The included and excluded totals, counts and the excluidas text are stored as given. Nothing
    ''' in this class keeps them consistent with each other or with Detalle.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("valorTotalIncluidas")> Public Property valorTotalIncluidas() As Double
        Get
            Return gdValorTotalIncluidas
        End Get
        Set(ByVal value As Double)
            gdValorTotalIncluidas = value
        End Set
    End Property
    Private gdValorTotalIncluidas As Double

    ''' <summary>
    ''' Int32 and Double attributes are always written. An unset count appears as noIncluidas="0",
    ''' so zero cannot be told apart from a missing value.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("noIncluidas")> Public Property noIncluidas() As Int32
        Get
            Return giNoIncluidas
        End Get
        Set(ByVal value As Int32)
            giNoIncluidas = value
        End Set
    End Property
    Private giNoIncluidas As Int32

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("valorTotalExcluidas")> Public Property valorTotalExcluidas() As Double
        Get
            Return gdValorTotalExcluidas
        End Get
        Set(ByVal value As Double)
            gdValorTotalExcluidas = value
        End Set
    End Property
    Private gdValorTotalExcluidas As Double


    ''' <summary>
    ''' Only the stored value is written out. noExcluidas is never derived from Detalle or
    ''' excluidas.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("noExcluidas")> Public Property noExcluidas() As Int32
        Get
            Return giNoExcluidas
        End Get
        Set(ByVal value As Int32)
            giNoExcluidas = value
        End Set
    End Property
    Private giNoExcluidas As Int32

    ''' <summary>
    ''' The string is stored and written unchanged. No format for the excluded entries is enforced
    ''' here.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("excluidas")> Public Property excluidas() As String
        Get
            Return gsExcluidas
        End Get
        Set(ByVal value As String)
            gsExcluidas = value
        End Set
    End Property
    Private gsExcluidas As String

    ''' <summary>
    ''' The backing field is named gsFechaPago but holds a Date. This value is separate from FechaF
    ''' and FechaPagoAlFondeador, and all three are serialized as independent attributes.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("fechaPago")> Public Property fechaPago() As Date
        Get
            Return gsFechaPago
        End Get
        Set(ByVal value As Date)
            gsFechaPago = value
        End Set
    End Property
    Private gsFechaPago As Date
    ''' <summary>
    ''' The auto-property has the same name as the base class. Inside this class, the unqualified
    ''' name Proyecto resolves to this String member rather than to the inherited type.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("Proyecto")> Public Property Proyecto As String
    ''' <summary>
    ''' As a Long auto-property, IdDiario defaults to 0, and that value is written whenever it is
    ''' not set.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("IdDiario")> Public Property IdDiario As Long
    ''' <summary>
    ''' Like the other Date attributes, this one is always emitted. An unset value is serialized as
    ''' the minimum date.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("FechaPagoAlFondeador")> Public Property FechaPagoAlFondeador As Date
    ''' <summary>
    ''' The XmlSerializer writes Boolean attributes as "true" or "false", so an unset AplicaMora
    ''' appears as AplicaMora="false".
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("AplicaMora")> Public Property AplicaMora As Boolean
End Class
