' Defines a structure with a code, a description and a label, plus a list of ItemEstructura
' entries. It is serialized under the ESTRUCTURA root, with the scalar fields as attributes and
' the entries as child elements.
Imports System
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

<Serializable(), DataContract()> <XmlRoot("ESTRUCTURA")> Public Class Estructura


    Dim gsESCodigo As String
    Dim gsESDescripcion As String
    Dim gsESLabel As String

    ''' <summary>
    ''' The list is not initialized, so Detalle stays Nothing until a list is assigned to it.
    ''' </summary>
    Dim goDetalle As List(Of ItemEstructura)

    ''' <summary>
    ''' Each entry in the list is written as its own ITEMDETALLEE element directly under ESTRUCTURA,
    ''' with no element wrapped around the collection.
    ''' </summary>
    <XmlElement("ITEMDETALLEE"), DataMember()>
    Public Property Detalle As List(Of ItemEstructura)
        Get
            Return goDetalle
        End Get
        Set(value As List(Of ItemEstructura))
            goDetalle = value
        End Set
    End Property

    <XmlAttribute("ESCodigo"), DataMember()>
    Public Property ESCodigo As String
        Get
            Return gsESCodigo
        End Get
        Set(ByVal value As String)
            gsESCodigo = value
        End Set
    End Property

    <XmlAttribute("ESDescripcion"), DataMember()>
    Public Property ESDescripcion As String
        Get
            Return gsESDescripcion
        End Get
        Set(ByVal value As String)
            gsESDescripcion = value
        End Set
    End Property

    <XmlAttribute("ESLabel"), DataMember()>
    Public Property ESLabel As String
        Get
            Return gsESLabel
        End Get
        Set(ByVal value As String)
            gsESLabel = value
        End Set
    End Property

End Class
