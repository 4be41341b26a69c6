' Wraps an XmlDocument together with a current node and offers string-based reads, inserts,
' attribute edits and deletions on it. The XPath methods and the error builder work on the
' document, while the single-argument attribute read and AdicionarAtributo work on the current
' node. SeleccionarNodo and XmlInsertarValor move the current node, so one of them must run before
' attribute calls. An instance built from a node has no document, so document methods fail on it.
Imports System.Xml

Public Class AdminXml
    ' La clase solo utiliza la libreria System.Xml, ya no utiliza MSXML.XMLDOMDocument,
    ' lo anterior para evitar interpretacion de documents XML - HTML WS

    ' funciones  que recibe directamente el documento xml y el nodo posicionado en la clase
    Private gxDocumento As Xml.XmlDocument
    ''' <summary>
    ''' Current node, set by the node constructor, SeleccionarNodo and XmlInsertarValor.
    ''' </summary>
    Private gxNodo As Xml.XmlNode

    Public ReadOnly Property xGetDocuemt As Object
        Get
            Return gxDocumento
        End Get
    End Property

    ' funciones alternas
    Public Sub New(ByRef xDoc As Xml.XmlDocument)
        gxDocumento = xDoc
    End Sub
    Public Sub New(ByRef sDoc As String)
        gxDocumento = New Xml.XmlDocument
        ' Malformed text throws XmlException out of the constructor.
        gxDocumento.LoadXml(sDoc)
    End Sub
    Public Sub New(ByRef ixNodo As Xml.XmlNode)
        ' The document stays Nothing here.
        gxNodo = ixNodo
    End Sub

    ''' <summary>
    ''' Retona Un document con un nodo de error 
    ''' </summary>
    Public Function ArmarRtaError(ByVal isCodigo As String, _
                                Optional ByVal isDescTecnica As String = "") As Xml.XmlDocument
        Dim lsDescripcion As String
        Dim lsDocumento As New Xml.XmlDocument

        ' The lookup goes through the loaded document, whose Errores entry for this code supplies
        ' the Descripcion attribute. If there is no match, the description is empty.
        lsDescripcion = XmlTraerValorAtributo("/RESPUESTA/Errores[@CodError='" & isCodigo & "']", "Descripcion")
        ' Escape turns <, >, &, quotes and apostrophes into entities so that each value loads as
        ' element text.
        lsDocumento.LoadXml("<RESPUESTA>" & _
                            "<ERROR>" & System.Security.SecurityElement.Escape(isCodigo) & "</ERROR>" & _
                            "<DESCRIPCION>" & System.Security.SecurityElement.Escape(lsDescripcion) & "</DESCRIPCION>" & _
                            "<TECNICA>" & System.Security.SecurityElement.Escape(isDescTecnica) & "</TECNICA>" & _
                        "</RESPUESTA>")
        Return lsDocumento
    End Function

    Public Function XmlTraerValorAtributo(ByVal sAtributo As String) As String
        Dim resultado As String
        Try
            ' A missing attribute or an unset node throws inside the Try, so the result falls back
            ' to "".
            resultado = Trim(gxNodo.Attributes(sAtributo).InnerText)
        Catch ex As Exception
            resultado = ""
        End Try
        XmlTraerValorAtributo = resultado
    End Function

    Public Function XmlTraerValorAtributo(ByVal sXPath As String, ByVal sAtributo As String, Optional ByVal numero As Boolean = False) As String
        Dim resultado As String = ""
        Dim nodoXML As XmlNode = Nothing


        ' SelectSingleNode returns the first match or Nothing. An invalid XPath is not caught
        ' here.
        nodoXML = gxDocumento.DocumentElement.SelectSingleNode(sXPath)

        If Not nodoXML Is Nothing Then
            Try
                resultado = nodoXML.Attributes(sAtributo).InnerText
            Catch ex As Exception
                ' numero only matters when the node exists but lacks the attribute, which gives
                ' "0". A node that is not found still gives "".
                If numero Then
                    resultado = "0"
                Else
                    resultado = ""
                End If
            End Try
        End If
        XmlTraerValorAtributo = resultado
    End Function

    Public Function XmlTraerValor(ByVal sXPath As String) As String
        Try
            Dim valor As XmlNode
            valor = gxDocumento.DocumentElement.SelectSingleNode(sXPath)
            XmlTraerValor = ""
            If Not valor Is Nothing Then
                ' InnerText joins the text of all descendants.
                Return valor.InnerText
            End If
        Catch ex As Exception
            XmlTraerValor = ""
        End Try

        Return ""
    End Function

    Public Function XmlInsertarValor(ByVal sXPath As String, ByVal sNodo As String, ByVal sCadena As String) As String
        Dim padre As XmlNode = Nothing
        Dim hijo As XmlNode = Nothing
        Dim nodo As XmlNode = Nothing
        ' An invalid element name throws here, outside the Try.
        hijo = gxDocumento.CreateNode(Xml.XmlNodeType.Element, sNodo, "")
        hijo.InnerText = sCadena

        If sXPath <> "" Then
            padre = gxDocumento.DocumentElement.SelectSingleNode(sXPath)
        Else
            padre = gxDocumento.DocumentElement
        End If

        Try
            ' If the XPath matched nothing, padre is Nothing and the append throws. The function
            ' then returns "0" and clears the current node.
            nodo = padre.AppendChild(hijo)
        Catch ex As Exception
            gxNodo = Nothing
            Return "0"
        End Try
        ' The new child becomes the current node, so a following AdicionarAtributo targets it.
        gxNodo = nodo

        ' The result is "1" only when the append succeeded.
        Return "1"
    End Function

    Public Function SeleccionarNodo(ByVal ixPath As String) As Boolean
        Try
            ' A path with no match leaves the current node as Nothing yet still returns True. Only
            ' an exception, such as a malformed XPath, gives False.
            gxNodo = gxDocumento.DocumentElement.SelectSingleNode(ixPath)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Function AdicionarAtributo(ByVal isNombreAtributo As String, ByVal pi_sValorAtributo As String) As Boolean
        Dim xAtributo As Xml.XmlAttribute

        xAtributo = CType(gxDocumento.CreateNode(Xml.XmlNodeType.Attribute, isNombreAtributo, ""), Xml.XmlAttribute)

        xAtributo.InnerText = pi_sValorAtributo

        Try
            ' Append replaces any existing attribute of the same name. An unset current node
            ' yields False.
            gxNodo.Attributes.Append(xAtributo)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Function EliminarNodo(Optional ByRef pi_xNodoaBorrar As Object = "", Optional ByVal pi_sPathXML As String = "") As String
        ' ------------------------------------------------------------------------------
        ' funcion: eliminar nodo en el xml, se recibe el nodo directamente o el path que 
        ' contiene el nodo a borrar
        ' recibe: el nodo a eliminar o el path del nodo si el primero esta vacio
        ' devuelve: estado de ejecucion
        ' --------------------------------------------------------------------------------

        Dim xNodoAEliminar As Xml.XmlNode

        ' A non-empty path takes precedence over the node argument, so the caller must supply one
        ' of the two.
        If pi_sPathXML <> "" Then
            xNodoAEliminar = gxDocumento.DocumentElement.SelectSingleNode(pi_sPathXML)
        Else
            xNodoAEliminar = CType(pi_xNodoaBorrar, Xml.XmlNode)
        End If

        Try
            Dim xNodoEliminado As Xml.XmlNode

            Dim xParentNode As Xml.XmlNode
            xParentNode = xNodoAEliminar.ParentNode

            ' Failures such as a node that is not found are swallowed, and the result is "OK"
            ' either way.
            xNodoEliminado = xParentNode.RemoveChild(xNodoAEliminar)
        Catch ex As Exception
        End Try
        Return "OK"
    End Function


End Class
