''' <summary>
''' WE7Fachada.AdminXml, the name the facade's callers use, is RenveRex's AdminXml over the given
''' document.
''' </summary>
Public Class AdminXml
    Inherits RenveRex.AdminXml

    Public Sub New(ByRef xDoc As Xml.XmlDocument)
        MyBase.New(xDoc)
    End Sub

End Class
