' Bundles one record's values for two serializers: text, two dates, two Int32 values and two
' flags. XmlSerializer writes each property as an attribute of a CAUSALES element under its
' XmlAttribute name, and the DataContract serializer uses the property names. The first twelve
' properties wrap explicit private fields and the last four are auto-implemented. Either way, the
' getters and setters only store and return values.
Imports System.Xml
Imports System.Xml.Serialization
<Serializable()> _
<System.Runtime.Serialization.DataContract()> _
<XmlRoot("CAUSALES")> Public Class Causales

    ''' <summary>
    ''' XmlSerializer requires this public parameterless constructor. It sets nothing, so dates
    ''' start at Date.MinValue, numbers at 0 and flags at False.
    ''' </summary>
    Public Sub New()

    End Sub
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Actividad")> Public Property Actividad As String
        Get
            Return gsActividad
        End Get
        Set(value As String)
            gsActividad = value
        End Set
    End Property
    Private gsActividad As String
    ''' <summary>
    ''' FechaC and FechaA are Date value types, so XmlSerializer always writes them as xs:dateTime
    ''' text, including Date.MinValue when unset. Reading fails on text that is not a valid
    ''' date-time.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("FechaC")> Public Property FechaC As Date
        Get
            Return gdFechaC
        End Get
        Set(value As Date)
            gdFechaC = value
        End Set
    End Property
    Private gdFechaC As Date
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("FechaA")> Public Property FechaA As Date
        Get
            Return gdFechaA
        End Get
        Set(value As Date)
            gdFechaA = value
        End Set
    End Property
    Private gdFechaA As Date
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("NDocCreo")> Public Property NDocCreo As String
        Get
            Return gsNDocCreo
        End Get
        Set(value As String)
            gsNDocCreo = value
        End Set
    End Property
    Private gsNDocCreo As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("TDocCreo")> Public Property TDocCreo As String
        Get
            Return gsTDocCreo
        End Get
        Set(value As String)
            gsTDocCreo = value
        End Set
    End Property
    Private gsTDocCreo As String
    ''' <summary>
    ''' Estado here is a String, while NivelEstado beside it is an Int32; nothing in this class
    ''' links the two values.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Estado")> Public Property Estado As String
        Get
            Return gsEstado
        End Get
        Set(value As String)
            gsEstado = value
        End Set
    End Property
    Private gsEstado As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("NivelEstado")> Public Property NivelEstado As Int32
        Get
            Return giNivelEstado
        End Get
        Set(value As Int32)
            giNivelEstado = value
        End Set
    End Property
    Private giNivelEstado As Int32
    ''' <summary>
    ''' NoCausal has no range check, so any Int32, negatives included, is stored and serialized as
    ''' is.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("NoCausal")> Public Property NoCausal As Int32
        Get
            Return giNoCausal
        End Get
        Set(value As Int32)
            giNoCausal = value
        End Set
    End Property
    Private giNoCausal As Int32
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Descripcion")> Public Property Descripcion As String
        Get
            Return gsDescripcion
        End Get
        Set(value As String)
            gsDescripcion = value
        End Set
    End Property
    Private gsDescripcion As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Observaciones")> Public Property Observaciones As String
        Get
            Return gsObservaciones
        End Get
        Set(value As String)
            gsObservaciones = value
        End Set
    End Property
    Private gsObservaciones As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Detalle")> Public Property Detalle As String
        Get
            Return gsDetalle
        End Get
        Set(value As String)
            gsDetalle = value
        End Set
    End Property
    Private gsDetalle As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Chequeado")> Public Property Chequeado As Boolean
        Get
            Return gbChequeado
        End Get
        Set(value As Boolean)
            gbChequeado = value
        End Set
    End Property
    Private gbChequeado As Boolean


    ''' <summary>
    ''' Ctivo is written as the lowercase attribute ctivo. XML names are case-sensitive, so
    ''' XmlSerializer ignores an attribute spelled Ctivo when reading, while the DataContract name
    ''' stays Ctivo.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("ctivo")> Public Property Ctivo As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("TipoDetalle")> Public Property TipoDetalle As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("IdProceso")> Public Property IdProceso As String
    ''' <summary>
    ''' CrearDetalle, like Chequeado, is a Boolean that XmlSerializer always writes, as false when
    ''' never set.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("CrearDetalle")> Public Property CrearDetalle As Boolean
End Class
