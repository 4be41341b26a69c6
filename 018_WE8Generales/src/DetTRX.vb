Imports System.Runtime.Serialization
Imports System.Xml.Serialization

''' <summary>
''' Carries one transaction detail line. Each property is both a DataContract member and an XML
''' attribute of the DetTRX element, backed by a private field.
''' </summary>
<Serializable()>
<XmlRoot("DetTRX")>
<DataContract()>
Public Class DetTRX
    ''' <summary>
    ''' The field prefixes do not follow the stored types: gsIdCuenta, gsIdDiario and gsIdDetalle
    ''' hold Long values.
    ''' </summary>
    Private gsIdCuenta As Long
    Private gsNombre As String
    Private gsIdDiario As Long
    Private gsIdDetalle As Long
    Private gsTercero As String
    Private gsMemo As String
    ''' <summary>
    ''' Debito, Credito and Valor are stored independently; nothing here derives Valor from the
    ''' other two.
    ''' </summary>
    Private gdDebito As Decimal
    Private gdCredito As Decimal
    Private gdValor As Decimal
    <DataMember()>
    <XmlAttribute("Valor")>
    Public Property Valor As Decimal
        Get
            Return Me.gdValor
        End Get
        Set(ByVal value As Decimal)
            Me.gdValor = value
        End Set
    End Property
    <DataMember()>
    <XmlAttribute("Debito")>
    Public Property Debito As Decimal
        Get
            Return Me.gdDebito
        End Get
        Set(ByVal value As Decimal)
            Me.gdDebito = value
        End Set
    End Property
    <DataMember()>
    <XmlAttribute("Credito")>
    Public Property Credito As Decimal
        Get
            Return Me.gdCredito
        End Get
        Set(ByVal value As Decimal)
            Me.gdCredito = value
        End Set
    End Property
    <DataMember()>
    <XmlAttribute("Tercero")>
    Public Property Tercero As String
        Get
            Return Me.gsTercero
        End Get
        Set(ByVal value As String)
            Me.gsTercero = value
        End Set
    End Property
    <DataMember()>
    <XmlAttribute("Nombre")>
    Public Property Nombre As String
        Get
            Return Me.gsNombre
        End Get
        Set(ByVal value As String)
            Me.gsNombre = value
        End Set
    End Property
    <DataMember()>
    <XmlAttribute("Memo")>
    Public Property Memo As String
        Get
            Return Me.gsMemo
        End Get
        Set(ByVal value As String)
            Me.gsMemo = value
        End Set
    End Property
    <DataMember()>
    <XmlAttribute("IdCuenta")>
    Public Property IdCuenta As Long
        Get
            Return Me.gsIdCuenta
        End Get
        Set(ByVal value As Long)
            Me.gsIdCuenta = value
        End Set
    End Property
    ''' <summary>
    ''' IdDiario is exposed as String over a Long field. The getter turns the number into text, and
    ''' the setter converts text back through the language's implicit conversion. A non-numeric
    ''' string therefore throws InvalidCastException, and a decimal string is rounded to a whole
    ''' number.
    ''' </summary>
    <DataMember()>
    <XmlAttribute("IdDiario")>
    Public Property IdDiario As String
        Get
            Return Me.gsIdDiario
        End Get
        Set(ByVal value As String)
            Me.gsIdDiario = value
        End Set
    End Property
    ''' <summary>
    ''' The same String-over-Long conversion as IdDiario applies here.
    ''' </summary>
    <DataMember()>
    <XmlAttribute("IdDetalle")>
    Public Property IdDetalle As String
        Get
            Return Me.gsIdDetalle
        End Get
        Set(ByVal value As String)
            Me.gsIdDetalle = value
        End Set
    End Property
End Class
