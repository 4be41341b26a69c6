Imports System.Collections.Generic
Imports System.Xml.Serialization

''' <summary>
''' Payment project. It does not inherit Proyecto but repeats many of its members, some with other
''' types or XML shapes. For example, CodCtivo is a Decimal element here and an Int32 attribute
''' there, so code written against Proyecto does not accept this class.
''' </summary>
<XmlRoot("ProyPagos")> <Serializable> <System.Runtime.Serialization.DataContract()> Public Class ProyPagos

    ''' <summary>
    ''' Has no DataMember, so the data contract leaves it out. Because it is a public read/write
    ''' property with no Xml attribute, XmlSerializer still writes it as an EstadoGeneral child
    ''' element. This makes it the only member that travels in XML only, whereas
    ''' Proyecto.EstadoGeneral is an attribute.
    ''' </summary>
    Public Property EstadoGeneral() As String
        Get
            Return gsEstadoGeneral
        End Get
        Set(ByVal value As String)
            gsEstadoGeneral = value
        End Set
    End Property
    Private gsEstadoGeneral As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("EstadoPA")> Public Property EstadoPA() As String
        Get
            Return gsEstadoPA
        End Get
        Set(ByVal value As String)
            gsEstadoPA = value
        End Set
    End Property
    Private gsEstadoPA As String

    <System.Runtime.Serialization.DataMember()> <XmlElement("CodCtivo")> Public Property CodCtivo() As Decimal
        Get
            Return gdCodCtivo
        End Get
        Set(ByVal value As Decimal)
            gdCodCtivo = value
        End Set
    End Property
    Private gdCodCtivo As Decimal

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("RCaja")> Public Property RCaja() As Decimal
        Get
            Return gdRCaja
        End Get
        Set(ByVal value As Decimal)
            gdRCaja = value
        End Set
    End Property
    Private gdRCaja As Decimal

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("EstadoA")> Public Property EstadoA() As String
        Get
            Return gsEstadoA
        End Get
        Set(ByVal value As String)
            gsEstadoA = value
        End Set
    End Property
    Private gsEstadoA As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("EstadoP")> Public Property EstadoP() As String
        Get
            Return gsEstadoP
        End Get
        Set(ByVal value As String)
            gsEstadoP = value
        End Set
    End Property
    Private gsEstadoP As String

    ''' <summary>
    ''' Items are repeated DPAGO elements directly under the root, with no wrapper element. DPago
    ''' and Detalle are both Nothing until assigned.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlElement("DPAGO")> Public Property DPago() As List(Of DPago)
        Get
            Return goPago
        End Get
        Set(ByVal value As List(Of DPago))
            goPago = value
        End Set
    End Property
    Private goPago As List(Of DPago)

    <System.Runtime.Serialization.DataMember()> <XmlElement("ProyPagosDetalle")> Public Property Detalle() As List(Of ProyPagosDetalle)
        Get
            Return goDetalle
        End Get
        Set(ByVal value As List(Of ProyPagosDetalle))
            goDetalle = value
        End Set
    End Property
    Private goDetalle As List(Of ProyPagosDetalle)

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Nombre")> Public Property Nombre() As String
        Get
            Return gsNombre
        End Get
        Set(ByVal value As String)
            gsNombre = value
        End Set
    End Property
    Private gsNombre As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("IdLorrinix")> Public Property IdLorrinix() As String
        Get
            Return gsIdLorrinix
        End Get
        Set(ByVal value As String)
            gsIdLorrinix = value
        End Set
    End Property
    Private gsIdLorrinix As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("TDocPag")> Public Property TDocPagaduria() As String
        Get
            Return gsTDocPag
        End Get
        Set(ByVal value As String)
            gsTDocPag = value
        End Set
    End Property
    Private gsTDocPag As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("NDocPag")> Public Property NDocPagaduria() As String
        Get
            Return gsNDocPag
        End Get
        Set(ByVal value As String)
            gsNDocPag = value
        End Set
    End Property
    Private gsNDocPag As String


    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Ctivo")> Public Property Ctivo() As String
        Get
            Return gsCtivo
        End Get
        Set(ByVal value As String)
            gsCtivo = value
        End Set
    End Property
    Private gsCtivo As String

    ''' <summary>
    ''' Date attributes are always written. An unset FCreacion or FProceso goes out as
    ''' 0001-01-01T00:00:00.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("FCreacion")> Public Property FCreacion() As Date
        Get
            Return gsFCreacion
        End Get
        Set(ByVal value As Date)
            gsFCreacion = value
        End Set
    End Property
    Private gsFCreacion As Date

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("FProceso")> Public Property FProceso() As Date
        Get
            Return gsFProceso
        End Get
        Set(ByVal value As Date)
            gsFProceso = value
        End Set
    End Property
    Private gsFProceso As Date

    ''' <summary>
    ''' A plain String here, unlike Proyecto.NoOperaciones, so any text is kept exactly as given.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("NoOperaciones")> Public Property NoOperaciones() As String
        Get
            Return gsNoOperaciones
        End Get
        Set(ByVal value As String)
            gsNoOperaciones = value
        End Set
    End Property
    Private gsNoOperaciones As String

    ''' <summary>
    ''' ValorPago and ValorPagaduria are Double while RCaja is Decimal. Arithmetic mixing them
    ''' yields a Double, so RCaja's exact decimal digits are not kept in such results.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("ValorPago")> Public Property ValorPago() As Double
        Get
            Return gsValorPago
        End Get
        Set(ByVal value As Double)
            gsValorPago = value
        End Set
    End Property
    Private gsValorPago As Double

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("ValorPagaduria")> Public Property ValorPagaduria() As Double
        Get
            Return gsValorPagaduria
        End Get
        Set(ByVal value As Double)
            gsValorPagaduria = value
        End Set
    End Property
    Private gsValorPagaduria As Double

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Estado")> Public Property Estado() As String
        Get
            Return gsEstado
        End Get
        Set(ByVal value As String)
            gsEstado = value
        End Set
    End Property
    Private gsEstado As String

End Class
