' Abstract base for a person record. It holds the identity document, names, credentials, contact
' details, status, census codes, profile and type, together with lists of addresses, files and
' references and single financial and occupation objects typed by interfaces. Because it is
' MustInherit, any serializer has to create a derived type. Most properties pass straight through
' to a private field, but TNDoc works on the same two fields as TipoDoc and NoDoc, so the document
' identity can be read or set as one combined string or as two parts. FechaExpedicion and
' TipoPersona carry no DataMember, so they travel through XML and binary serialization but are
' dropped by the DataContract serializer.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System
<Serializable()>
<XmlRoot("PERSONA")>
<DataContract>
Public MustInherit Class Persona
    'Atributos
    Private gsIdLorrinix As String
    Private gsTipoDoc As String
    Private gsNoDoc As String
    Private gsNombre As String
    Private gsClave As String
    Private gsEmail As String
    Private gsCelular As String
    Private gsEstado As String
    Private gsDocDane As String
    Private gsDDocDane As String
    Private gsIdTercero As String
    Private gsTipo As String
    Private gsPerfil As String
    Private gsIdUsuarioValidado As String
    Private gsFechaExpedicion As Date
    Private gsTipoPersona As String
    ''' <summary>
    ''' No list is created here, so Direcciones, Archivos and referencias return Nothing until a
    ''' caller or deserializer assigns one.
    ''' </summary>
    Private goDirecciones As List(Of Direccion)
    Private goFinanciero As IFinanciera
    Private goOcupacion As IOcupacion
    Private goFiles As List(Of IArchivos)
    Private goReferencias As List(Of IReferencias)
    Private gsProcesos As String
    <XmlAttribute("Procesos")>
    <DataMember()>
    Public Property Procesos() As String
        Get
            Return gsProcesos
        End Get
        Set(ByVal value As String)
            gsProcesos = value
        End Set
    End Property
    ''' <summary>
    ''' TNDoc shares gsTipoDoc and gsNoDoc with TipoDoc and NoDoc, and all three are XML attributes.
    ''' When a document carries both TNDoc and TDoc/NDoc, whichever is applied later overwrites the
    ''' fields, so the values must agree.
    ''' </summary>
    <XmlAttribute("TNDoc")>
    <DataMember()>
    Public Property TNDoc() As String
        Get
            ' String + treats Nothing as empty, so a fresh object returns "-". The join is not
            ' always reversible: TipoDoc "A-B" with NoDoc "1" reads as "A-B-1", and setting that
            ' back yields TipoDoc "A" and NoDoc "B-1".
            Return gsTipoDoc + "-" + gsNoDoc
        End Get
        Set(ByVal value As String)
            ' The value is split at the first hyphen only, so "A-12-3" stores NoDoc "12-3". Without
            ' a hyphen the whole value is the type and the number is empty. Nothing changes neither.
            If value Is Nothing Then Exit Property
            Dim partes As String() = value.Split(New Char() {"-"c}, 2)
            gsTipoDoc = partes(0)
            gsNoDoc = If(partes.Length > 1, partes(1), String.Empty)
        End Set
    End Property
    ''' <summary>
    ''' The XML attribute is "PERIdUsuarioValidado", while the DataContract member keeps the
    ''' property name IdUsuarioValidado.
    ''' </summary>
    <XmlAttribute("PERIdUsuarioValidado")>
    <DataMember>
    Public Property IdUsuarioValidado() As String
        Get
            Return gsIdUsuarioValidado
        End Get
        Set(ByVal value As String)
            gsIdUsuarioValidado = value
        End Set
    End Property

    <XmlAttribute("IdTercero")> <DataMember> Public Property IdTercero() As String
        Get
            Return gsIdTercero
        End Get
        Set(ByVal value As String)
            gsIdTercero = value
        End Set
    End Property

    <DataMember, XmlAttribute("Celular")>
    Public Property Celular() As String
        Get
            Return gsCelular
        End Get
        Set(ByVal Value As String)
            gsCelular = Value
        End Set
    End Property

    <DataMember, XmlElement("FINANCIERO")>
    Public Property Financiero() As IFinanciera
        Get
            Return goFinanciero
        End Get
        Set(ByVal Value As IFinanciera)
            goFinanciero = Value
        End Set
    End Property

    <DataMember, XmlElement("OCUPACION")>
    Public Property Ocupacion() As IOcupacion
        Get
            Return goOcupacion
        End Get
        Set(ByVal Value As IOcupacion)
            goOcupacion = Value
        End Set
    End Property
    ''' <summary>
    ''' XmlElement on the list writes each address as a sibling DIRECCION element without a wrapper.
    ''' ARCHIVOS and REFERENCIAS are laid out the same way.
    ''' </summary>
    <DataMember, XmlElement("DIRECCION")>
    Public Property Direcciones() As List(Of Direccion)
        Get
            Return goDirecciones
        End Get
        Set(ByVal Value As List(Of Direccion))
            goDirecciones = Value
        End Set
    End Property

    <DataMember, XmlAttribute("IdLorrinix")>
    Public Property IdLorrinix() As String
        Get
            Return gsIdLorrinix
        End Get
        Set(ByVal Value As String)
            gsIdLorrinix = Value
        End Set
    End Property

    <DataMember, XmlAttribute("TDoc")>
    Public Property TipoDoc() As String
        Get
            Return gsTipoDoc
        End Get
        Set(ByVal Value As String)
            gsTipoDoc = Value
        End Set
    End Property

    <DataMember, XmlAttribute("NDoc")>
    Public Property NoDoc() As String
        Get
            Return gsNoDoc
        End Get
        Set(ByVal Value As String)
            gsNoDoc = Value
        End Set
    End Property

    <DataMember, XmlAttribute("Nombres")>
    Public Property Nombre() As String
        Get
            Return gsNombre
        End Get
        Set(ByVal Value As String)
            gsNombre = Value
        End Set
    End Property

    <DataMember, XmlAttribute("Clave")>
    Public Property Clave() As String
        Get
            Return gsClave
        End Get
        Set(ByVal Value As String)
            gsClave = Value
        End Set
    End Property

    <DataMember, XmlAttribute("Email")>
    Public Property Email() As String
        Get
            Return gsEmail
        End Get
        Set(ByVal Value As String)
            gsEmail = Value
        End Set
    End Property

    <DataMember, XmlAttribute("Estado")>
    Public Property Estado() As String
        Get
            Return gsEstado
        End Get
        Set(ByVal Value As String)
            gsEstado = Value
        End Set
    End Property

    <DataMember, XmlAttribute("PERDocDane")>
    Public Property DocDane() As String
        Get
            Return gsDocDane
        End Get
        Set(ByVal Value As String)
            gsDocDane = Value
        End Set
    End Property

    ''' <summary>
    ''' The attribute names "PERDocDane" and "dPERDocDane" differ only by the leading "d", and they
    ''' back two separate fields.
    ''' </summary>
    <DataMember, XmlAttribute("dPERDocDane")>
    Public Property DDocDane() As String
        Get
            Return gsDDocDane
        End Get
        Set(ByVal Value As String)
            gsDDocDane = Value
        End Set
    End Property


    <XmlAttribute("PERFechaExpedicion")>
    Public Property FechaExpedicion() As Date
        Get
            Return gsFechaExpedicion
        End Get
        Set(ByVal Value As Date)
            gsFechaExpedicion = Value
        End Set
    End Property

    <XmlAttribute("TipoPersona")>
    Public Property TipoPersona() As String
        Get
            Return gsTipoPersona
        End Get
        Set(ByVal Value As String)
            gsTipoPersona = Value
        End Set
    End Property

    <DataMember, XmlElement("ARCHIVOS")>
    Public Property Archivos() As List(Of IArchivos)
        Get
            Return goFiles
        End Get
        Set(ByVal Value As List(Of IArchivos))
            goFiles = Value
        End Set
    End Property

    <DataMember, XmlElement("REFERENCIAS")>
    Public Property referencias() As List(Of IReferencias)
        Get
            Return goReferencias
        End Get
        Set(ByVal Value As List(Of IReferencias))
            goReferencias = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike most members, Tipo and Perfil are XmlElement, so they appear as child elements
    ''' &lt;Tipo&gt; and &lt;Perfil&gt; with text content rather than as attributes.
    ''' </summary>
    <DataMember, XmlElement("Tipo")>
    Public Property Tipo() As String
        Get
            Return gsTipo
        End Get
        Set(ByVal Value As String)
            gsTipo = Value
        End Set
    End Property
    <DataMember, XmlElement("Perfil")>
    Public Property Perfil() As String
        Get
            Return gsPerfil
        End Get
        Set(ByVal Value As String)
            gsPerfil = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored on its own, separate from Nombre; nothing in the class derives one from the other.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("NOMBRECORTO")> Public Property NOMBRECORTO As String
End Class
