' Holds one reference given for an applicant: reference identifiers, a key, a request date, a
' name, observations, contact details, relationship, reference type, a validation identifier and a
' contact schedule. Each value is a private field behind an unchecked read/write property,
' serialized as an attribute of a REFERENCIAS element, while DataContract output uses the property
' names. The relationship and the reference type each have a code property and a text property,
' and the class does not keep each pair in step.
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.Xml

<Serializable()>
<DataContract()>
<XmlRoot("REFERENCIAS")>
Public Class IReferencias
    ''' <summary>
    ''' IdReferencia1 and IdReferencia2 are independent strings; nothing here requires both to be
    ''' set or checks that they differ.
    ''' </summary>
    Private gsIdReferencia1 As String
    Private gsCelularReferencia As String
    Private gsIdReferencia2 As String
    Private gsIdKey As String
    ''' <summary>
    ''' This field is a DateTime whatever its prefix suggests; FechaSolicitud exposes it.
    ''' </summary>
    Private gsFechaSolicitud As DateTime
    Private gsNombre As String
    Private gsObsv1 As String
    ''' <summary>
    ''' Obsv2 and IdRefValidado are Strings whatever their gd prefix suggests.
    ''' </summary>
    Private gdObsv2 As String
    Private gdidRefValidado As String

    'Datos Personales.
    Private gsTelefono As String
    Private gsDireccion As String
    Private gsCiudad As String
    Private gsParentezco As String
    Private gsParentezcoTexto As String
    ''' <summary>
    ''' TiempoC is stored as an Integer, and an unset value serializes as 0 because value types are
    ''' always written.
    ''' </summary>
    Private gsTiempoC As Integer
    Private gsActividad As String
    Private gsEmail As String
    Private gsTipoReferencia As String
    Private gsTipoReferenciaTexto As String

    ''' <summary>
    ''' TipoReferencia and TipoReferenciaTexto are independent: setting one does not update the
    ''' other, so callers must set both.
    ''' </summary>
    <XmlAttribute("TipoReferencia")>
    <DataMember()>
    Public Property TipoReferencia() As String
        Get
            Return Me.gsTipoReferencia
        End Get
        Set(ByVal value As String)
            Me.gsTipoReferencia = value
        End Set
    End Property

    <XmlAttribute("TipoReferenciaTexto")>
    <DataMember()>
    Public Property TipoReferenciaTexto() As String
        Get
            Return Me.gsTipoReferenciaTexto
        End Get
        Set(ByVal value As String)
            Me.gsTipoReferenciaTexto = value
        End Set
    End Property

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

    ''' <summary>
    ''' The XML attribute is idRefValidado with a lower-case i, as are idReferencia1 and
    ''' idReferencia2. XML names are case-sensitive, so a reader looking for IdRefValidado will not
    ''' find it.
    ''' </summary>
    <XmlAttribute("idRefValidado")>
    <DataMember()>
    Public Property IdRefValidado() As String
        Get
            Return Me.gdidRefValidado
        End Get
        Set(ByVal value As String)
            Me.gdidRefValidado = value
        End Set
    End Property

    <XmlAttribute("Telefono")>
    <DataMember()>
    Public Property Telefono() As String
        Get
            Return Me.gsTelefono
        End Get
        Set(ByVal value As String)
            Me.gsTelefono = value
        End Set
    End Property

    <XmlAttribute("Direccion")>
    <DataMember()>
    Public Property Direccion() As String
        Get
            Return Me.gsDireccion
        End Get
        Set(ByVal value As String)
            Me.gsDireccion = value
        End Set
    End Property

    <XmlAttribute("Ciudad")>
    <DataMember()>
    Public Property Ciudad() As String
        Get
            Return Me.gsCiudad
        End Get
        Set(ByVal value As String)
            Me.gsCiudad = value
        End Set
    End Property

    ''' <summary>
    ''' The property and its XML attribute are spelled Parentesco, while the backing fields are
    ''' gsParentezco and gsParentezcoTexto. Only runtime field serialization records the Parentezco
    ''' spelling.
    ''' </summary>
    <XmlAttribute("Parentesco")>
    <DataMember()>
    Public Property Parentesco() As String
        Get
            Return Me.gsParentezco
        End Get
        Set(ByVal value As String)
            Me.gsParentezco = value
        End Set
    End Property

    <XmlAttribute("ParentescoTexto")>
    <DataMember()>
    Public Property ParentescoTexto() As String
        Get
            Return Me.gsParentezcoTexto
        End Get
        Set(ByVal value As String)
            Me.gsParentezcoTexto = value
        End Set
    End Property

    <XmlAttribute("TiempoC")>
    <DataMember()>
    Public Property TiempoC() As Integer
        Get
            Return Me.gsTiempoC
        End Get
        Set(ByVal value As Integer)
            Me.gsTiempoC = value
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

    <XmlAttribute("idReferencia1")>
    <DataMember()>
    Public Property IdReferencia1() As String
        Get
            Return Me.gsIdReferencia1
        End Get
        Set(ByVal value As String)
            Me.gsIdReferencia1 = value
        End Set
    End Property

    <XmlAttribute("idReferencia2")>
    <DataMember()>
    Public Property IdReferencia2() As String
        Get
            Return Me.gsIdReferencia2
        End Get
        Set(ByVal value As String)
            Me.gsIdReferencia2 = value
        End Set
    End Property

    <XmlAttribute("CelularReferencia")>
    <DataMember()>
    Public Property CelularReferencia() As String
        Get
            Return Me.gsCelularReferencia
        End Get
        Set(ByVal value As String)
            Me.gsCelularReferencia = value
        End Set
    End Property

    <XmlAttribute("IdKey")>
    <DataMember()>
    Public Property IdKey() As String
        Get
            Return Me.gsIdKey
        End Get
        Set(ByVal value As String)
            Me.gsIdKey = value
        End Set
    End Property

    ''' <summary>
    ''' FechaSolicitud is always written. An unset date goes out as 0001-01-01T00:00:00, and its
    ''' DateTime Kind controls any offset in the text.
    ''' </summary>
    <XmlAttribute("FechaSolicitud")>
    <DataMember()>
    Public Property FechaSolicitud() As DateTime
        Get
            Return Me.gsFechaSolicitud
        End Get
        Set(ByVal value As DateTime)
            Me.gsFechaSolicitud = value
        End Set
    End Property

    <XmlAttribute("Nombre")>
    <DataMember()>
    Public Property Nombre() As String
        Get
            Return Me.gsNombre
        End Get
        Set(ByVal value As String)
            Me.gsNombre = value
        End Set
    End Property

    <XmlAttribute("Obsv1")>
    <DataMember()>
    Public Property Obsv1() As String
        Get
            Return Me.gsObsv1
        End Get
        Set(ByVal value As String)
            Me.gsObsv1 = value
        End Set
    End Property

    <XmlAttribute("Obsv2")>
    <DataMember()>
    Public Property Obsv2() As String
        Get
            Return Me.gdObsv2
        End Get
        Set(ByVal value As String)
            Me.gdObsv2 = value
        End Set
    End Property

    ''' <summary>
    ''' Auto-implemented, so the value lives in the hidden field _HorarioReferenciacion; if it is
    ''' left Nothing, it is omitted from the XML.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("HorarioReferenciacion")> Public Property HorarioReferenciacion As String
End Class
