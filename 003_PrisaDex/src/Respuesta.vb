' Stores one answer row that a Pregunta holds in its Respuestas list: four strings, Campo,
' DescCampo, ValorAnterior and ValorCambio, each written as an XML attribute and also marked as a
' DataContract member. Inside a Pregunta each instance appears as a RESPUESTAS element, which is
' also this class's XmlRoot name. An attribute whose string is Nothing is left out of the XML.
Imports System.Xml.Serialization
Imports System

<Serializable(), _
XmlRoot("RESPUESTAS"), _
System.Runtime.Serialization.DataContract()> _
Public Class Respuesta
    Private gsValorAnterior As String
    Private gsValorCambio As String
    Private gsCampo As String
    Private gsDescCampo As String

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("DescCampo")> _
    Public Property DescCampo() As String
        Get
            Return gsDescCampo
        End Get
        Set(ByVal value As String)
            gsDescCampo = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("ValorCambio")> _
    Public Property ValorCambio() As String
        Get
            Return gsValorCambio
        End Get
        Set(ByVal value As String)
            gsValorCambio = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Campo")> _
    Public Property Campo() As String
        Get
            Return gsCampo
        End Get
        Set(ByVal value As String)
            gsCampo = value
        End Set
    End Property


    ''' <summary>
    ''' Nothing ties ValorAnterior to ValorCambio; each is free text set on its own.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("ValorAnterior")> _
    Public Property ValorAnterior() As String
        Get
            Return gsValorAnterior
        End Get
        Set(ByVal value As String)
            gsValorAnterior = value
        End Set
    End Property
End Class
