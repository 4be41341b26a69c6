' Holds one detail line of a transaction as a data object that XmlSerializer writes as XML
' attributes under the DetTRX root, that DataContractSerializer handles through its data members,
' and that field-based formatters handle through its Serializable attribute. Each property only
' reads or writes its private field, so nothing is validated or derived here. Debito, Credito and
' Valor are independent values, and this class does not relate them to each other.
Imports System
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

<Serializable(), DataContract(), XmlRoot("DetTRX")> Public Class DetTRX

    Dim gsIdCuenta As Long
    Dim gsNombre As String
    Dim gsIdDiario As Long
    Dim gsIdDetalle As Long
    Dim gsTercero As String
    Dim gsMemo As String
    Dim gdDebito As Decimal
    Dim gdCredito As Decimal
    Dim gdValor As Decimal

    ''' <summary>
    ''' XmlSerializer always writes value-type attributes, so an unset Decimal amount such as Valor
    ''' appears as 0 rather than being left out.
    ''' </summary>
    <XmlAttribute("Valor"), DataMember()>
    Public Property Valor As Decimal
        Get
            Return gdValor
        End Get
        Set(value As Decimal)
            gdValor = value
        End Set
    End Property

    <XmlAttribute("Debito"), DataMember()>
    Public Property Debito As Decimal
        Get
            Return gdDebito
        End Get
        Set(value As Decimal)
            gdDebito = value
        End Set
    End Property

    <XmlAttribute("Credito"), DataMember()>
    Public Property Credito As Decimal
        Get
            Return gdCredito
        End Get
        Set(value As Decimal)
            gdCredito = value
        End Set
    End Property

    <XmlAttribute("Tercero"), DataMember()>
    Public Property Tercero As String
        Get
            Return gsTercero
        End Get
        Set(value As String)
            gsTercero = value
        End Set
    End Property

    <XmlAttribute("Nombre"), DataMember()>
    Public Property Nombre As String
        Get
            Return gsNombre
        End Get
        Set(value As String)
            gsNombre = value
        End Set
    End Property

    <XmlAttribute("Memo"), DataMember()>
    Public Property Memo As String
        Get
            Return gsMemo
        End Get
        Set(value As String)
            gsMemo = value
        End Set
    End Property

    <XmlAttribute("IdCuenta"), DataMember()>
    Public Property IdCuenta As Long
        Get
            Return gsIdCuenta
        End Get
        Set(value As Long)
            gsIdCuenta = value
        End Set
    End Property

    ''' <summary>
    ''' The String property wraps a Long field, so the setter converts the text and the getter
    ''' returns the number as text. For example, "0042" is stored as 42 and read back as "42", and
    ''' non-numeric text throws InvalidCastException when it is assigned.
    ''' </summary>
    <XmlAttribute("IdDiario"), DataMember()>
    Public Property IdDiario As String
        Get
            Return gsIdDiario
        End Get
        Set(value As String)
            gsIdDiario = value
        End Set
    End Property


    ''' <summary>
    ''' Uses the same String-over-Long conversion as IdDiario, so only numeric text can be assigned.
    ''' </summary>
    <XmlAttribute("IdDetalle"), DataMember()>
    Public Property IdDetalle As String
        Get
            Return gsIdDetalle
        End Get
        Set(value As String)
            gsIdDetalle = value
        End Set
    End Property

End Class
