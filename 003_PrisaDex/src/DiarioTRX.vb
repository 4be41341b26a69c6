' Groups a header (identifier, date, Tercero, three reference fields and a memo) with a list of
' DetTRX lines, so one object carries the whole transaction. The header fields become attributes
' on the DiarioTRX element, and each detail line becomes a nested DetTRX element that is
' serialized with its own attributes.
Imports System
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

<Serializable(), DataContract(), XmlRoot("DiarioTRX")> Public Class DiarioTRX

    Dim gsIdDiario As Long
    Dim gdFecha As Date
    Dim gsTercero As String
    Dim gsReferencia As String
    Dim gsRef1 As String
    Dim gsRef2 As String
    Dim gsMemo As String

    ''' <summary>
    ''' The list starts as Nothing, so callers must assign a list to Detalle before adding lines, or
    ''' Add throws NullReferenceException.
    ''' </summary>
    Dim goDetalle As List(Of DetTRX)

    ''' <summary>
    ''' XmlElement on a list property writes each DetTRX as a repeated sibling element directly
    ''' inside DiarioTRX, with no element wrapped around the collection.
    ''' </summary>
    <XmlElement("DetTRX"), DataMember()>
    Public Property Detalle As List(Of DetTRX)
        Get
            Return goDetalle
        End Get
        Set(value As List(Of DetTRX))
            goDetalle = value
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

    <XmlAttribute("Ref2"), DataMember()>
    Public Property Ref2 As String
        Get
            Return gsRef2
        End Get
        Set(value As String)
            gsRef2 = value
        End Set
    End Property

    <XmlAttribute("Ref1"), DataMember()>
    Public Property Ref1 As String
        Get
            Return gsRef1
        End Get
        Set(value As String)
            gsRef1 = value
        End Set
    End Property

    <XmlAttribute("Referencia"), DataMember()>
    Public Property Referencia As String
        Get
            Return gsReferencia
        End Get
        Set(value As String)
            gsReferencia = value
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

    ''' <summary>
    ''' This String property sits over a Long field and follows the same conversion rule as
    ''' DetTRX.IdDiario: "007" reads back as "7", and non-numeric text fails when it is assigned.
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


    <XmlAttribute("Fecha"), DataMember()>
    Public Property Fecha As Date
        Get
            Return gdFecha
        End Get
        Set(value As Date)
            gdFecha = value
        End Set
    End Property


End Class
