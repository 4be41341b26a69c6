''' <summary>
''' Clase que contiene los valores anteriores , nuevos valores y el nombre del campo
''' que cambio la informacion
''' </summary>
''' <remarks></remarks>
<Serializable()> _
<System.Runtime.Serialization.DataContract()> _
<System.Xml.Serialization.XmlRoot("RESPUESTAS")> _
Public Class Respuesta
  ''' <summary>
  ''' Public parameterless constructor, which XmlSerializer needs in order to create instances while
  ''' reading.
  ''' </summary>
  Public Sub New()

  End Sub
 
  ''' <summary>
  ''' Holds four independent strings: a field identifier in Campo, its label in DescCampo, and the
  ''' values before (ValorAnterior) and after (ValorCambio). Nothing here checks that the two values
  ''' differ.
  ''' </summary>
  Private gsValorAnterior As String
  Private gsValorCambio As String
  Private gsCampo As String
  Private gsDescCampo As String

  ''' <summary>
  ''' All four values are plain string attributes, and any one left as Nothing is left out of the
  ''' XML.
  ''' </summary>
  <System.Runtime.Serialization.DataMember()> _
  <System.Xml.Serialization.XmlAttribute("DescCampo")> _
  Public Property DescCampo() As String
    Get
      Return gsDescCampo
    End Get
    Set(ByVal value As String)
      gsDescCampo = value
    End Set
  End Property

  <System.Runtime.Serialization.DataMember()> _
  <System.Xml.Serialization.XmlAttribute("ValorCambio")> _
  Public Property ValorCambio() As String
    Get
      Return gsValorCambio
    End Get
    Set(ByVal value As String)
      gsValorCambio = value
    End Set
  End Property

  <System.Runtime.Serialization.DataMember()> _
  <System.Xml.Serialization.XmlAttribute("Campo")> _
  Public Property Campo() As String
    Get
      Return gsCampo
    End Get
    Set(ByVal value As String)
      gsCampo = value
    End Set
  End Property

  <System.Runtime.Serialization.DataMember()> _
  <System.Xml.Serialization.XmlAttribute("ValorAnterior")> _
  Public Property ValorAnterior() As String
    Get
      Return gsValorAnterior
    End Get
    Set(ByVal value As String)
      gsValorAnterior = value
    End Set
  End Property


 
End Class
