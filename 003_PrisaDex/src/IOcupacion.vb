' Describes a person's occupation: occupation type, activity, employer, position, email,
' profession, education level and start date. Each value sits behind an unchecked read/write
' property serialized as an attribute of an OCUPACION element.
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.Xml

<Serializable()>
<DataContract()>
<XmlRoot("OCUPACION")>
Public Class IOcupacion
    Private gsTipoO As String
    Private gsActividad As String
    Private gsEmpresa As String
    Private gsCargo As String
    Private gsEmail As String
    Private gsProfesion As String
    Private gsNivelE As String
    Private gdFechaI As Date

    <XmlAttribute("Profesion")>
    <DataMember()>
    Public Property Profesion() As String
        Get
            Return Me.gsProfesion
        End Get
        Set(ByVal value As String)
            Me.gsProfesion = value
        End Set
    End Property

    ''' <summary>
    ''' NivelE, FechaI and TipoO are written in XML as NivelEducacion, FechaIngreso and
    ''' TipoOcupacion, while DataContract output keeps the short property names, so a rename must
    ''' update both formats.
    ''' </summary>
    <XmlAttribute("NivelEducacion")>
    <DataMember()>
    Public Property NivelE() As String
        Get
            Return Me.gsNivelE
        End Get
        Set(ByVal value As String)
            Me.gsNivelE = value
        End Set
    End Property

    ''' <summary>
    ''' FechaI is a Date value type, so it is always serialized; a start date that was never set
    ''' appears as 0001-01-01T00:00:00.
    ''' </summary>
    <XmlAttribute("FechaIngreso")>
    <DataMember()>
    Public Property FechaI() As Date
        Get
            Return Me.gdFechaI
        End Get
        Set(ByVal value As Date)
            Me.gdFechaI = value
        End Set
    End Property

    <XmlAttribute("TipoOcupacion")>
    <DataMember()>
    Public Property TipoO() As String
        Get
            Return Me.gsTipoO
        End Get
        Set(ByVal value As String)
            Me.gsTipoO = value
        End Set
    End Property

    <XmlAttribute("Actividad")>
    <DataMember()>
    Public Property Actividad() As String
        Get
            Return Me.gsActividad
        End Get
        Set(ByVal value As String)
            Me.gsActividad = value
        End Set
    End Property

    <XmlAttribute("Empresa")>
    <DataMember()>
    Public Property Empresa() As String
        Get
            Return Me.gsEmpresa
        End Get
        Set(ByVal value As String)
            Me.gsEmpresa = value
        End Set
    End Property

    <XmlAttribute("Cargo")>
    <DataMember()>
    Public Property Cargo() As String
        Get
            Return Me.gsCargo
        End Get
        Set(ByVal value As String)
            Me.gsCargo = value
        End Set
    End Property

    ''' <summary>
    ''' Email is stored exactly as given, with no format check.
    ''' </summary>
    <XmlAttribute("Email")>
    <DataMember()>
    Public Property Email() As String
        Get
            Return Me.gsEmail
        End Get
        Set(ByVal value As String)
            Me.gsEmail = value
        End Set
    End Property

End Class
