' Holds one question record that VerificacionT keeps in its Preguntas list, shaped for both
' XmlSerializer and DataContract serialization. Scalar values become XML attributes, while the
' Estructura object and the Respuestas list become child elements. VerificacionT maps each list
' item to a PREGUNTAS element, so the XmlRoot name here matches the element a question gets inside
' a report. No member computes anything: the class only stores values set by
' VerificacionT.adicionarPregunta or by a serializer.
Imports System.Xml.Serialization
Imports System.Collections.Generic
Imports System

<Serializable(), _
System.Runtime.Serialization.DataContract(), _
XmlRoot("PREGUNTAS")> _
Public Class Pregunta
    Private giNoPregunta As Integer
    Private gsDescripcion As String
    Private gsObservaciones As String
    Private gsValor As String
    Private gbCalificacion As Boolean
    Private gsTipoImp As String
    Private goRespuestas As List(Of Respuesta)
    Private goEstructura As Estructura

    <System.Runtime.Serialization.DataMember()> _
    <XmlElement("ESTRUCTURA")> _
    Public Property Estructura() As Estructura
        Get
            Return goEstructura
        End Get
        Set(ByVal value As Estructura)
            goEstructura = value
        End Set
    End Property

    ''' <summary>
    ''' XmlElement on a list writes no wrapper element: each Respuesta becomes its own RESPUESTAS
    ''' child directly under the question, the same name as Respuesta's XmlRoot. The list is Nothing
    ''' until assigned, since the class has no constructor.
    ''' </summary>
    <XmlElement("RESPUESTAS")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property Respuestas() As List(Of Respuesta)
        Get
            Return goRespuestas
        End Get
        Set(ByVal value As List(Of Respuesta))
            goRespuestas = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("tipo")> _
    Public Property TipoImp() As String
        Get
            Return gsTipoImp
        End Get
        Set(ByVal value As String)
            gsTipoImp = value
        End Set
    End Property


    <XmlAttribute("Valor")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property Valor() As String
        Get
            Return gsValor
        End Get
        Set(ByVal value As String)
            gsValor = value
        End Set
    End Property

    ''' <summary>
    ''' Integer, while VerificacionT passes question numbers as strings, so they are converted on
    ''' the way in; "07" is stored as 7.
    ''' </summary>
    <XmlAttribute("NoPregunta")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property NoPregunta() As Integer
        Get
            Return giNoPregunta
        End Get
        Set(ByVal value As Integer)
            giNoPregunta = value
        End Set
    End Property

    <XmlAttribute("Descripcion")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property Descripcion() As String
        Get
            Return gsDescripcion
        End Get
        Set(ByVal value As String)
            gsDescripcion = value
        End Set
    End Property

    <XmlAttribute("Observaciones")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property Observaciones() As String
        Get
            Return gsObservaciones
        End Get
        Set(ByVal value As String)
            gsObservaciones = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer writes this as the xs:boolean text true or false.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Calificacion")> _
    Public Property Calificacion() As Boolean
        Get
            Return gbCalificacion
        End Get
        Set(ByVal value As Boolean)
            gbCalificacion = value
        End Set
    End Property
End Class
