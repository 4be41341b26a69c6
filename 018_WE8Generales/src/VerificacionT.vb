''' <summary>
''' Objeto que almacena el informe telefonico y sus preguntas
''' </summary>
''' <remarks></remarks>
<Serializable()> _
<System.Runtime.Serialization.DataContract()> _
<System.Xml.Serialization.XmlRoot("INFORMETELEFONICO")> _
Public Class VerificacionT
  Private gsNoSolicitud As String

  Private gbCalificacion As Boolean
  Private goPreguntas As List(Of Pregunta)
  Private gsIdUsuario As String
  ''' <summary>
  ''' Search key read by buscaPregunta. A Predicate receives only the list item, so getPregunta and
  ''' adicionarPregunta set this field before each Exists or Find. Because it is private and
  ''' unmarked, it is not serialized.
  ''' </summary>
  Private gsNumPregunta As String
  ''' <summary>
  ''' The list is created here, so Preguntas is empty rather than Nothing on a new instance.
  ''' </summary>
  Public Sub New()
    goPreguntas = New List(Of Pregunta)
  End Sub

  <System.Runtime.Serialization.DataMember()> _
<System.Xml.Serialization.XmlAttribute("IdUsuario")> _
  Public Property IdUsuario() As String
    Get
      Return gsIdUsuario
    End Get
    Set(ByVal value As String)
      gsIdUsuario = value
    End Set
  End Property

  <System.Runtime.Serialization.DataMember()> _
  <System.Xml.Serialization.XmlAttribute("Solicitud")> _
  Public Property Solicitud() As String
    Get
      Return gsNoSolicitud
    End Get
    Set(ByVal value As String)
      gsNoSolicitud = value
    End Set
  End Property

  ''' <summary>
  ''' Exposed as a String over a Boolean field. The getter returns True or False as text, and the
  ''' setter converts text, so a value that is not a Boolean string throws.
  ''' </summary>
  <System.Runtime.Serialization.DataMember()> _
  <System.Xml.Serialization.XmlAttribute("Calificacion")> _
  Public Property Calificacion() As String
    Get
      Return gbCalificacion
    End Get
    Set(ByVal value As String)
      gbCalificacion = value
    End Set
  End Property

  <System.Runtime.Serialization.DataMember()> _
  <System.Xml.Serialization.XmlElement("PREGUNTAS")> _
  Public Property Preguntas() As List(Of Pregunta)
    Get
      Return goPreguntas
    End Get
    Set(ByVal value As List(Of Pregunta))
      goPreguntas = value
    End Set
  End Property
  ''' <summary>
  ''' Compares the Integer NoPregunta with the string key through implicit numeric conversion, so 07
  ''' matches question 7 and a non-numeric key throws.
  ''' </summary>
  Private Function buscaPregunta(ByVal pi_oPregunta As Pregunta) As Boolean
    Dim lbResult As Boolean = False
    If pi_oPregunta.NoPregunta = gsNumPregunta Then
      lbResult = True
    End If
    Return lbResult
  End Function
  ''' <summary>
  ''' Returns the first question whose number matches, or Nothing when none does.
  ''' </summary>
  Public Function getPregunta(ByVal sNoPregunta As String) As Pregunta
    gsNumPregunta = sNoPregunta
    If goPreguntas.Exists(AddressOf buscaPregunta) Then
      Return goPreguntas.Find(AddressOf buscaPregunta)
    Else
      Return Nothing
    End If
  End Function
  ''' <summary>
  ''' Updates the matching question in place and leaves its Calificacion unchanged, or appends a new
  ''' question with Calificacion True. The given list and Estructura are stored by reference, not
  ''' copied.
  ''' </summary>
  Public Sub adicionarPregunta(ByVal sNoPregunta As String, ByVal sObservaciones As String, ByVal sDescripcion As String, ByVal sValor As String, _
                               ByVal sTipoImp As String, ByVal ioRespuestas As List(Of Respuesta), ByVal ioEstructura As Estructura, ByVal sSeccion As String)
    gsNumPregunta = sNoPregunta
    If goPreguntas.Exists(AddressOf buscaPregunta) Then

      goPreguntas.Find(AddressOf buscaPregunta).Observaciones = sObservaciones
      goPreguntas.Find(AddressOf buscaPregunta).Descripcion = sDescripcion
      goPreguntas.Find(AddressOf buscaPregunta).Valor = sValor
      goPreguntas.Find(AddressOf buscaPregunta).TipoImp = sTipoImp
      goPreguntas.Find(AddressOf buscaPregunta).Respuestas = ioRespuestas
      goPreguntas.Find(AddressOf buscaPregunta).Estructura = ioEstructura
      goPreguntas.Find(AddressOf buscaPregunta).Seccion = sSeccion
    Else
      Dim ooPregunta As New Pregunta
      ' The string number is converted to Integer here, so it must be numeric.
      ooPregunta.NoPregunta = sNoPregunta
      ooPregunta.Calificacion = True
      ooPregunta.Observaciones = sObservaciones
      ooPregunta.Descripcion = sDescripcion
      ooPregunta.Valor = sValor
      ooPregunta.TipoImp = sTipoImp
      ooPregunta.Respuestas = ioRespuestas
      ooPregunta.Estructura = ioEstructura
      ooPregunta.Seccion = sSeccion
      goPreguntas.Add(ooPregunta)
    End If
  End Sub
  
End Class
