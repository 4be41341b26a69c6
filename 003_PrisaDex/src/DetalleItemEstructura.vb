' Carries one label and value pair tied to a capture identifier, serialized under the DETALLEE
' root with each property as an XML attribute and as a data contract member.
Imports System
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

<Serializable(), DataContract(), XmlRoot("DETALLEE")> Public Class DetalleItemEstructura

    Dim gsDELabel As String
    Dim gsDEValor As String
    Dim gsDEIdCaptura As String


    ''' <summary>
    ''' XmlSerializer leaves out string attributes whose value is Nothing, and an attribute missing
    ''' from the input deserializes back to Nothing.
    ''' </summary>
    <XmlAttribute("DELabel"), DataMember()>
    Public Property DELabel As String
        Get
            Return gsDELabel
        End Get
        Set(ByVal value As String)
            gsDELabel = value
        End Set
    End Property

    <XmlAttribute("DEValor"), DataMember()>
    Public Property DEValor As String
        Get
            Return gsDEValor
        End Get
        Set(ByVal value As String)
            gsDEValor = value
        End Set
    End Property

    <XmlAttribute("DEIdCaptura"), DataMember()>
    Public Property DEIdCaptura As String
        Get
            Return gsDEIdCaptura
        End Get
        Set(ByVal value As String)
            gsDEIdCaptura = value
        End Set
    End Property

End Class
