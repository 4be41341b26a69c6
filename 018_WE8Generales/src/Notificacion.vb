Imports System.Xml

''' <summary>
''' Datos de una notificacion que envia RNGeneral.enviarNotificacion: destinatario (Tdoc, Ndoc, Valor
''' con el correo o celular), producto y mensaje, clave de la configuracion de envio (ClaveValidacion)
''' y lo que arma el cuerpo: xsl sobre xObject (o sobre data segun TipoData, ver SetData), o el HTML
''' ya armado en HtmlAdjunto / HtmlAsunto. Motor, IDProceso y Perfiles sirven para buscar el correo
''' cuando Valor viene vacio (setEmail).
''' </summary>
Public Class Notificacion

    Public Property Tdoc As String = ""
    Public Property Ndoc As String = ""
    Public Property Valor As String = ""
    Public Property IDProducto As String = ""
    Public Property IDProceso As String = ""
    Public Property Mensaje As String = ""
    Public Property ClaveValidacion As String = ""
    Public Property Motor As String = ""
    Public Property Perfiles As String = ""
    Public Property ObligaAdjunto As Boolean
    Public Property xsl As String = ""
    Public Property xslAdjunto As String = ""
    Public Property HtmlAdjunto As String = ""
    Public Property HtmlAsunto As String = ""
    Public Property TipoData As String = ""
    Public Property data As String = ""
    Public Property xObject As XmlDocument

End Class
