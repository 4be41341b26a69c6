' Describes one stored document record: document and product numbers, access, type, memo, number,
' location, internal number, extension, and a document date and an upload date. Each value sits in
' a private field behind an unchecked read/write property and is serialized as an attribute of an
' ARCHIVOS element, while DataContract output uses the property names.
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.Xml

<Serializable()>
<DataContract()>
<XmlRoot("ARCHIVOS")>
Public Class IArchivos
    ''' <summary>
    ''' Every identifier, including the numbers, is kept as text, so leading zeros survive and no
    ''' numeric validation takes place.
    ''' </summary>
    Private gnNDoc As String
    Private gnAcceso As String
    Private gnNProducto As String
    Private gnCtivo As String
    Private gnTipo As String
    Private gnMemo As String
    Private gnNumero As String
    Private gnFecha As DateTime
    Private gnFechaSubida As DateTime
    Private gnUbicacion As String
    Private gnNinterno As String
    Private gnExtension As String

    ''' <summary>
    ''' NumeroDocumento is the only property whose XML name (NDoc) differs from its property name;
    ''' DataContract output uses NumeroDocumento.
    ''' </summary>
    <XmlAttribute("NDoc")>
    <DataMember()>
    Public Property NumeroDocumento() As String
        Get
            Return Me.gnNDoc
        End Get
        Set(ByVal value As String)
            Me.gnNDoc = value
        End Set
    End Property

    <XmlAttribute("Acceso")>
    <DataMember()>
    Public Property Acceso() As String
        Get
            Return Me.gnAcceso
        End Get
        Set(ByVal value As String)
            Me.gnAcceso = value
        End Set
    End Property

    <XmlAttribute("NProducto")>
    <DataMember()>
    Public Property NProducto() As String
        Get
            Return Me.gnNProducto
        End Get
        Set(ByVal value As String)
            Me.gnNProducto = value
        End Set
    End Property

    <XmlAttribute("Ctivo")>
    <DataMember()>
    Public Property Ctivo() As String
        Get
            Return Me.gnCtivo
        End Get
        Set(ByVal value As String)
            Me.gnCtivo = value
        End Set
    End Property

    <XmlAttribute("Tipo")>
    <DataMember()>
    Public Property Tipo() As String
        Get
            Return Me.gnTipo
        End Get
        Set(ByVal value As String)
            Me.gnTipo = value
        End Set
    End Property

    <XmlAttribute("Memo")>
    <DataMember()>
    Public Property Memo() As String
        Get
            Return Me.gnMemo
        End Get
        Set(ByVal value As String)
            Me.gnMemo = value
        End Set
    End Property

    <XmlAttribute("Numero")>
    <DataMember()>
    Public Property Numero() As String
        Get
            Return Me.gnNumero
        End Get
        Set(ByVal value As String)
            Me.gnNumero = value
        End Set
    End Property

    ''' <summary>
    ''' Fecha and FechaSubida are DateTime values and are always written. When unset they go out as
    ''' 0001-01-01T00:00:00, and each value's Kind decides whether a time-zone suffix appears in the
    ''' XML.
    ''' </summary>
    <XmlAttribute("Fecha")>
    <DataMember()>
    Public Property Fecha() As DateTime
        Get
            Return Me.gnFecha
        End Get
        Set(ByVal value As DateTime)
            Me.gnFecha = value
        End Set
    End Property

    <XmlAttribute("FechaSubida")>
    <DataMember()>
    Public Property FechaSubida() As DateTime
        Get
            Return Me.gnFechaSubida
        End Get
        Set(ByVal value As DateTime)
            Me.gnFechaSubida = value
        End Set
    End Property

    ''' <summary>
    ''' Ubicacion is plain text that is returned exactly as set, with no path checks.
    ''' </summary>
    <XmlAttribute("Ubicacion")>
    <DataMember()>
    Public Property Ubicacion() As String
        Get
            Return Me.gnUbicacion
        End Get
        Set(ByVal value As String)
            Me.gnUbicacion = value
        End Set
    End Property

    <XmlAttribute("Ninterno")>
    <DataMember()>
    Public Property Ninterno() As String
        Get
            Return Me.gnNinterno
        End Get
        Set(ByVal value As String)
            Me.gnNinterno = value
        End Set
    End Property

    <XmlAttribute("Extension")>
    <DataMember()>
    Public Property Extension() As String
        Get
            Return Me.gnExtension
        End Get
        Set(ByVal value As String)
            Me.gnExtension = value
        End Set
    End Property
End Class
