' Extends the Proyecto base type with purchase data: a purchase date and value, Anualidad values,
' fondeador document fields, rate settings and a list of ProyCompraDetalle rows. It is a
' serializable record with only get/set pairs and no computation. Values are written as attributes
' of a ProyCompra root, and the detail list is written as repeated ProyCompraDetalle child
' elements.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
<Serializable(), System.Xml.Serialization.XmlRoot("ProyCompra"), Global.System.Runtime.Serialization.DataContractAttribute()>
Public Class ProyCompra
    Inherits Proyecto
    ' Atributos
    Private gsFCompra As Date
    Private gdValorCompra As Double
    Private giAnualidad As Integer
    ''' <summary>
    ''' ValorAnualidad is an Integer, so it holds only whole numbers.
    ''' </summary>
    Private giValorAnualidad As Integer
    Private gbFhabiles As Boolean
    ''' <summary>
    ''' Starts as Nothing; it backs Detalle, and this class never creates it.
    ''' </summary>
    Private goDetalle As List(Of ProyCompraDetalle)
    Private gsTDocFondeador As String
    Private gsNDocFondeador As String

    Private gdPTasa As Double

    Private gbTasaActualVenta As Boolean

    Private gsConcepto As String
    Private gsObservacion As String

    Private giIdCuentaDestino As Integer

    <DataMember()> <System.Xml.Serialization.XmlAttribute("IdCuentaDestino")> Public Property IdCuentaDestino() As Integer
        Get
            Return giIdCuentaDestino
        End Get
        Set(ByVal value As Integer)
            giIdCuentaDestino = value
        End Set
    End Property

    ''' <summary>
    ''' The SubEstado attribute is backed by gsConcepto, so the field name and the XML name differ.
    ''' </summary>
    <DataMember()> <System.Xml.Serialization.XmlAttribute("SubEstado")> Public Property SubEstado() As String
        Get
            Return gsConcepto
        End Get
        Set(ByVal value As String)
            gsConcepto = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("Observacion")> <DataMember()> Public Property Observacion() As String
        Get
            Return gsObservacion
        End Get
        Set(ByVal value As String)
            gsObservacion = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("TasaActualVenta")> Public Property TasaActualVenta() As Boolean
        Get
            Return gbTasaActualVenta
        End Get
        Set(ByVal value As Boolean)
            gbTasaActualVenta = value
        End Set
    End Property
    'Private Property ValorAnualidad: Obtiene información del Valor de la Anualidad
    <System.Xml.Serialization.XmlAttribute("ValorAnualidad")> <DataMember()> Public Property ValorAnualidad() As Integer
        Get
            Return giValorAnualidad
        End Get
        Set(ByVal value As Integer)
            giValorAnualidad = value
        End Set
    End Property
    'Private Property Detalle: Obtiene o establece la colección de ProyCompraDetalle.
    <DataMember()> <System.Xml.Serialization.XmlElement("ProyCompraDetalle")> Public Property Detalle() As List(Of ProyCompraDetalle)
        Get
            ' The getter returns the list itself, so changes a caller makes to it change this
            ' object. Each item is written as a ProyCompraDetalle element directly under the root,
            ' with no wrapper.
            Return goDetalle
        End Get
        Set(ByVal value As List(Of ProyCompraDetalle))
            goDetalle = value
        End Set
    End Property
    'Private Property TDocFondeador: Obtiene o establece el tipo del documento del fondeador.
    <System.Xml.Serialization.XmlAttribute("TDocFondeador")> <DataMember()> Public Property TDocFondeador() As String
        Get
            Return gsTDocFondeador
        End Get
        Set(ByVal value As String)
            gsTDocFondeador = value
        End Set
    End Property

    'Private Property NDocFondeador: Obtiene o establece el numero del documento del fondeador.
    <DataMember()> <System.Xml.Serialization.XmlAttribute("NDocFondeador")> Public Property NDocFondeador() As String
        Get
            Return gsNDocFondeador
        End Get
        Set(ByVal value As String)
            gsNDocFondeador = value
        End Set
    End Property

    'Private Property ValorCompra: Obtiene o establece el ValorCompra
    <DataMember()> <System.Xml.Serialization.XmlAttribute("ValorCompra")> Public Property ValorCompra() As Double
        Get
            Return gdValorCompra
        End Get
        Set(ByVal value As Double)
            gdValorCompra = value
        End Set
    End Property
    'Private Property Anualidad: Obtiene o establece la Anualidad
    <DataMember()> <System.Xml.Serialization.XmlAttribute("Anualidad")> Public Property Anualidad() As Integer
        Get
            Return giAnualidad
        End Get
        Set(ByVal value As Integer)
            giAnualidad = value
        End Set
    End Property
    'Private Property Fhabiles: Obtiene o establece el Fhabiles
    <System.Xml.Serialization.XmlAttribute("Fhabiles")> <DataMember()> Public Property Fhabiles() As Boolean
        Get
            Return gbFhabiles
        End Get
        Set(ByVal value As Boolean)
            gbFhabiles = value
        End Set
    End Property

    'Private Property PTasa: Obtiene o establece el PTasa.
    <DataMember()> <System.Xml.Serialization.XmlAttribute("PTasa")> Public Property PTasa() As Double
        Get
            ' PTasa is Double end to end and passes values through unchanged.
            Return gdPTasa
        End Get
        Set(value As Double)
            gdPTasa = value
        End Set
    End Property

    'Private Property FCompra: Obtiene o establece la Fecha de Compra.
    <DataMember()> <System.Xml.Serialization.XmlAttribute("FCompra")> Public Property FCompra() As Date
        Get
            ' XmlSerializer writes this as an xs:dateTime attribute. An unset value serializes as
            ' Date's default.
            Return gsFCompra
        End Get
        Set(ByVal value As Date)
            gsFCompra = value
        End Set
    End Property
    ''' <summary>
    ''' Within this class, the bare name Proyecto resolves to this String property rather than the
    ''' base type, so code here that needs the base type must qualify it.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("Proyecto")> Public Property Proyecto As String
    ''' <summary>
    ''' IdDiario has the same Long type and attribute name as in Prestamos. A missing attribute
    ''' leaves 0.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("IdDiario")> Public Property IdDiario As Long
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("ProyVentaAsoc")> Public Property ProyVentaAsoc As String
End Class
