Imports System.Runtime.Serialization
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Error de una respuesta: Nivel es el codigo ("0" cuando no hubo error) y Descripcion su texto.
''' GetXmlError arma la respuesta XML que leen los llamadores:
''' &lt;RESPUESTA&gt;&lt;ERROR&gt;codigo&lt;/ERROR&gt;&lt;DESCRIPCION&gt;texto&lt;/DESCRIPCION&gt;&lt;/RESPUESTA&gt;.
''' </summary>
<Serializable()>
<DataContract()>
Public Class ClassError

    <DataMember()>
    <XmlAttribute("Nivel")>
    Public Property Nivel As String = ""

    <DataMember()>
    <XmlAttribute("Descripcion")>
    Public Property Descripcion As String = ""

    ''' <summary>
    ''' Funcion que recibe el codigo y la descripcion de un error y retorna un Xml formado.
    ''' Los textos van como InnerText, asi un mensaje con caracteres de marcado queda como texto.
    ''' </summary>
    Public Function GetXmlError(ByVal sErrorCodigo As String, Optional ByVal sErrorDescripcion As String = "") As XmlDocument
        Dim xmlRespuesta As New XmlDocument
        xmlRespuesta.AppendChild(xmlRespuesta.CreateElement("RESPUESTA"))
        xmlRespuesta.DocumentElement.AppendChild(xmlRespuesta.CreateElement("ERROR")).InnerText = sErrorCodigo
        xmlRespuesta.DocumentElement.AppendChild(xmlRespuesta.CreateElement("DESCRIPCION")).InnerText = sErrorDescripcion
        Return xmlRespuesta
    End Function

End Class
