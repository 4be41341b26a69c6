' Builds the PARAMETROS XML string, made of PARAMETRO elements keyed by their ID attribute, for an
' entry with a name, value and journal id. Before building it, getFlagsCXPCXC reads the product's
' PagoCuota configuration, which comes from XProductoO or, when that is Nothing, from FRNKatios
' for Producto. From that configuration it may replace the account name and the MODIFICASF flag.
' Lookups run in a fixed order, and the bContinua flag makes the first accepted match final. The
' members gsIdEstado and SubEstadoPR select state-specific entries, and SubEstadoPR is set to
' empty when it is Nothing.
Imports System.Xml
Imports PrisaDex
Imports ElraZo
Imports System.Web

Partial Public Class PRSTSM

    ''' <summary>
    ''' sNombre and bModificaSF are ByVal, so the values the lookups find only reach the returned
    ''' XML. bModificaSF keeps the caller's value (True by default) when nothing matches. An iCuota
    ''' of -1 and an sIdEncabezado of Nothing leave those parameters out.
    ''' </summary>
    Public Function getFlagsCXPCXC(ByVal sNombre As String, ByVal dValor As Decimal, ByVal sIdDiario As String, Optional ByVal sIdEncabezado As String = Nothing, Optional ByVal sReferencia As String = Nothing, Optional ByVal iCuota As Integer = -1, Optional ByVal bEncabezadoHeredado As Boolean = False, Optional ByVal bAsigna As Boolean = False, Optional ByVal bModificaSF As Boolean = True, Optional ByVal bMantieneCuenta As Boolean = False) As String
        Dim oDomXML As New XmlDocument
        Dim oElem As XmlNode
        Dim oatt As XmlAttribute
        Dim bContinua As Boolean
        Dim xmlProductoC As XmlDocument
        Dim xmlProductoO As XmlDocument
        ' oFRNKatios is created with gsIdKatios even when it is not needed; it is only queried
        ' when XProductoO is Nothing.
        Dim oFRNKatios As New FRNKatios(gsIdKatios)
        ' bContinua turns True once a lookup resolves the account. Each later lookup tests Not
        ' bContinua, so the earliest match wins.
        bContinua = False
        ' Defaulting to "" lets the Trim calls below run. It also means the REFERENCIA parameter
        ' is always written, empty when no reference was given.
        If sReferencia Is Nothing Then
            sReferencia = ""
        End If
        ' This assigns the member itself, so later code on this object also sees "" instead of
        ' Nothing.
        If SubEstadoPR Is Nothing Then
            SubEstadoPR = ""
        End If
        ' A configuration already held in XProductoO is used in preference to a new query for
        ' Producto.
        If XProductoO Is Nothing Then
            xmlProductoC = oFRNKatios.empresa_DProductosxFondo(Producto)
        Else
            xmlProductoC = XProductoO
        End If
        ' With no configuration, sNombre and bModificaSF pass straight through to the output.
        If Not xmlProductoC Is Nothing Then
            xmlProductoO = New XmlDocument
            ' The PagoCuota attribute of the first /RESPUESTA/row holds XML as text, so it is
            ' parsed into its own document. Every lookup below searches its PGCUOTA/CXCXCP/CUENTA
            ' elements.
            xmlProductoO.LoadXml(xmlProductoC.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("PagoCuota").Value)
            ' With an empty reference, only the name-based lookup in the Else branch can change
            ' anything.
            If sReferencia.Trim() <> "" Then
                ' First lookup: a CUENTA with a REFERENCIA child equal to the reference, and a
                ' REFERENCIA child whose ESTADO and SUBESTADO match the current state. All
                ' compared values are uppercased, and XPath equality is case-sensitive, so stored
                ' texts must be uppercase. For example, " ab1 " is searched as "AB1".
                If Not (xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']/REFERENCIA[@ESTADO='" & gsIdEstado.Trim().ToUpper() & "' and @SUBESTADO='" & SubEstadoPR.Trim.ToUpper & "']") Is Nothing) Then
                    If Not xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']/REFERENCIA[@ESTADO='" & gsIdEstado.Trim().ToUpper() & "' and @SUBESTADO='" & SubEstadoPR.Trim.ToUpper & "']").ParentNode.Attributes("NOMBRE") Is Nothing Then
                        sNombre = xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']/REFERENCIA[@ESTADO='" & gsIdEstado.Trim().ToUpper() & "' and @SUBESTADO='" & SubEstadoPR.Trim.ToUpper & "']").ParentNode.Attributes("NOMBRE").Value
                        ' AFECTASF is read with CBool, so it must hold text like "True", "False"
                        ' or a number. When the attribute is absent the flag becomes True, not the
                        ' caller's value.
                        If Not xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']/REFERENCIA[@ESTADO='" & gsIdEstado.Trim().ToUpper() & "' and @SUBESTADO='" & SubEstadoPR.Trim.ToUpper & "']").ParentNode.Attributes("AFECTASF") Is Nothing Then
                            bModificaSF = CBool(xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']/REFERENCIA[@ESTADO='" & gsIdEstado.Trim().ToUpper() & "' and @SUBESTADO='" & SubEstadoPR.Trim.ToUpper & "']").ParentNode.Attributes("AFECTASF").Value)
                        Else
                            bModificaSF = True
                        End If
                        ' A match only counts when the CUENTA has a NOMBRE attribute; without one,
                        ' the later lookups still run.
                        bContinua = True
                    End If
                End If
                ' Second lookup: the same state-specific match, but with REFERENCIA nested under
                ' TIPO. That is why the NOMBRE and AFECTASF attributes are read from the
                ' grandparent CUENTA.
                If Not (xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA/TIPO[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']/REFERENCIA[@ESTADO='" & gsIdEstado.Trim().ToUpper() & "' and @SUBESTADO='" & SubEstadoPR.Trim.ToUpper & "']") Is Nothing) And Not bContinua Then
                    If Not xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA/TIPO[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']/REFERENCIA[@ESTADO='" & gsIdEstado.Trim().ToUpper() & "' and @SUBESTADO='" & SubEstadoPR.Trim.ToUpper & "']").ParentNode.ParentNode.Attributes("NOMBRE") Is Nothing Then
                        sNombre = xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA/TIPO[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']/REFERENCIA[@ESTADO='" & gsIdEstado.Trim().ToUpper() & "' and @SUBESTADO='" & SubEstadoPR.Trim.ToUpper & "']").ParentNode.ParentNode.Attributes("NOMBRE").Value
                        If Not xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA/TIPO[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']/REFERENCIA[@ESTADO='" & gsIdEstado.Trim().ToUpper() & "' and @SUBESTADO='" & SubEstadoPR.Trim.ToUpper & "']").ParentNode.ParentNode.Attributes("AFECTASF") Is Nothing Then
                            bModificaSF = CBool(xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA/TIPO[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']/REFERENCIA[@ESTADO='" & gsIdEstado.Trim().ToUpper() & "' and @SUBESTADO='" & SubEstadoPR.Trim.ToUpper & "']").ParentNode.ParentNode.Attributes("AFECTASF").Value)
                        Else
                            bModificaSF = True
                        End If
                        bContinua = True
                    End If
                End If
                ' Third lookup ignores the state. It is accepted only when the CUENTA has NOMBRE
                ' and its first REFERENCIA child carries neither ESTADO nor SUBESTADO, which keeps
                ' state-bound entries from matching here.
                If Not (xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']") Is Nothing) And Not bContinua Then
                    If Not xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']").Attributes("NOMBRE") Is Nothing AndAlso xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']/REFERENCIA").Attributes("ESTADO") Is Nothing AndAlso xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']/REFERENCIA").Attributes("SUBESTADO") Is Nothing Then
                        sNombre = xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']").Attributes("NOMBRE").Value
                        If Not xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']").Attributes("AFECTASF") Is Nothing Then
                            bModificaSF = CBool(xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']").Attributes("AFECTASF").Value)
                        Else
                            bModificaSF = True
                        End If
                        bContinua = True
                    End If
                End If
                ' With bMantieneCuenta the caller's sNombre is kept. Lookups search for a CUENTA
                ' whose @NOMBRE equals the uppercased name and only update bModificaSF.
                If bMantieneCuenta Then
                    ' The TIPO match under the named CUENTA is accepted only when that CUENTA has
                    ' NOMBRE and no ESTADO or SUBESTADO attribute.
                    If Not (xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[@NOMBRE='" & sNombre.Trim().ToUpper() & "']/TIPO[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']") Is Nothing) And Not bContinua Then
                        If Not xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[@NOMBRE='" & sNombre.Trim().ToUpper() & "']/TIPO[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']").ParentNode.Attributes("NOMBRE") Is Nothing AndAlso xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[@NOMBRE='" & sNombre.Trim().ToUpper() & "']/TIPO[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']").ParentNode.Attributes("ESTADO") Is Nothing AndAlso xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[@NOMBRE='" & sNombre.Trim().ToUpper() & "']/TIPO[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']").ParentNode.Attributes("SUBESTADO") Is Nothing Then
                            If Not xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[@NOMBRE='" & sNombre.Trim().ToUpper() & "']/TIPO[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']").ParentNode.Attributes("AFECTASF") Is Nothing Then
                                bModificaSF = CBool(xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[@NOMBRE='" & sNombre.Trim().ToUpper() & "']/TIPO[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']").ParentNode.Attributes("AFECTASF").Value)
                            Else
                                bModificaSF = True
                            End If
                            bContinua = True
                        End If
                    Else
                        ' This runs when no TIPO under the named CUENTA matched, or when an
                        ' earlier lookup already matched; the repeated Not bContinua check keeps
                        ' that earlier match. Here AFECTASF is taken from the named CUENTA
                        ' whatever its TIPO children hold.
                        If Not (xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[@NOMBRE='" & sNombre.Trim().ToUpper() & "']") Is Nothing) And Not bContinua Then
                            If Not xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[@NOMBRE='" & sNombre.Trim().ToUpper() & "']").Attributes("AFECTASF") Is Nothing Then
                                bModificaSF = CBool(xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[@NOMBRE='" & sNombre.Trim().ToUpper() & "']").Attributes("AFECTASF").Value)
                            Else
                                bModificaSF = True
                            End If
                            bContinua = True
                        End If
                    End If
                Else
                    ' Without bMantieneCuenta, any CUENTA with a TIPO carrying the reference is
                    ' used. SelectSingleNode returns the first one in document order, and its
                    ' NOMBRE replaces sNombre.
                    If Not (xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA/TIPO[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']") Is Nothing) And Not bContinua Then
                        If Not xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA/TIPO[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']").ParentNode.Attributes("NOMBRE") Is Nothing AndAlso xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA/TIPO[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']").ParentNode.Attributes("ESTADO") Is Nothing AndAlso xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA/TIPO[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']").ParentNode.Attributes("SUBESTADO") Is Nothing Then
                            sNombre = xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA/TIPO[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']").ParentNode.Attributes("NOMBRE").Value
                            If Not xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA/TIPO[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']").ParentNode.Attributes("AFECTASF") Is Nothing Then
                                bModificaSF = CBool(xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA/TIPO[REFERENCIA='" & sReferencia.Trim().ToUpper() & "']").ParentNode.Attributes("AFECTASF").Value)
                            Else
                                bModificaSF = True
                            End If
                            bContinua = True
                        End If
                    End If
                End If
            Else
                ' Without a reference, only a CUENTA found by the caller's name can set
                ' bModificaSF, and sNombre stays as passed.
                If bMantieneCuenta Then
                    If Not (xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[@NOMBRE='" & sNombre.Trim().ToUpper() & "']") Is Nothing) And Not bContinua Then
                        If Not xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[@NOMBRE='" & sNombre.Trim().ToUpper() & "']").Attributes("AFECTASF") Is Nothing Then
                            bModificaSF = CBool(xmlProductoO.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[@NOMBRE='" & sNombre.Trim().ToUpper() & "']").Attributes("AFECTASF").Value)
                        Else
                            bModificaSF = True
                        End If
                        bContinua = True
                    End If
                End If
            End If
        End If
        ' The result has the form <PARAMETROS><PARAMETRO ID="NOMBRE">…</PARAMETRO>…</PARAMETROS>,
        ' with parameters in the order they are appended below.
        oDomXML.AppendChild(oDomXML.CreateElement("PARAMETROS"))
        'NOMBRE
        oElem = oDomXML.CreateNode(XmlNodeType.Element, "PARAMETRO", "")
        oatt = oDomXML.CreateAttribute("ID")
        oatt.Value = "NOMBRE"
        oElem.Attributes.Append(oatt)
        ' This is the name after the lookups, which may differ from the argument passed in.
        oElem.InnerText = sNombre
        oDomXML.DocumentElement.AppendChild(oElem)
        'VALOR
        oElem = oDomXML.CreateNode(XmlNodeType.Element, "PARAMETRO", "")
        oatt = oDomXML.CreateAttribute("ID")
        oatt.Value = "VALOR"
        oElem.Attributes.Append(oatt)
        ' The implicit Decimal-to-String conversion follows the current culture, so 1234.5 may be
        ' written as "1234.5" or "1234,5".
        oElem.InnerText = dValor
        oDomXML.DocumentElement.AppendChild(oElem)

        'IDDIARIO
        oElem = oDomXML.CreateNode(XmlNodeType.Element, "PARAMETRO", "")
        oatt = oDomXML.CreateAttribute("ID")
        oatt.Value = "IDDIARIO"
        oElem.Attributes.Append(oatt)
        oElem.InnerText = sIdDiario
        oDomXML.DocumentElement.AppendChild(oElem)
        ' IDENCABEZADO is written only when the caller supplies it.
        If Not sIdEncabezado Is Nothing Then
            'IDENCABEZADO
            oElem = oDomXML.CreateNode(XmlNodeType.Element, "PARAMETRO", "")
            oatt = oDomXML.CreateAttribute("ID")
            oatt.Value = "IDENCABEZADO"
            oElem.Attributes.Append(oatt)
            oElem.InnerText = sIdEncabezado
            oDomXML.DocumentElement.AppendChild(oElem)
        End If
        ' Because of the defaulting at the top, this condition always holds and REFERENCIA is
        ' always present.
        If Not sReferencia Is Nothing Then
            'REFERENCIA MODIFICAR
            oElem = oDomXML.CreateNode(XmlNodeType.Element, "PARAMETRO", "")
            oatt = oDomXML.CreateAttribute("ID")
            oatt.Value = "REFERENCIA"
            oElem.Attributes.Append(oatt)
            oElem.InnerText = sReferencia
            oDomXML.DocumentElement.AppendChild(oElem)
        End If
        ' -1 is the "no cuota" marker; any other value, including 0, is written as its decimal
        ' text, for example 3 becomes "3".
        If Not iCuota = -1 Then
            'CUOTA
            oElem = oDomXML.CreateNode(XmlNodeType.Element, "PARAMETRO", "")
            oatt = oDomXML.CreateAttribute("ID")
            oatt.Value = "CUOTA"
            oElem.Attributes.Append(oatt)
            oElem.InnerText = iCuota
            oDomXML.DocumentElement.AppendChild(oElem)

        End If
        'ENCPROPIO
        oElem = oDomXML.CreateNode(XmlNodeType.Element, "PARAMETRO", "")
        oatt = oDomXML.CreateAttribute("ID")
        oatt.Value = "ENCPROPIO"
        oElem.Attributes.Append(oatt)
        ' The Boolean is written as "True" or "False".
        oElem.InnerText = bEncabezadoHeredado
        oDomXML.DocumentElement.AppendChild(oElem)


        'ASIGNA
        oElem = oDomXML.CreateNode(XmlNodeType.Element, "PARAMETRO", "")
        oatt = oDomXML.CreateAttribute("ID")
        oatt.Value = "ASIGNA"
        oElem.Attributes.Append(oatt)
        ' bAsigna is written unchanged as "True" or "False"; no lookup affects it.
        oElem.InnerText = bAsigna

        oDomXML.DocumentElement.AppendChild(oElem)
        'MODIFICASF
        oElem = oDomXML.CreateNode(XmlNodeType.Element, "PARAMETRO", "")
        oatt = oDomXML.CreateAttribute("ID")
        oatt.Value = "MODIFICASF"
        oElem.Attributes.Append(oatt)
        ' This is the flag as resolved above: the AFECTASF of the matched CUENTA, True when the
        ' attribute was missing, or the caller's value when nothing matched.
        oElem.InnerText = bModificaSF

        oDomXML.DocumentElement.AppendChild(oElem)
        ' Only the serialized XML is returned; it has no XML declaration because none was added to
        ' the document.
        Return oDomXML.OuterXml
    End Function

End Class
