Imports System.Xml

''' <summary>
''' WE8Generales.AdminXml, the name the web apps use, is RenveRex's AdminXml with
''' ArmarRtaErrorV2: a RESPUESTA with the code and the given description as they are, without
''' looking the code up in an error catalogue. New() starts on an empty document.
''' </summary>
Public Class AdminXml
    Inherits RenveRex.AdminXml

    Public Sub New()
        MyBase.New(New XmlDocument)
    End Sub

    Public Function ArmarRtaErrorV2(ByVal isCodigo As String, ByVal isDescripcion As String) As XmlDocument
        Return New ClassError().GetXmlError(isCodigo, isDescripcion)
    End Function

End Class
