Imports System.Xml.Serialization
''' <summary>
''' The system user who signed in with a token (FRNKatios.Persona_IngresoPorToken): a UsuarioSistema
''' read from the same XML.
''' </summary>
<Serializable()> _
<XmlRoot("UsuarioSistema")> _
<System.Runtime.Serialization.DataContract()> _
Public Class UsuarioActivo
    Inherits UsuarioSistema
End Class
