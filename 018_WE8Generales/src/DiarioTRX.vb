' Holds one record made of scalar header values (identifier, date, counterpart, references, memo
' and further text fields) plus a list of DetTRX detail entries, with no behaviour beyond storing
' them. The attributes let both DataContractSerializer and XmlSerializer handle it. Under
' XmlSerializer every scalar property becomes an attribute of a DiarioTRX root element, and each
' detail entry becomes a child element. Properties can be set in any order. The only value that is
' converted rather than stored as given is IdDiario.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

<DataContract()> _
<Serializable()> _
<XmlRoot("DiarioTRX")> _
Public Class DiarioTRX
    ''' <summary>
    ''' Stored as a Long but exposed through the String property IdDiario, so callers and
    ''' serializers only ever see its text form.
    ''' </summary>
    Private gsIdDiario As Long
    Private gdFecha As Date
    Private gsTercero As String
    Private gsReferencia As String
    Private gsRef1 As String
    Private gsRef2 As String
    Private gsMemo As String
    ''' <summary>
    ''' No constructor initializes this list, so a freshly built instance returns Nothing from
    ''' Detalle until a list is assigned.
    ''' </summary>
    Private goDetalle As List(Of DetTRX)

    ''' <summary>
    ''' These fields keep text exactly as assigned. Valor is a String too, so no numeric format or
    ''' range is checked here.
    ''' </summary>
    Private gsIdTrx As String
    Private gsNDoc As String
    Private gsTDoc As String
    Private gsCuenta As String
    Private gsNDocUsuActivo As String
    Private gsTDocUsuActivo As String
    Private gsDato1 As String
    Private gsDato2 As String
    Private gsDato3 As String
    Private gsValor As String
    Private gsDescripcion As String

    ''' <summary>
    ''' Because XmlElement is applied to a list, XmlSerializer writes each DetTRX as a repeated
    ''' DetTRX element directly under the root, with no wrapping collection element. Renaming it
    ''' changes the XML that readers expect.
    ''' </summary>
    <DataMember()> _
    <XmlElement("DetTRX")> _
    Public Property Detalle() As List(Of DetTRX)
        Get
            Return goDetalle
        End Get
        Set(ByVal value As List(Of DetTRX))
            goDetalle = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("Memo")> _
    Public Property Memo() As String
        Get
            Return gsMemo
        End Get
        Set(ByVal value As String)
            gsMemo = value
        End Set
    End Property
    <DataMember()> _
    <XmlAttribute("Ref2")> _
    Public Property Ref2() As String
        Get
            Return gsRef2
        End Get
        Set(ByVal value As String)
            gsRef2 = value
        End Set
    End Property
    <DataMember()> _
    <XmlAttribute("Ref1")> _
    Public Property Ref1() As String
        Get
            Return gsRef1
        End Get
        Set(ByVal value As String)
            gsRef1 = value
        End Set
    End Property
    <DataMember()> _
    <XmlAttribute("Referencia")> _
    Public Property Referencia() As String
        Get
            Return gsReferencia
        End Get
        Set(ByVal value As String)
            gsReferencia = value
        End Set
    End Property
    <DataMember()> _
    <XmlAttribute("Tercero")> _
    Public Property Tercero() As String
        Get
            Return gsTercero
        End Get
        Set(ByVal value As String)
            gsTercero = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("IdDiario")> _
    Public Property IdDiario() As String
        Get
            ' CStr of the stored Long gives plain digits, so an instance that was never assigned
            ' reports "0".
            Return CStr(gsIdDiario)
        End Get
        Set(ByVal value As String)
            ' CLng parses the incoming text. Non-numeric text raises InvalidCastException, both
            ' from callers and during deserialization of the IdDiario attribute, and leaves the
            ' previous value unchanged.
            gsIdDiario = CLng(value)
        End Set
    End Property

    ''' <summary>
    ''' As an XML attribute the Date is written in the xs:dateTime text form. An unassigned value
    ''' serializes as the Date type's minimum.
    ''' </summary>
    <DataMember()> _
    <XmlAttribute("Fecha")> _
    Public Property Fecha() As Date
        Get
            Return gdFecha
        End Get
        Set(ByVal value As Date)
            gdFecha = value
        End Set
    End Property
    <DataMember()> _
    <XmlAttribute("IdTrx")> _
    Public Property IdTrx() As String
        Get
            Return gsIdTrx
        End Get
        Set(ByVal value As String)
            gsIdTrx = value
        End Set
    End Property
    <DataMember()> _
    <XmlAttribute("TDoc")> _
    Public Property TDoc() As String
        Get
            Return gsTDoc
        End Get
        Set(ByVal value As String)
            gsTDoc = value
        End Set
    End Property
    <DataMember()> _
    <XmlAttribute("NDoc")> _
    Public Property NDoc() As String
        Get
            Return gsNDoc
        End Get
        Set(ByVal value As String)
            gsNDoc = value
        End Set
    End Property
    <DataMember()> _
    <XmlAttribute("Cuenta")> _
    Public Property Cuenta() As String
        Get
            Return gsCuenta
        End Get
        Set(ByVal value As String)
            gsCuenta = value
        End Set
    End Property
    <DataMember()> _
    <XmlAttribute("TDocUsuActivo")> _
    Public Property TDocUsuActivo() As String
        Get
            Return gsTDocUsuActivo
        End Get
        Set(ByVal value As String)
            gsTDocUsuActivo = value
        End Set
    End Property
    <DataMember()> _
    <XmlAttribute("NDocUsuActivo")> _
    Public Property NDocUsuActivo() As String
        Get
            Return gsNDocUsuActivo
        End Get
        Set(ByVal value As String)
            gsNDocUsuActivo = value
        End Set
    End Property
    <DataMember()> _
    <XmlAttribute("Dato1")> _
     Public Property Dato1() As String
        Get
            Return gsDato1
        End Get
        Set(ByVal value As String)
            gsDato1 = value
        End Set
    End Property
    <DataMember()> _
    <XmlAttribute("Dato2")> _
     Public Property Dato2() As String
        Get
            Return gsDato2
        End Get
        Set(ByVal value As String)
            gsDato2 = value
        End Set
    End Property
    <DataMember()> _
    <XmlAttribute("Dato3")> _
     Public Property Dato3() As String
        Get
            Return gsDato3
        End Get
        Set(ByVal value As String)
            gsDato3 = value
        End Set
    End Property
    <DataMember()> _
    <XmlAttribute("Valor")> _
     Public Property Valor() As String
        Get
            Return gsValor
        End Get
        Set(ByVal value As String)
            gsValor = value
        End Set
    End Property
    ''' <summary>
    ''' Like the other members, this is serialized through the property rather than the field,
    ''' because DataMember sits on the property and the private fields carry no serialization
    ''' attributes of their own.
    ''' </summary>
    <DataMember()> _
    <XmlAttribute("Descripcion")> _
     Public Property Descripcion() As String
        Get
            Return gsDescripcion
        End Get
        Set(ByVal value As String)
            gsDescripcion = value
        End Set
    End Property
End Class
