Option Strict On
Option Explicit On
Option Infer Off
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System
''' <summary>
''' Company record under the root PJGENERAL. It inherits every Persona member that is serialized, so
''' the element also carries the person attributes and child elements.
''' </summary>
<Serializable()>
<XmlRoot("PJGENERAL")>
<DataContract()>
Public Class PJuridica
    Inherits Persona

#Region "Atributos"
    Private gnTipoEntidad As String
    ''' <summary>
    ''' The attribute name ActividaEconomica must be matched exactly as spelled, in XML and in the
    ''' data contract.
    ''' </summary>
    Private gnActividaEconomica As String
    Private gnNacionalidad As String
    ''' <summary>
    ''' The legal representative's document type and number are kept as two separate values. There
    ''' is no hyphen-joined form like Persona.TNDoc for them.
    ''' </summary>
    Private gnTdocRL As String
    Private gnNdocRL As String
    Private gnInfTributaria As String
    Private gsCodigoEscalafon As String
    ''' <summary>
    ''' Serialized as PERCodigoLector in both XML and the data contract, with the same PER prefix
    ''' that some Persona attributes use.
    ''' </summary>
    Private gnPERCodigoLector As String
#End Region

#Region "Propiedades"
    'Property PERCodigoLector
    <XmlAttribute("PERCodigoLector"), DataMember()>
    Public Property PERCodigoLector() As String
        Get
            Return gnPERCodigoLector
        End Get
        Set(ByVal Value As String)
            gnPERCodigoLector = Value
        End Set
    End Property

    'Property CodigoEscalafon
    <DataMember, XmlAttribute("CodigoEscalafon")>
    Public Property CodigoEscalafon() As String
        Get
            Return gsCodigoEscalafon
        End Get
        Set(ByVal Value As String)
            gsCodigoEscalafon = Value
        End Set
    End Property

    'Property TipoEntidad
    <DataMember, XmlAttribute("TipoEntidad")>
    Public Property TipoEntidad() As String
        Get
            Return gnTipoEntidad
        End Get
        Set(ByVal Value As String)
            gnTipoEntidad = Value
        End Set
    End Property

    'Property ActividaEconomica
    <DataMember, XmlAttribute("ActividaEconomica")>
    Public Property ActividaEconomica() As String
        Get
            Return gnActividaEconomica
        End Get
        Set(ByVal Value As String)
            gnActividaEconomica = Value
        End Set
    End Property

    'Property TipoDocRepresentanteLegal
    <DataMember, XmlAttribute("TdocRL")>
    Public Property TipoDocRepresentanteLegal() As String
        Get
            Return gnTdocRL
        End Get
        Set(ByVal Value As String)
            gnTdocRL = Value
        End Set
    End Property

    'Property NumeroDocRepresentanteLegal
    <DataMember, XmlAttribute("NdocRL")>
    Public Property NumeroDocRepresentanteLegal() As String
        Get
            Return gnNdocRL
        End Get
        Set(ByVal Value As String)
            gnNdocRL = Value
        End Set
    End Property

    'Property InfomacionTributaria
    <DataMember, XmlAttribute("InfTributaria")>
    Public Property InfomacionTributaria() As String
        Get
            Return gnInfTributaria
        End Get
        Set(ByVal Value As String)
            gnInfTributaria = Value
        End Set
    End Property

#End Region

End Class
