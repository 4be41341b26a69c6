''' <summary>
''' Contiene la informacion de la Pregunta y las respuestas que se dieron
''' una pregunta puede tener varias respuestas que tengan diferentes valores en diferentes momentos
''' </summary>
''' <remarks></remarks>
<Serializable()> _
<System.Runtime.Serialization.DataContract()> _
<System.Xml.Serialization.XmlRoot("PREGUNTAS")> _
Public Class Pregunta

  ''' <summary>
  ''' Question number that VerificacionT uses as its lookup key, comparing it with the text it is
  ''' given.
  ''' </summary>
  Private giNoPregunta As Integer
  Private gsDescripcion As String

  Private gsObservaciones As String

  ''' <summary>
  ''' Like the other string fields, this starts as Nothing. XmlSerializer omits a Nothing attribute,
  ''' so an unset Valor produces no Valor attribute at all.
  ''' </summary>
  Private gsValor As String

  ''' <summary>
  ''' Defaults to False here. VerificacionT sets it to True when it creates a question and leaves it
  ''' as it was when it updates one.
  ''' </summary>
  Private gbCalificacion As Boolean
  Private gsTipoImp As String

  ''' <summary>
  ''' The class never creates this list, so Respuestas is Nothing until a list is assigned, and
  ''' callers must check before adding to it.
  ''' </summary>
  Private goRespuestas As List(Of Respuesta)

   Private goEstructura As Estructura
   Private gsSeccion As String

  <System.Runtime.Serialization.DataMember()> _
  <System.Xml.Serialization.XmlAttribute("Seccion")> _
  Public Property Seccion() As String
   Get
     Return gsSeccion
   End Get
   Set(ByVal value As String)
     gsSeccion = value
   End Set
  End Property

  <System.Runtime.Serialization.DataMember()> _
  <System.Xml.Serialization.XmlElement("ESTRUCTURA")> _
  Public Property Estructura() As Estructura
    Get
      Return goEstructura
    End Get
    Set(ByVal value As Estructura)
      goEstructura = value
    End Set
  End Property
  ''' <summary>
  ''' XmlElement on a list makes XmlSerializer write each Respuesta as its own RESPUESTAS child of
  ''' PREGUNTAS, with no wrapping element. Reading collects them back in document order.
  ''' </summary>
  <System.Runtime.Serialization.DataMember()> _
  <System.Xml.Serialization.XmlElement("RESPUESTAS")> _
  Public Property Respuestas() As List(Of Respuesta)
    Get
      Return goRespuestas
    End Get
    Set(ByVal value As List(Of Respuesta))
      goRespuestas = value
    End Set
  End Property
  ''' <summary>
  ''' Serialized under the short attribute name tipo, not TipoImp, so anything that writes or reads
  ''' the XML must use that name.
  ''' </summary>
  <System.Runtime.Serialization.DataMember()> _
  <System.Xml.Serialization.XmlAttribute("tipo")> _
  Public Property TipoImp() As String
    Get
      Return gsTipoImp
    End Get
    Set(ByVal value As String)
      gsTipoImp = value
    End Set
  End Property
  <System.Runtime.Serialization.DataMember()> _
  <System.Xml.Serialization.XmlAttribute("Valor")> _
  Public Property Valor() As String
    Get
      Return gsValor
    End Get
    Set(ByVal value As String)
      gsValor = value
    End Set
  End Property

  ''' <summary>
  ''' Integer attribute, so a non-numeric NoPregunta value in the XML makes deserialization fail.
  ''' </summary>
  <System.Runtime.Serialization.DataMember()> _
  <System.Xml.Serialization.XmlAttribute("NoPregunta")> _
  Public Property NoPregunta() As Integer
    Get
      Return giNoPregunta
    End Get
    Set(ByVal value As Integer)
      giNoPregunta = value
    End Set
  End Property
   
  <System.Runtime.Serialization.DataMember()> _
  <System.Xml.Serialization.XmlAttribute("Descripcion")> _
  Public Property Descripcion() As String
    Get
      Return gsDescripcion
    End Get
    Set(ByVal value As String)
      gsDescripcion = value
    End Set
  End Property
  <System.Runtime.Serialization.DataMember()> _
  <System.Xml.Serialization.XmlAttribute("Observaciones")> _
  Public Property Observaciones() As String
    Get
      Return gsObservaciones
    End Get
    Set(ByVal value As String)
      gsObservaciones = value
    End Set
  End Property
  <System.Runtime.Serialization.DataMember()> _
  <System.Xml.Serialization.XmlAttribute("Calificacion")> _
  Public Property Calificacion() As Boolean
    Get
      Return gbCalificacion
    End Get
    Set(ByVal value As Boolean)
      gbCalificacion = value
    End Set
  End Property

End Class
