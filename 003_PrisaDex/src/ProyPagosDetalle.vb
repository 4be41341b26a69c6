' Holds one payment detail line: IdLorrinix, a loan identifier, an amount, an XMLTrx payload and a
' Decimal code. Each property only stores into its own private field.
Imports System.Xml.Serialization

<XmlRoot("ProyPagosDetalle")> <Serializable> <System.Runtime.Serialization.DataContract()> Public Class ProyPagosDetalle
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("IdLorrinix")> Public Property IdLorrinix() As String
        Get
            Return gsIdLorrinix
        End Get
        Set(ByVal value As String)
            gsIdLorrinix = value
        End Set
    End Property
    Private gsIdLorrinix As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Ctivo")> Public Property Ctivo() As String
        Get
            Return gsCtivo
        End Get
        Set(ByVal value As String)
            gsCtivo = value
        End Set
    End Property
    Private gsCtivo As String

    ''' <summary>
    ''' Valor and IdPrestamo are Doubles, so integers above 2^53 (9,007,199,254,740,992) cannot all
    ''' be held exactly.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Valor")> Public Property Valor() As Double
        Get
            Return gsValor
        End Get
        Set(ByVal value As Double)
            gsValor = value
        End Set
    End Property
    Private gsValor As Double

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("IdPrestamo")> Public Property IdPrestamo() As Double
        Get
            Return gsIdPrestamo
        End Get
        Set(ByVal value As Double)
            gsIdPrestamo = value
        End Set
    End Property
    Private gsIdPrestamo As Double

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("XMLTrx")> Public Property XMLTrx() As String
        Get
            Return gsXMLTrx
        End Get
        Set(ByVal value As String)
            gsXMLTrx = value
        End Set
    End Property
    Private gsXMLTrx As String

    ''' <summary>
    ''' CodCtivo is written as a child element named CodCtivoD, while every other member here is an
    ''' attribute. A reader must look for that element and not for a CodCtivo attribute.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlElement("CodCtivoD")> Public Property CodCtivo() As Decimal
        Get
            Return gdCodCtivo
        End Get
        Set(ByVal value As Decimal)
            gdCodCtivo = value
        End Set
    End Property
    Private gdCodCtivo As Decimal
End Class
