Imports System.IO
<Serializable()> _
<Global.System.Runtime.Serialization.DataContractAttribute()> _
<Global.System.Xml.Serialization.XmlRootAttribute("RESPUESTA")> _
Public Class UsuariosSistemasC
  ''' <summary>
  ''' Both fields are created in the constructor, so a new instance has an empty list and a
  ''' ClassError rather than Nothing.
  ''' </summary>
  Private oListaUsuario As List(Of UsuarioSistema)
  Private goError As ClassError

  Public Sub New()
    oListaUsuario = New List(Of UsuarioSistema)
    goError = New ClassError
  End Sub

  ''' <summary>
  ''' XmlElement on a list makes each user a USU child directly under RESPUESTA, with no wrapping
  ''' element.
  ''' </summary>
  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
  Global.System.Xml.Serialization.XmlElementAttribute("USU")> _
  Public Property ListaUsuario As List(Of UsuarioSistema)
    Get
      Return Me.oListaUsuario
    End Get
    Set(ByVal value As List(Of UsuarioSistema))
      Me.oListaUsuario = value
    End Set
  End Property

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
   Global.System.Xml.Serialization.XmlElementAttribute("ErrorD")> _
  Public Property ErrorD As ClassError
    Get
      Return Me.goError
    End Get
    Set(ByVal value As ClassError)
      Me.goError = value
    End Set
  End Property
  ''' <summary>
  ''' Ignores the current instance. It reads the given document through a text reader whose
  ''' XmlResolver is Nothing, so external resources are not fetched, and it returns a new object. A
  ''' root element other than RESPUESTA makes Deserialize throw.
  ''' </summary>
  Public Function serializar(ByVal xml As Xml.XmlDocument) As UsuariosSistemasC
    Dim oUsuarios As New UsuariosSistemasC
    Dim serializer As New Xml.Serialization.XmlSerializer(oUsuarios.GetType)
    Dim Dsreader As New StringReader(xml.OuterXml)
    Dim lXmltReader As New Xml.XmlTextReader(Dsreader)
    lXmltReader.XmlResolver = Nothing
    oUsuarios = serializer.Deserialize(lXmltReader)
    Return oUsuarios
  End Function
End Class
