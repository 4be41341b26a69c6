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
    ''' <summary>
    ''' Entity type is kept as a free string with no validation, and it is written as the
    ''' TipoEntidad attribute of PJGENERAL.
    ''' </summary>
    Private gnTipoEntidad As String
    ''' <summary>
    ''' The attribute name ActividaEconomica must be matched exactly as spelled, in XML and in the
    ''' data contract.
    ''' </summary>
    Private gnActividaEconomica As String
    ''' <summary>
    ''' No property or DataMember exposes this field, so neither the XML serializer nor the data
    ''' contract serializer writes or reads it.
    ''' </summary>
    Private gnNacionalidad As String
    ''' <summary>
    ''' The legal representative's document type and number are kept as two separate values. There
    ''' is no hyphen-joined form like Persona.TNDoc for them.
    ''' </summary>
    Private gnTdocRL As String
    Private gnNdocRL As String
    ''' <summary>
    ''' Exposed through InfomacionTributaria. The XML attribute is InfTributaria, but the data
    ''' contract member takes the property's own name because DataMember sets no Name, so the two
    ''' formats use different names.
    ''' </summary>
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
            ' When the value is Nothing, XmlSerializer leaves the PERCodigoLector attribute out of
            ' the output, and the same holds for the other string attributes.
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
            ' The XML attribute is TdocRL, while the data contract member is named
            ' TipoDocRepresentanteLegal, so a rename must be made in both places.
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
            ' Paired with TipoDocRepresentanteLegal. It is separate from the Representantes list,
            ' which can hold several representatives.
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

    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("MatriculaMercantil")> Public Property MatriculaMercantil As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("CiudadDomicilio")> Public Property CiudadDomicilio As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("CiudadCamComercio")> Public Property CiudadCamComercio As String
    ''' <summary>
    ''' Date is a value type, so this attribute is always written. If it is never set, it serializes
    ''' as Date.MinValue.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("FIniActPrincipal")> Public Property FIniActPrincipal As Date
    ''' <summary>
    ''' XmlElement on a list writes each item as its own ESTATUTOSREFORMAS element directly under
    ''' PJGENERAL, with no wrapper. The initializer gives XmlSerializer an existing list to append
    ''' to. DataContractSerializer does not run initializers, so after that path the list comes only
    ''' from the data.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlElement("ESTATUTOSREFORMAS")> Public Property EstatutosReformas As New List(Of EstatYReformas)
    ''' <summary>
    ''' Each Representante becomes a repeated REPRESENTANTE child element of PJGENERAL. An empty
    ''' list writes no elements at all.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlElement("REPRESENTANTE")> Public Property Representantes As New List(Of Representante)
    ''' <summary>
    ''' Nested type for one statute or reform document. Its properties are all attributes, so the
    ''' element carries no child content.
    ''' </summary>
    <Serializable()> <DataContract()> Public Class EstatYReformas
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("pNDocEYR")> Public Property pNDocEYR As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("pTCert")> Public Property pTCert As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("pNumNotaria")> Public Property pNumNotaria As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("pCiudNotaria")> Public Property pCiudNotaria As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("pNomNotario")> Public Property pNomNotario As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("pTEmpresa")> Public Property pTEmpresa As String
    ''' <summary>
    ''' Both dates on this type are value types, so they are always emitted and default to
    ''' Date.MinValue when unset.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("pFDocEYR")> Public Property pFDocEYR As Date
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("pFInsDocEYR")> Public Property pFInsDocEYR As Date
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("pNumInsDocEYR")> Public Property pNumInsDocEYR As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("pNumLibDocEYR")> Public Property pNumLibDocEYR As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("pResDocEYR")> Public Property pResDocEYR As String
    End Class
    ''' <summary>
    ''' Nested type for one representative. It is serialized only through the Representantes list,
    ''' as REPRESENTANTE elements.
    ''' </summary>
    <Serializable()> <DataContract()> Public Class Representante
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("pTDocRep")> Public Property pTDocRep As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("pNDocRep")> Public Property pNDocRep As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("pCargoRep")> Public Property pCargoRep As String
    ''' <summary>
    ''' Share count and participation are kept as strings, so no numeric format or range is enforced
    ''' on read or write.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("pNAcciones")> Public Property pNAcciones As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("pNParticipacion")> Public Property pNParticipacion As String
    End Class
End Class
