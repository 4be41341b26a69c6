' Holds one charge record for a loan, identified by IdPrestamo, in a shape both XmlSerializer and
' DataContractSerializer can write under a PrestamosCargos root. Its members are plain get/set
' pairs with no validation and no computation: values such as Regla, Metodo and Metodologia are
' only stored as text. Scalar values are written as attributes, and the PrstmsCargoIntervalo list
' is written as repeated PRSTMSCARGOINTERVALO elements.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
''' <summary>
''' DataContract restricts the data-contract serializer to DataMember members, while Serializable
''' lets formatter-based serializers copy the private fields directly.
''' </summary>
<Serializable(), Global.System.Runtime.Serialization.DataContractAttribute()>
<System.Xml.Serialization.XmlRoot("PrestamosCargos")>
Public Class PrestamosCargos

    Private sidPrestamo As String
    Private stipoCargo As String
    Private sNombre As String
    ''' <summary>
    ''' dValor is a Double behind the Decimal Valor property, so values set there are read back
    ''' rounded to 15 significant digits. dValorCargo is exposed as Double with no conversion.
    ''' </summary>
    Private dValor As Double
    Private dValorCargo As Double
    ''' <summary>
    ''' FinIncluido, Activo and Orden are plain Integers, so a missing XML attribute leaves them at
    ''' 0.
    ''' </summary>
    Private iFinIncluido As Integer
    Private sMetodo As String
    Private sCuenta As String
    Private giOrden As Integer
    Private giActivo As Integer
    Private sRegla As String

    Private sSigla As String
    Private sMetodologia As String
    Private sDescripcion As String
    ''' <summary>
    ''' Backs AplicaAmortVar, which is kept as text rather than a Boolean, so any value the caller
    ''' supplies is stored as given.
    ''' </summary>
    Private sAplicaAmortVar As String

    <DataMember()> <System.Xml.Serialization.XmlAttribute("AplicaAmortVar")> Public Property AplicaAmortVar As String
        Get
            Return sAplicaAmortVar
        End Get
        Set(ByVal value As String)
            sAplicaAmortVar = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("Regla")>
    Public Property Regla As String
        Get
            Return sRegla
        End Get
        Set(ByVal value As String)
            sRegla = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("Sigla")> <DataMember()>
    Public Property Sigla As String
        Get
            Return sSigla
        End Get
        Set(ByVal value As String)
            sSigla = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("Metodologia")> <DataMember()>
    Public Property Metodologia As String
        Get
            Return sMetodologia
        End Get
        Set(ByVal value As String)
            sMetodologia = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("Activo")> <DataMember()>
    Public Property Activo As Integer
        Get
            Return giActivo
        End Get
        Set(ByVal value As Integer)
            giActivo = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("Orden")>
    Public Property Orden As Integer
        Get
            Return giOrden
        End Get
        Set(ByVal value As Integer)
            giOrden = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("Descripcion")> <DataMember()>
    Public Property Descripcion As String
        Get
            Return sDescripcion
        End Get
        Set(ByVal value As String)
            sDescripcion = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("ValorCargo")>
    Public Property ValorCargo As Double
        Get
            Return dValorCargo
        End Get
        Set(ByVal value As Double)
            dValorCargo = value
        End Set
    End Property


    <System.Xml.Serialization.XmlAttribute("IdPrestamo")> <DataMember()>
    Public Property IdPrestamo() As String
        Get
            Return sidPrestamo
        End Get
        Set(value As String)
            sidPrestamo = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("TipoCargo")> <DataMember()>
    Public Property TipoCargo() As String
        Get
            Return stipoCargo
        End Get
        Set(value As String)
            stipoCargo = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("Nombre")> <DataMember()>
    Public Property Nombre() As String
        Get
            Return sNombre
        End Get
        Set(value As String)
            sNombre = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("Valor")>
    Property Valor() As Decimal
        Get
            ' The property has no access modifier, which VB treats as Public, so it is serialized
            ' like the others.
            Return dValor
        End Get
        Set(value As Decimal)
            dValor = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("FinIncluido")>
    Public Property FinIncluido() As Integer
        Get
            Return iFinIncluido
        End Get
        Set(value As Integer)
            iFinIncluido = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("Metodo")> <DataMember()>
    Public Property Metodo() As String
        Get
            Return sMetodo
        End Get
        Set(value As String)
            sMetodo = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("Cuenta")>
    Public Property Cuenta() As String
        Get
            Return sCuenta
        End Get
        Set(value As String)
            sCuenta = value
        End Set
    End Property
    ''' <summary>
    ''' Auto-implemented properties with compiler-generated backing fields; each starts as Nothing.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("IdCargo")> Public Property IdCargo As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("Cargo")> Public Property Cargo As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("IdVariable")> Public Property IdVariable As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("Attributes")> Public Property Attributes As String
    ''' <summary>
    ''' XMLConfig holds its content as a string attribute, so XmlSerializer escapes any markup
    ''' inside it rather than nesting it as elements.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("XMLConfig")> Public Property XMLConfig As String
    ''' <summary>
    ''' The initializer creates the list whenever the object is built with New, so it is not Nothing
    ''' then. DataContractSerializer runs neither constructors nor initializers, so after that
    ''' serializer reads a record with no intervals the property can be Nothing.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlElement("PRSTMSCARGOINTERVALO")> Public Property IntervalosCargos As New List(Of PrstmsCargoIntervalo)
End Class
