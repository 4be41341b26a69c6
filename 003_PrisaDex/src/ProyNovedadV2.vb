' Describes a project of the ProyNovedad kind: the inherited Proyecto attributes plus Pagaduria,
' its name, a value and the list of detail entries. It serializes under the root element
' ProyNovedad rather than its class name.
Imports System.Collections.Generic
Imports System.Xml.Serialization

<XmlRoot("ProyNovedad")> <Serializable> <System.Runtime.Serialization.DataContract()> Public Class ProyNovedadV2
    Inherits Proyecto

    ''' <summary>
    ''' XmlElement on the list writes each entry as a ProyNovedadDetalle element directly under the
    ''' root, with no wrapping element.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlElement("ProyNovedadDetalle")> Public Property Detalle() As List(Of ProyNovedadDetalle)
        Get
            Return gcDetalle
        End Get
        Set(ByVal value As List(Of ProyNovedadDetalle))
            gcDetalle = value
        End Set
    End Property
    Private gcDetalle As List(Of ProyNovedadDetalle)

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Pagaduria")> Public Property Pagaduria() As Int32
        Get
            Return giPagaduria
        End Get
        Set(ByVal value As Int32)
            giPagaduria = value
        End Set
    End Property
    Private giPagaduria As Int32

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("NombrePagaduria")> Public Property NombrePagaduria() As String
        Get
            Return gsPagaduria
        End Get
        Set(ByVal value As String)
            gsPagaduria = value
        End Set
    End Property
    Private gsPagaduria As String

    ''' <summary>
    ''' ValorNovedad is kept in its own field and is not computed from the Valor of the detail
    ''' entries.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("ValorNovedad")> Public Property ValorNovedad() As Double
        Get
            Return gdValor
        End Get
        Set(ByVal value As Double)
            gdValor = value
        End Set
    End Property
    Private gdValor As Double

End Class
