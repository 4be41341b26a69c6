' Holds a list of Pregunta objects with a request number, a user id and a Calificacion flag,
' serializable to XML and as a DataContract. Lookups and updates use a predicate, buscaPregunta,
' that takes no search argument. For that reason getPregunta and adicionarPregunta first store the
' wanted number in gsNumPregunta and then pass the predicate to List.Exists and List.Find. That
' field is state shared between calls and must be set before any use of buscaPregunta.
Imports System.Xml.Serialization
Imports System.Collections.Generic
Imports System

<Serializable(), _
System.Runtime.Serialization.DataContract(), _
XmlRoot("INFORMETELEFONICO")> _
Public Class VerificacionT
    Private gsNoSolicitud As String
    Private gbCalificacion As Boolean
    Private goPreguntas As List(Of Pregunta)
    Private gsIdUsuario As String
    Private gsNumPregunta As String

    ''' <summary>
    ''' Starting with an empty list lets getPregunta and adicionarPregunta run on a new instance; if
    ''' Preguntas is later set to Nothing, both throw.
    ''' </summary>
    Public Sub New()
        goPreguntas = New List(Of Pregunta)
    End Sub

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("IdUsuario")> _
    Public Property IdUsuario() As String
        Get
            Return gsIdUsuario
        End Get
        Set(ByVal value As String)
            gsIdUsuario = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Solicitud")> _
    Public Property Solicitud() As String
        Get
            Return gsNoSolicitud
        End Get
        Set(ByVal value As String)
            gsNoSolicitud = value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as String over a Boolean field, so VB converts both ways. A get returns "True" or
    ''' "False", which XmlSerializer writes as is rather than as lowercase xs:boolean. A set accepts
    ''' text such as "true" or "1", but throws InvalidCastException on text like "yes".
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Calificacion")> _
    Public Property Calificacion() As String
        Get
            Return gbCalificacion
        End Get
        Set(ByVal value As String)
            gbCalificacion = value
        End Set
    End Property


    <System.Runtime.Serialization.DataMember()> _
    <XmlElement("PREGUNTAS")> _
    Public Property Preguntas() As List(Of Pregunta)
        Get
            Return goPreguntas
        End Get
        Set(ByVal value As List(Of Pregunta))
            goPreguntas = value
        End Set
    End Property

    Private Function buscaPregunta(ByVal pi_oPregunta As Pregunta) As Boolean
        buscaPregunta = False
        ' Integer compared with String: VB converts the string to a number, so "07" matches
        ' question 7, and a non-numeric gsNumPregunta throws InvalidCastException.
        If pi_oPregunta.NoPregunta = gsNumPregunta Then
            buscaPregunta = True
        End If
    End Function

    ''' <summary>
    ''' Returns the first match, or Nothing when none matches.
    ''' </summary>
    Public Function getPregunta(ByVal sNoPregunta As String) As Pregunta
        gsNumPregunta = sNoPregunta
        If goPreguntas.Exists(AddressOf buscaPregunta) = True Then
            getPregunta = goPreguntas.Find(AddressOf buscaPregunta)
        Else
            getPregunta = Nothing
        End If
    End Function

    ''' <summary>
    ''' Updates the first question with this number, or appends a new one. An update leaves
    ''' Calificacion as it was. The given Respuestas list and Estructura are stored as the
    ''' same objects, not copies.
    ''' </summary>
    Public Sub adicionarPregunta(ByVal sNoPregunta As String, ByVal sObservaciones As String, _
                                 ByVal sDescripcion As String, ByVal sValor As String, _
                                 ByVal sTipoImp As String, ByVal ioRespuestas As List(Of Respuesta), _
                                 ByVal ioEstructura As Estructura)
        Dim oPregunta As Pregunta

        gsNumPregunta = sNoPregunta
        If goPreguntas.Exists(AddressOf buscaPregunta) = True Then
            ' Each Find rescans with the same predicate and returns the same first match, so all
            ' six assignments land on one question; later entries with the same number are never
            ' touched.
            goPreguntas.Find(AddressOf buscaPregunta).Observaciones = sObservaciones
            goPreguntas.Find(AddressOf buscaPregunta).Descripcion = sDescripcion
            goPreguntas.Find(AddressOf buscaPregunta).Valor = sValor
            goPreguntas.Find(AddressOf buscaPregunta).TipoImp = sTipoImp
            goPreguntas.Find(AddressOf buscaPregunta).Respuestas = ioRespuestas
            goPreguntas.Find(AddressOf buscaPregunta).Estructura = ioEstructura
        Else
            oPregunta = New Pregunta
            ' String to Integer conversion: a non-numeric sNoPregunta throws InvalidCastException
            ' here, before anything is added.
            oPregunta.NoPregunta = sNoPregunta
            oPregunta.Calificacion = True
            oPregunta.Observaciones = sObservaciones
            oPregunta.Descripcion = sDescripcion
            oPregunta.Valor = sValor
            oPregunta.TipoImp = sTipoImp
            oPregunta.Respuestas = ioRespuestas
            oPregunta.Estructura = ioEstructura
            goPreguntas.Add(oPregunta)
        End If
    End Sub

End Class
