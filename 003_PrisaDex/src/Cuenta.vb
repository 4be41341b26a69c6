' Describes an account as a flat set of sixteen values. It can be written as a CUENTA XML element
' with each value as an attribute, or passed through data-contract or binary serialization. Every
' property passes straight through to one private field, with no validation, defaults or derived
' values, so any rule about identifiers, currency or rates is up to the caller. Properties with no
' access keyword, such as Categoria, are still Public, because that is the Visual Basic default
' inside a class.
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Runtime.Serialization
<Serializable> _
<XmlRoot("CUENTA")> _
<DataContract()> _
Public Class Cuenta
    ''' <summary>
    ''' The fields are private, so XmlSerializer and the data-contract serializer reach them only
    ''' through the attributed properties. Binary serialization writes the fields themselves.
    ''' </summary>
    Private isIdCuenta As String
    Private isCategoria As String
    Private isNombre As String
    Private isRef2 As String
    Private isRef1 As String
    Private isNumero As String
    Private idFechaInicial As Date
    Private idSaldoinicial As Decimal
    Private isMoneda As String
    Private isConversion As String
    Private isTipo As String
    Private idTasa As Decimal
    Private isRef3 As String
    Private isRef4 As String
    Private isRef5 As String
    Private isIdUsuario As String



    ''' <summary>
    ''' DataMember has no Order or Name here, so the data-contract serializer uses each property's
    ''' name and writes the members in alphabetical order, not in the order declared here.
    ''' </summary>
    <DataMember()> _
    <XmlAttribute("IdCuenta")> _
    Public Property IdCuenta As String
        Get
            Return isIdCuenta
        End Get
        Set(ByVal value As String)
            isIdCuenta = value
        End Set
    End Property


    <DataMember()> _
    <XmlAttribute("Categoria")> _
    Property Categoria() As String
        Get
            Return isCategoria
        End Get
        Set(ByVal value As String)
            isCategoria = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("Nombre")> _
    Public Property Nombre() As String
        Get
            Return isNombre
        End Get
        Set(ByVal value As String)
            isNombre = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("Ref2")> _
    Public Property Ref2() As String
        Get
            Return isRef2
        End Get
        Set(ByVal value As String)
            isRef2 = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("Ref1")> _
    Public Property Ref1() As String
        Get
            Return isRef1
        End Get
        Set(ByVal value As String)
            isRef1 = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("Numero")> _
    Public Property Numero() As String
        Get
            Return isNumero
        End Get
        Set(ByVal value As String)
            isNumero = value
        End Set
    End Property

    ''' <summary>
    ''' An unset FechaInicial holds Date.MinValue rather than Nothing, so it is still written as an
    ''' attribute. XmlSerializer formats it as an xs:dateTime string.
    ''' </summary>
    <DataMember()> _
    <XmlAttribute("FechaInicial")> _
    Public Property FechaInicial() As Date
        Get
            Return idFechaInicial
        End Get
        Set(ByVal value As Date)
            idFechaInicial = value
        End Set
    End Property

    ''' <summary>
    ''' Saldoinicial and Tasa are Decimal, so they keep exact base-ten values and are 0 when never
    ''' assigned.
    ''' </summary>
    <DataMember()> _
    <XmlAttribute("Saldoinicial")> _
    Public Property Saldoinicial() As Decimal
        Get
            Return idSaldoinicial
        End Get
        Set(ByVal value As Decimal)
            idSaldoinicial = value
        End Set
    End Property

    ''' <summary>
    ''' Moneda and Conversion are free strings. A string property left as Nothing is left out of the
    ''' XML output rather than written as an empty attribute.
    ''' </summary>
    <DataMember()> _
    <XmlAttribute("Moneda")> _
    Public Property Moneda() As String
        Get
            Return isMoneda
        End Get
        Set(ByVal value As String)
            isMoneda = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("Conversion")> _
    Public Property Conversion() As String
        Get
            Return isConversion
        End Get
        Set(ByVal value As String)
            isConversion = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("Tipo")> _
    Public Property Tipo() As String
        Get
            Return isTipo
        End Get
        Set(ByVal value As String)
            isTipo = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("Tasa")> _
    Public Property Tasa() As Decimal
        Get
            Return idTasa
        End Get
        Set(ByVal value As Decimal)
            idTasa = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("Ref3")> _
    Public Property Ref3() As String
        Get
            Return isRef3
        End Get
        Set(ByVal value As String)
            isRef3 = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("Ref4")> _
    Public Property Ref4() As String
        Get
            Return isRef4
        End Get
        Set(ByVal value As String)
            isRef4 = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("Ref5")> _
    Public Property Ref5() As String
        Get
            Return isRef5
        End Get
        Set(ByVal value As String)
            isRef5 = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("IdUsuario")> _
    Public Property IdUsuario() As String
        Get
            Return isIdUsuario
        End Get
        Set(ByVal value As String)
            isIdUsuario = value
        End Set
    End Property

End Class
