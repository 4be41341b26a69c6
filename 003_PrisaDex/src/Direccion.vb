' Holds one address: a type, two address lines, a phone, country, state, city and neighbourhood
' codes, a DocDane value and a contract number, each behind a read/write property with no
' validation. XmlSerializer writes every property as an attribute of a DIRECCION element under its
' XmlAttribute name, DataContractSerializer uses the property names instead, and runtime
' serialization copies the private fields. String values left Nothing are left out of the XML.
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.Xml

<Serializable()>
<DataContract()>
<XmlRoot("DIRECCION")>
Public Class Direccion
    Private gsTipo As String
    Private gsLinea1 As String
    Private gsLinea2 As String
    Private gsTelefono As String
    Private gsPais As String
    Private gsDane As String
    Private gsCodEstado As String
    Private gsCodCiudad As String
    ''' <summary>
    ''' Stored as an Integer even though the contrato property exposes a String, so every read and
    ''' write goes through an implicit numeric conversion.
    ''' </summary>
    Private gsCodContrato As Integer
    Private gsBarrio As String

    <XmlAttribute("Barrio")>
    <DataMember()>
    Public Property Barrio() As String
        Get
            Return Me.gsBarrio
        End Get
        Set(ByVal value As String)
            Me.gsBarrio = value
        End Set
    End Property

    <XmlAttribute("CodEstado")>
    <DataMember()>
    Public Property CodEstado() As String
        Get
            Return Me.gsCodEstado
        End Get
        Set(ByVal value As String)
            Me.gsCodEstado = value
        End Set
    End Property

    <XmlAttribute("CodCiudad")>
    <DataMember()>
    Public Property CodCiudad() As String
        Get
            Return Me.gsCodCiudad
        End Get
        Set(ByVal value As String)
            Me.gsCodCiudad = value
        End Set
    End Property


    ''' <summary>
    ''' The XML name differs from the property name: XML output uses TipoPersona and DataContract
    ''' output uses Tipo, so a rename must keep both formats in mind.
    ''' </summary>
    <XmlAttribute("TipoPersona")>
    <DataMember()>
    Public Property Tipo() As String
        Get
            Return Me.gsTipo
        End Get
        Set(ByVal value As String)
            Me.gsTipo = value
        End Set
    End Property
    <XmlAttribute("Linea1")>
    <DataMember()>
    Public Property Linea1() As String
        Get
            Return Me.gsLinea1
        End Get
        Set(ByVal value As String)
            Me.gsLinea1 = value
        End Set
    End Property

    <XmlAttribute("Linea2")>
    <DataMember()>
    Public Property Linea2() As String
        Get
            Return Me.gsLinea2
        End Get
        Set(ByVal value As String)
            Me.gsLinea2 = value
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

    ''' <summary>
    ''' Pais is written to XML as CodPais, and DocDane below reads and writes the gsDane field.
    ''' </summary>
    <XmlAttribute("CodPais")>
    <DataMember()>
    Public Property Pais() As String
        Get
            Return Me.gsPais
        End Get
        Set(ByVal value As String)
            Me.gsPais = value
        End Set
    End Property

    <XmlAttribute("DocDane")>
    <DataMember()>
    Public Property DocDane() As String
        Get
            Return Me.gsDane
        End Get
        Set(ByVal value As String)
            Me.gsDane = value
        End Set
    End Property

    <XmlAttribute("Contrato")>
    <DataMember()>
    Public Property contrato() As String
        Get
            ' Returns the stored Integer as decimal text, so a contract that was never set reads
            ' as "0" rather than Nothing.
            Return Me.gsCodContrato
        End Get
        Set(ByVal value As String)
            ' The text is converted to Integer here: "42" stores 42, "3.7" is rounded to 4, and
            ' non-numeric text raises InvalidCastException, so callers must pass numeric text.
            Me.gsCodContrato = value
        End Set
    End Property
End Class
