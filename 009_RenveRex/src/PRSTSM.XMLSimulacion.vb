' Builds the XML for a loan simulation. getXMLSimulacion makes a new PRESTAMOS document with one
' PRESTAMO element. Its children, in order, are an ENCABEZADO header filled from this object's
' properties, a SALDOS block, a CARGOS list and a transaction block. The transactions either come
' from oNegocio for this IdPrestamo or are copied from the document the caller passes.
' generarNodoPrstmscc separately turns the lPRSTMSCC entries into markup text by reflection.
Imports PrisaDex

Partial Public Class PRSTSM

    Public Function getXMLSimulacion(oNegocio As FRNKatios, xTRXSSimuladosEnPresentacion As Xml.XmlDocument)
        Dim s As String
        Dim xL1 As Xml.XmlAttribute
        Dim xL2, xL3, xL4, xL6 As Xml.XmlNode
        Dim oDoc As New Xml.XmlDocument
        Dim xDoc As New Xml.XmlDocument
        Dim oCargo As PrestamosCargos
        ' With no simulated transactions supplied, the three oNegocio results are joined into one
        ' string. Their TRXS wrappers and empty RESPUESTA elements are removed and the rest is
        ' wrapped in a single TRXS root, because LoadXml accepts only one root. For example,
        ' "<TRXS><A/></TRXS><RESPUESTA /><TRXS><B/></TRXS>" becomes "<TRXS><A/><B/></TRXS>".
        If xTRXSSimuladosEnPresentacion Is Nothing Then
            s = oNegocio.prestamo_getPagosEnDiario(Me.IdPrestamo).OuterXml
            s &= oNegocio.prestamo_getGirosEnDiario(Me.IdPrestamo).OuterXml
            s &= oNegocio.prestamo_getSubEstados(Me.IdPrestamo).OuterXml
            xDoc.LoadXml("<TRXS>" + s.Replace("<TRXS>", "").Replace("</TRXS>", "").Replace("<RESPUESTA />", "") + "</TRXS>")
        Else
            ' The caller's document is parsed again into xDoc. Its root element, whatever its
            ' name, is what gets imported under PRESTAMO at the end.
            xDoc.LoadXml(xTRXSSimuladosEnPresentacion.OuterXml)
        End If

        ' The root attributes are constants: CORREOS is always empty and TIMPORTACION is always
        ' FORZAR.
        oDoc.AppendChild(oDoc.CreateElement("PRESTAMOS"))
        xL1 = oDoc.CreateAttribute("CORREOS") : xL1.Value = "" : oDoc.DocumentElement.Attributes.Append(xL1)
        xL1 = oDoc.CreateAttribute("TIMPORTACION") : xL1.Value = "FORZAR" : oDoc.DocumentElement.Attributes.Append(xL1)
        ' xL4 holds the PRESTAMO element and xL3 the header. xL3 is reused for CARGOS once the
        ' header has been appended to PRESTAMO.
        xL4 = oDoc.CreateNode(Xml.XmlNodeType.Element, "PRESTAMO", "") : xL3 = oDoc.CreateNode(Xml.XmlNodeType.Element, "ENCABEZADO", "")
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "TDOC", "") : xL6.InnerText = Me.TDoc : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "NDOC", "") : xL6.InnerText = Me.NDoc : xL3.AppendChild(xL6)
        ' Keeps Descripcion from its first space onward, space included. With Ctivo 12 and "CRED
        ' 36" the result is "-12  36". A Descripcion with no space contributes nothing after "-12 ".
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "DESCRIPCION", "") : xL6.InnerText = "-" & Me.Ctivo & " " & Me.Descripcion.Substring(If(Me.Descripcion.IndexOf(" ") < 0, Me.Descripcion.Length, Me.Descripcion.IndexOf(" "))) : xL3.AppendChild(xL6)
        ' Both FECHAAUTORIZACION and FECHACREACION take their value from FechaCreacion.
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "FECHAAUTORIZACION", "") : xL6.InnerText = Me.FechaCreacion : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "FECHACREACION", "") : xL6.InnerText = Me.FechaCreacion : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "FECHAINICIAL", "") : xL6.InnerText = Me.FechaInicial : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "FECHADESEMBOLSO", "") : xL6.InnerText = Me.FechaDesembolso : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "PLAZO", "") : xL6.InnerText = Me.Plazo : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "IDESTADO", "") : xL6.InnerText = Me.IdEstado : xL3.AppendChild(xL6)
        ' CTIVO is written as Ctivo with a leading minus sign, the same prefix used in
        ' DESCRIPCION. Ctivo 12 gives "-12".
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "CTIVO", "") : xL6.InnerText = "-" & Me.Ctivo : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "IDTIPOPRESTAMO", "") : xL6.InnerText = Me.IdTipoPrestamo : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "OFCODIGO", "") : xL6.InnerText = Me.OFCodigo : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "ASOCIADO1", "") : xL6.InnerText = Me.Asociado1 : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "ASOCIADO2", "") : xL6.InnerText = Me.Asociado2 : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "ASOCIADO3", "") : xL6.InnerText = Me.Asociado3 : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "SUBESTADO", "") : xL6.InnerText = Me.SubEstado : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "PGCODIGO", "") : xL6.InnerText = Me.PGCodigo : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "KASOCIADA", "") : xL6.InnerText = Me.KAsociada : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "COMERCIAL", "") : xL6.InnerText = Me.Comercial : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "IDPRESTAMO", "") : xL6.InnerText = Me.IdPrestamo : xL3.AppendChild(xL6)

        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "TDOCFONDEADOR", "") : xL6.InnerText = Me.TDocFondeador : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "NDOCFONDEADOR", "") : xL6.InnerText = Me.NDocFondeador : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "TDOCPAGADURIA", "") : xL6.InnerText = Me.TDocPagaduria : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "NDOCPAGADURIA", "") : xL6.InnerText = Me.NDocPagaduria : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "PRODUCTO", "") : xL6.InnerText = Me.Producto : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "CAPITALINICIAL", "") : xL6.InnerText = Me.CapitalInicial : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "CAPITALSOLICITADO", "") : xL6.InnerText = Me.CapitalSolicitado : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "INTERESES", "") : xL6.InnerText = Me.Interes : xL3.AppendChild(xL6)

        ' These three header values do not depend on the loan. SOLICITUD is "0", NPAGADURIA is
        ' empty and EXCEPCION is "C". The numeric 0 becomes the text "0" through implicit
        ' conversion.
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "SOLICITUD", "") : xL6.InnerText = 0 : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "NPAGADURIA", "") : xL6.InnerText = "" : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "EXCEPCION", "") : xL6.InnerText = "C" : xL3.AppendChild(xL6)

        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "VALORCUOTACORRIENTE", "") : xL6.InnerText = Me.ValorCuotaCorriente : xL3.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "VALORCUOTATOTAL", "") : xL6.InnerText = Me.ValorCuotaTotal : xL3.AppendChild(xL6)

        xL4.AppendChild(xL3)


        ' Every counter and balance starts at 0 except SALDOCAPITAL, which equals CapitalInicial.
        ' The loan is therefore presented with nothing paid, due or overdue.
        xL2 = oDoc.CreateNode(Xml.XmlNodeType.Element, "SALDOS", "")
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "CCAUSADAS", "") : xL6.InnerText = 0 : xL2.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "CPAGADAS", "") : xL6.InnerText = 0 : xL2.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "CVENCIDAS", "") : xL6.InnerText = 0 : xL2.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "CAPITALVENCIDO", "") : xL6.InnerText = 0 : xL2.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "SALDOAFAVOR", "") : xL6.InnerText = 0 : xL2.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "SACTUAL", "") : xL6.InnerText = 0 : xL2.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "INTERESCAPITAL", "") : xL6.InnerText = 0 : xL2.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "SALDOCAPITAL", "") : xL6.InnerText = Me.CapitalInicial : xL2.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "SCAK", "") : xL6.InnerText = 0 : xL2.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "SCAS", "") : xL6.InnerText = 0 : xL2.AppendChild(xL6)
        xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "SCAA", "") : xL6.InnerText = 0 : xL2.AppendChild(xL6)
        xL4.AppendChild(xL2)

        xL3 = oDoc.CreateNode(Xml.XmlNodeType.Element, "CARGOS", "")
        ' An empty charge list is replaced by lPrestamosCargosA by reassigning the field, so later
        ' calls also see that list. If both lists are empty, CARGOS has no children.
        If oPrestamosCargos.Count <= 0 Then oPrestamosCargos = lPrestamosCargosA
        For Each oCargo In oPrestamosCargos
            xL6 = oDoc.CreateNode(Xml.XmlNodeType.Element, "CARGO", "")
            ' Each charge becomes one CARGO element with six attributes, each value converted
            ' implicitly to text.
            xL1 = oDoc.CreateAttribute("TipoCargo") : xL1.Value = oCargo.TipoCargo : xL6.Attributes.Append(xL1)
            xL1 = oDoc.CreateAttribute("Nombre") : xL1.Value = oCargo.Nombre : xL6.Attributes.Append(xL1)
            xL1 = oDoc.CreateAttribute("Valor") : xL1.Value = oCargo.Valor : xL6.Attributes.Append(xL1)
            xL1 = oDoc.CreateAttribute("FinIncluido") : xL1.Value = oCargo.FinIncluido : xL6.Attributes.Append(xL1)
            xL1 = oDoc.CreateAttribute("Metodo") : xL1.Value = oCargo.Metodo : xL6.Attributes.Append(xL1)
            xL1 = oDoc.CreateAttribute("Cuenta") : xL1.Value = oCargo.Cuenta : xL6.Attributes.Append(xL1)
            xL3.AppendChild(xL6)
        Next
        xL4.AppendChild(xL3)
        ' The transaction root is deep-copied into oDoc, since a node from another document cannot
        ' be appended directly. It goes last, after CARGOS.
        xL4.AppendChild(oDoc.ImportNode(xDoc.DocumentElement, True))
        ' PRESTAMO is attached to the root only after all its children are built. Each call
        ' returns a newly created document.
        oDoc.DocumentElement.AppendChild(xL4)
        Return oDoc
    End Function

    ''' <summary>
    ''' Returns a PRSTMSCC wrapper element holding one PRSTMSCC element per cost-center entry. Every
    ''' public property of an entry becomes a single-quoted attribute. An apostrophe or a less-than
    ''' sign in a value is written as an entity; an ampersand is left to the callers, which pass the
    ''' whole text through reemplazarCaracteresXML and then put those two entities back.
    ''' </summary>
    Public Function generarNodoPrstmscc() As String
        Try
            ' The function's own name is the accumulator. It starts as Nothing, which concatenates
            ' as an empty string.
            generarNodoPrstmscc += "  <PRSTMSCC> "
            Dim lP As Object
            For Each lP In lPRSTMSCC
                Dim objMod As Type = lP.GetType
                ' Attributes are written in the order GetProperties returns them for that entry's
                ' runtime type. Entries of different types can therefore carry different
                ' attributes.
                Dim lPP As System.Reflection.PropertyInfo() = objMod.GetProperties()
                generarNodoPrstmscc += "<PRSTMSCC "
                For Each pi As System.Reflection.PropertyInfo In lPP
                    ' Prefixing "" turns a Nothing value into empty text before escaping. A
                    ' property Nombre with value O'Neil is written as Nombre= 'O&apos;Neil' and a
                    ' property Id with value 5 as Id= '5'.
                    generarNodoPrstmscc += pi.Name & "= '" & ("" & pi.GetValue(lP, Nothing)).Replace("'", "&apos;").Replace("<", "&lt;") & "' "
                Next
                generarNodoPrstmscc += " />"
            Next
            generarNodoPrstmscc += "  </PRSTMSCC> "


        Catch ex As Exception
            ' Any exception, including one from reading a property, discards the partial text.
            ' Callers get either the whole fragment or an empty string.
            generarNodoPrstmscc = ""
        End Try
    End Function
End Class
