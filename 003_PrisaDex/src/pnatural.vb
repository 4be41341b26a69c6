' Extends Persona with string properties and one Date, all stored as given with no checks.
' XmlSerializer writes each property as an attribute of a PNGENERAL element under its XmlAttribute
' name. For several properties that name differs from the property name the DataContract
' serializer uses, so the two outputs do not share names.
Imports System.Xml
Imports System.Xml.Serialization
<Serializable()> _
<System.Runtime.Serialization.DataContract()> _
<XmlRoot("PNGENERAL")> Public Class PNatural
    Inherits Persona

    ''' <summary>
    ''' Apellido2 is declared before Apellido1, but the DataContract serializer ignores declaration
    ''' order: it puts Persona's members first and then these in alphabetical order.
    ''' </summary>
    <XmlAttribute("Apellido2")> _
<System.Runtime.Serialization.DataMember()> _
    Public Property Apellido2 As String
        Get
            Return gnPerApellido2
        End Get
        Set(value As String)
            gnPerApellido2 = value
        End Set
    End Property
    Private gnPerApellido2 As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Apellido1")> Public Property Apellido1 As String
        Get
            Return gnPerApellido1
        End Get
        Set(value As String)
            gnPerApellido1 = value
        End Set
    End Property
    Private gnPerApellido1 As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Nombre2")> Public Property Nombre2 As String
        Get
            Return gnPerNombre2
        End Get
        Set(value As String)
            gnPerNombre2 = value
        End Set
    End Property
    Private gnPerNombre2 As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Nombre1")> Public Property Nombre1 As String
        Get
            Return gnPerNombre1
        End Get
        Set(value As String)
            gnPerNombre1 = value
        End Set
    End Property
    Private gnPerNombre1 As String
    ''' <summary>
    ''' PERCodigoLector is stored and serialized as text with no length or format check.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("PERCodigoLector")> Public Property PERCodigoLector As String
        Get
            Return gnPERCodigoLector
        End Get
        Set(value As String)
            gnPERCodigoLector = value
        End Set
    End Property
    Private gnPERCodigoLector As String

    ''' <summary>
    ''' PERNombres and PERApellidos are stored separately from Nombre1, Nombre2, Apellido1 and
    ''' Apellido2. Nothing here builds one set from the other, so callers must fill both sets if
    ''' both are read.
    ''' </summary>
    <XmlAttribute("PERNombres")> _
<System.Runtime.Serialization.DataMember()> Public Property PERNombres As String
        Get
            Return gnPERNombres
        End Get
        Set(value As String)
            gnPERNombres = value
        End Set
    End Property
    Private gnPERNombres As String
    <XmlAttribute("PERApellidos")> _
<System.Runtime.Serialization.DataMember()> Public Property PERApellidos As String
        Get
            Return gnPERApellidos
        End Get
        Set(value As String)
            gnPERApellidos = value
        End Set
    End Property
    Private gnPERApellidos As String
    <XmlAttribute("OcupacionDesc")> _
<System.Runtime.Serialization.DataMember()> Public Property OcupacionDesc As String
        Get
            Return gnOcupacionDesc
        End Get
        Set(value As String)
            gnOcupacionDesc = value
        End Set
    End Property
    Private gnOcupacionDesc As String
    ''' <summary>
    ''' PERDocCiudad has no DataMember, so the DataContract serializer leaves it out while
    ''' XmlSerializer still writes and reads it. Adding DataMember would add it to the contract
    ''' output.
    ''' </summary>
    <XmlAttribute("PERDocCiudad")> Public Property PERDocCiudad As String
        Get
            Return gnPERDocCiudad
        End Get
        Set(value As String)
            gnPERDocCiudad = value
        End Set
    End Property
    Private gnPERDocCiudad As String
    ''' <summary>
    ''' From here on, the XML names carry a PER prefix that the property names lack; for example,
    ''' FechaNacimiento is written as PERFechaNacimiento. As a Date it is always written, as
    ''' Date.MinValue when unset.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("PERFechaNacimiento")> Public Property FechaNacimiento As Date
        Get
            Return gnFechaNacimiento
        End Get
        Set(value As Date)
            gnFechaNacimiento = value
        End Set
    End Property
    Private gnFechaNacimiento As Date
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("PERSexo")> Public Property Sexo As String
        Get
            Return gnSexo
        End Get
        Set(value As String)
            gnSexo = value
        End Set
    End Property
    Private gnSexo As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("PERNacionalidad")> Public Property Nacionalidad As String
        Get
            Return gnNacionalidad
        End Get
        Set(value As String)
            gnNacionalidad = value
        End Set
    End Property
    Private gnNacionalidad As String
    <XmlAttribute("PEREstadoCivil")> _
<System.Runtime.Serialization.DataMember()> Public Property EstadoCivil As String
        Get
            Return gnEstadoCivil
        End Get
        Set(value As String)
            gnEstadoCivil = value
        End Set
    End Property
    Private gnEstadoCivil As String
    <XmlAttribute("PERLugarNacimiento")> _
<System.Runtime.Serialization.DataMember()> Public Property LugarNacimiento As String
        Get
            Return gnLugarNacimiento
        End Get
        Set(value As String)
            gnLugarNacimiento = value
        End Set
    End Property
    Private gnLugarNacimiento As String
    ''' <summary>
    ''' The attribute name PEREmailConyige and the property name EmailConyge are used as spelled.
    ''' XML written or read elsewhere must match that attribute text exactly, since a differently
    ''' spelled attribute is ignored on read.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("PEREmailConyige")> Public Property EmailConyge As String
        Get
            Return gnEmailConyuge
        End Get
        Set(value As String)
            gnEmailConyuge = value
        End Set
    End Property
    Private gnEmailConyuge As String
    ''' <summary>
    ''' DocumentoConyuge and TipoDocumentoConyuge map to the short names PERNdocCYG and PERNTdocCYG,
    ''' while a DataContract consumer sees the long property names instead.
    ''' </summary>
    <XmlAttribute("PERNdocCYG")> _
<System.Runtime.Serialization.DataMember()> Public Property DocumentoConyuge As String
        Get
            Return gnNDocConyuge
        End Get
        Set(value As String)
            gnNDocConyuge = value
        End Set
    End Property
    Private gnNDocConyuge As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("PERNTdocCYG")> Public Property TipoDocumentoConyuge As String
        Get
            Return gnTDocConyuge
        End Get
        Set(value As String)
            gnTDocConyuge = value
        End Set
    End Property
    Private gnTDocConyuge As String
    ''' <summary>
    ''' TipoVivienda is written as PERTVivienda, and its value is free text that is not checked
    ''' against any list here.
    ''' </summary>
    <XmlAttribute("PERTVivienda")> _
<System.Runtime.Serialization.DataMember()> Public Property TipoVivienda As String
        Get
            Return gnTVivienda
        End Get
        Set(value As String)
            gnTVivienda = value
        End Set
    End Property
    Private gnTVivienda As String
    ''' <summary>
    ''' PEREstrato uses the same name for property and attribute, so it is one of the members whose
    ''' XML and DataContract names agree.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("PEREstrato")> Public Property PEREstrato As String
        Get
            Return gnPEREstrato
        End Get
        Set(value As String)
            gnPEREstrato = value
        End Set
    End Property
    Private gnPEREstrato As String
 
End Class
