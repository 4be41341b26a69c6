' Base for project records: a numeric code, name, several status strings, a document type and
' number, a creation date and an operation count, each in a private field. As MustInherit it is
' created only through subclasses such as ProyPagos and ProyNovedadV2. Those subclasses inherit
' these members with their XML and data-contract mapping. ProyPagos redeclares many of them as
' pass-throughs to these fields, so the fields here hold the values for both views.
Imports System.Xml.Serialization

<XmlRoot("Proyecto")> <Serializable> <System.Runtime.Serialization.DataContract()> Public MustInherit Class Proyecto
    ''' <summary>
    ''' CodCtivo is an Int32; ProyPagos writes it through a Decimal property that rounds before
    ''' storing.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("CodCtivo")> Public Property CodCtivo() As Int32
        Get
            Return giCodCtivo
        End Get
        Set(ByVal value As Int32)
            giCodCtivo = value
        End Set
    End Property
    Private giCodCtivo As Int32
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Nombre")> Public Property Nombre() As String
        Get
            Return gsNombre
        End Get
        Set(ByVal value As String)
            gsNombre = value
        End Set
    End Property
    Private gsNombre As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("EstadoGeneral")> Public Property EstadoGeneral() As String
        Get
            Return gsEstadoGeneral
        End Get
        Set(ByVal value As String)
            gsEstadoGeneral = value
        End Set
    End Property
    Private gsEstadoGeneral As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("IdLorrinix")> Public Property IdLorrinix() As String
        Get
            Return gsIdLorrinix
        End Get
        Set(ByVal value As String)
            gsIdLorrinix = value
        End Set
    End Property
    Private gsIdLorrinix As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("TDocF")> Public Property TDocF() As String
        Get
            Return gsTDocF
        End Get
        Set(ByVal value As String)
            gsTDocF = value
        End Set
    End Property
    Private gsTDocF As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("NDocF")> Public Property NDocF() As String
        Get
            Return gsNDocF
        End Get
        Set(ByVal value As String)
            gsNDocF = value
        End Set
    End Property
    Private gsNDocF As String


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
    ''' FCreacion defaults to DateTime.MinValue and, as a value type, is always written to XML.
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

    ''' <summary>
    ''' A String property over an Integer field, converted implicitly both ways. Setting "25" stores
    ''' 25 and reads back "25"; "025" also reads back as "25"; a non-numeric string throws
    ''' InvalidCastException; Nothing stores 0. Because the getter never returns Nothing, the XML
    ''' attribute is always written, as "0" when unset.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("NoOperaciones")> Public Property NoOperaciones() As String
        Get
            Return giNoOperaciones
        End Get
        Set(ByVal value As String)
            giNoOperaciones = value
        End Set
    End Property
    Private giNoOperaciones As Integer

    ''' <summary>
    ''' EstadoPA, EstadoA, EstadoP, Estado and EstadoGeneral are separate strings; no validation or
    ''' relation between them is enforced here.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("EstadoPA")> Public Property EstadoPA() As String
        Get
            Return gsEstadoPA
        End Get
        Set(ByVal value As String)
            gsEstadoPA = value
        End Set
    End Property
    Private gsEstadoPA As String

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

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Estado")> Public Property Estado() As String
        Get
            Return gsEstado
        End Get
        Set(ByVal value As String)
            gsEstado = value
        End Set
    End Property
    Private gsEstado As String
    ''' <summary>
    ''' KAsociada is auto-implemented and is not redeclared by ProyPagos or ProyNovedadV2, so both
    ''' reach it only through this base property.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("KAsociada")> Public Property KAsociada As String
End Class
