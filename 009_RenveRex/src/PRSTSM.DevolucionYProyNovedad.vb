' Extends PRSTSM with operations that build the XML for a quota refund transaction, keep projected
' novelties and fund payment projections in step with their stored records, load taxes from the
' product configuration and post signed adjustments to a detail list and a balance property. Each
' method creates its own FRNLorrinix from gsIdLorrinix (or IdLorrinix) to read configuration and
' persist changes. The projection methods adjust totals in memory first, persist through
' registrarCambioNovedad, registrarCambioProYPagoF or FRNLorrinix, and then serialize the
' projection into an XmlDocument. addCPagadasAJ, procesarDevolucion and cargarImpuestosAlPrestamo
' catch every exception and report it as a flag, an error document or an empty tax list. The
' projection methods let exceptions propagate.
Imports PrisaDex
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Web
Imports System.Web.Mail
Imports System.Net.Mail
Imports System.Web.UI

Partial Public Class PRSTSM

    ''' <summary>
    ''' Appends an ENCABEZADOS element to the document root, splitting sDiarioEnc on "-": "12-345"
    ''' gives DIARIO=12 and IDENCABEZADO=345. Input without a dash, or a document without a root,
    ''' throws; the catch turns any failure into bError = True.
    ''' </summary>
    Public Sub addCPagadasAJ(ByVal sDiarioEnc As String, ByVal dValor As Double, ByVal xUPDCuotasENC As XmlDocument, ByRef bError As Boolean)
        Dim oNodo As XmlNode
        Try
            oNodo = xUPDCuotasENC.CreateElement("ENCABEZADOS")
            Dim oAttr As XmlAttribute
            oAttr = xUPDCuotasENC.CreateAttribute("DIARIO")
            oAttr.Value = sDiarioEnc.Split("-").GetValue(0)
            oNodo.Attributes.Append(oAttr)

            oAttr = xUPDCuotasENC.CreateAttribute("IDENCABEZADO")
            oAttr.Value = sDiarioEnc.Split("-").GetValue(1)
            oNodo.Attributes.Append(oAttr)

            oAttr = xUPDCuotasENC.CreateAttribute("VALOR")
            oAttr.Value = dValor
            oNodo.Attributes.Append(oAttr)

            xUPDCuotasENC.DocumentElement.AppendChild(xUPDCuotasENC.ImportNode(oNodo, True))

            bError = False
        Catch ex As Exception
            bError = True
        End Try
    End Sub

    ''' <summary>
    ''' Renames elements by plain text replacement, so it depends on exact spelling. A RESPUESTA
    ''' root becomes CONCEPTOS only if its tag has no attributes, and every opening tag that starts
    ''' with "&lt;CONCEPTOSXFONDO" becomes "&lt;CONCEPTO".
    ''' </summary>
    Public Function getConceptosxFondo(ByVal xConceptos As XmlDocument) As String
        Return xConceptos.OuterXml.Replace("<CONCEPTOSXFONDO", "<CONCEPTO").Replace("<RESPUESTA>", "<CONCEPTOS>").Replace("</RESPUESTA>", "</CONCEPTOS>")
    End Function

    ''' <summary>
    ''' Returns a PAGO document for a refund, or the 10003 error document, as XML text. oCmdEjecutar
    ''' must carry a transaction, because the error path rolls it back and closes goGSQL's
    ''' connection.
    ''' </summary>
    Public Function procesarDevolucion(ByVal gsConexion As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Int64, ByVal ixParametros As XmlDocument) As String
        Dim goGSQL As GSQL
        goGSQL = New GSQL(gsConexion)
        Dim gsjson As String

        Dim dPorfPagar As Double
        Dim ldIngresoReal As Double = 0

        Dim strIdCuenta As String
        Dim strCtivoN As String
        Dim sIdDetalle As String
        Dim sIdDiario As String
        Dim strIdPrestamoN As String
        Dim oEmpresa As FRNLorrinix

        Try
            oEmpresa = New FRNLorrinix(gsIdLorrinix)
            Dim oParameter As SqlClient.SqlParameter
            oParameter = New SqlClient.SqlParameter
            strIdPrestamoN = ixParametros.DocumentElement.SelectSingleNode("PARAMETRO[@ID='IdPrestamo']").InnerText
            sIdDiario = ixParametros.DocumentElement.SelectSingleNode("PARAMETRO[@ID='IdDiario']").InnerText
            sIdDetalle = ixParametros.DocumentElement.SelectSingleNode("PARAMETRO[@ID='IdDetalle']").InnerText

            Dim ixTrx As XmlDocument
            ixTrx = New XmlDocument
            Dim oTrxPago As New XmlDocument

            Dim sXMLTrx As String = "<PAGO "

            Dim sLlave As String = ""
            Dim sValor As String = ""
            ixTrx = oEmpresa.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)
            Dim xPxF As New XmlDocument
            ' The Trxs attribute of the first row holds the product's transaction configuration as
            ' XML text. It is parsed separately so the DEVOLUCIONCUOTA template can be located and
            ' edited.
            xPxF.LoadXml(ixTrx.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)
            Dim g_Globales As Globales = Globales.GetInstance()

            Dim oDevolver As XmlNode
            oDevolver = xPxF.SelectSingleNode("//TRXS/TRX[@TRX='DEVOLUCIONCUOTA']")

            dPorfPagar = 0
            ldIngresoReal = 0
            ' The detail named by IdDetalle supplies the refunded amount and account. The string
            ' attribute is converted to Double implicitly.
            dPorfPagar = ixParametros.DocumentElement.SelectSingleNode("RESPUESTA/Diario/TRX/Detalle[@IdDetalle='" + sIdDetalle + "']").Attributes.GetNamedItem("Valor").Value
            strIdCuenta = ixParametros.DocumentElement.SelectSingleNode("RESPUESTA/Diario/TRX/Detalle[@IdDetalle='" + sIdDetalle + "']").Attributes.GetNamedItem("IdCuenta").Value
            'BEGIN Enriquecimiento de la transaccion de devolucion si existe, si no retorna error
            If (oDevolver IsNot Nothing) Then
                ' IDREF is rewritten last among these three lines, because each line finds the
                ' node by IDREF='@DEVOLUCION'. Renaming it earlier would make the next lookup
                ' return Nothing.
                oDevolver.SelectSingleNode("CTA[@IDREF='@DEVOLUCION']").Attributes.GetNamedItem("Categoria").Value = strIdCuenta
                oDevolver.SelectSingleNode("CTA[@IDREF='@DEVOLUCION']").Attributes.GetNamedItem("Valor").Value = dPorfPagar
                oDevolver.SelectSingleNode("CTA[@IDREF='@DEVOLUCION']").Attributes.GetNamedItem("IDREF").Value = "VALOR"

                ' The @INGRESOREAL CTA is a template: one clone is made per credit detail, and the
                ' template itself is removed afterwards. If it is missing, the clone or the
                ' removal throws and the error document is returned.
                Dim oNodoIngRealEnList = oDevolver.SelectSingleNode("CTA[@IDREF='@INGRESOREAL']")

                ' Example: credit details on accounts B (30) and C (20), with the refunded account
                ' A, give two cloned CTAs and ldIngresoReal = 50. A credit detail on account A is
                ' skipped. With no other credits, INGRESOREAL is 0.
                For Each detalle As XmlNode In ixParametros.DocumentElement.SelectNodes("RESPUESTA/Diario/TRX/Detalle[@DBCR='2']")
                    'Agregar debito para quitar fondo al prestamo
                    If detalle.Attributes.GetNamedItem("IdCuenta").Value <> strIdCuenta Then
                        Dim nodoCloneado = oNodoIngRealEnList.CloneNode(True)
                        nodoCloneado.Attributes.GetNamedItem("Categoria").Value = detalle.Attributes.GetNamedItem("IdCuenta").Value
                        nodoCloneado.Attributes.GetNamedItem("Valor").Value = detalle.Attributes.GetNamedItem("Valor").Value
                        nodoCloneado.Attributes.GetNamedItem("IDREF").Value = "VALOR"
                        oDevolver.AppendChild(nodoCloneado)
                        ldIngresoReal += CDbl(detalle.Attributes.GetNamedItem("Valor").Value)
                    End If

                Next
                oDevolver.RemoveChild(oNodoIngRealEnList)

                sXMLTrx += " Diario=''>"
                sXMLTrx += oDevolver.OuterXml
                ' NDoc, TDoc and IdPrestamo come from the instance members, not from the
                ' parameters read above. They are concatenated unescaped, so markup characters in
                ' them make the LoadXml below fail.
                sXMLTrx = sXMLTrx + "<NDoc>" + NDoc + "</NDoc>"
                sXMLTrx = sXMLTrx + "<TDoc>" + TDoc + "</TDoc>"
                sXMLTrx = sXMLTrx + "<IdPrestamo>" + IdPrestamo + "</IdPrestamo>"
                sXMLTrx = sXMLTrx + "<VALORES>"
                ' CStr formats with the current culture, so the decimal separator in these values
                ' follows the thread's culture.
                sXMLTrx = sXMLTrx + "<VALOR ID='DEVOLUCION'>" + CStr(dPorfPagar) + "</VALOR>"
                sXMLTrx = sXMLTrx + "<VALOR ID='INGRESOREAL'>" + CStr(ldIngresoReal) + "</VALOR>"
                sXMLTrx = sXMLTrx + "</VALORES>"

                sXMLTrx = sXMLTrx + "</PAGO>"
            Else
                Throw New Exception("No se existe configuración para el tipo de TRX")
            End If
            'End Enriquecimiento de la transaccion de devolucion
            oTrxPago.LoadXml(sXMLTrx)
            gsjson = oTrxPago.OuterXml
        Catch ex As Exception
            oCmdEjecutar.Transaction.Rollback()
            goGSQL.closeConnection()
            Dim oErrDoc As New XmlDocument
            oErrDoc.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>Error no esperado</DESCRIPCION></RESPUESTA>")
            gsjson = oErrDoc.OuterXml
        End Try

        Return gsjson
    End Function

    ''' <summary>
    ''' Persists the first detail of the fund payment projection, then returns the projection
    ''' serialized to an XmlDocument; the declared return type is Object.
    ''' </summary>
    Public Function registrarProYPagoF(ByRef ioProyecto As ProyPagosF)
        Dim oEmpresa As New FRNLorrinix(gsIdLorrinix)
        Dim oDoc As New XmlDocument
        Dim gxOPROYNOV As New XmlDocument
        Dim oProPagosFDet As New ProyPagosFDetalle

        registrarCambioProYPagoF(ioProyecto)

        Dim oProyNoveDoc As New XmlDocument
        Dim x As New Serialization.XmlSerializer(GetType(ProyPagosF))
        ' The stream is rewound after serializing so that Load reads from the start; without the
        ' Seek it would read nothing.
        Using xmlDoc As MemoryStream = New MemoryStream()
            x.Serialize(xmlDoc, ioProyecto)
            xmlDoc.Flush()
            xmlDoc.Seek(0, SeekOrigin.Begin)
            oProyNoveDoc.Load(xmlDoc)
        End Using

        Return oProyNoveDoc
    End Function

    ''' <summary>
    ''' Adds one DevICCE detail built from this loan, counts it in NoOperaciones and adds the
    ''' current quota value to ValorNovedad, then persists and returns the serialized projection.
    ''' </summary>
    Public Function registrarProyNovedad(ByRef ioProyecto As ProyNovedadV2)
        Dim oEmpresa As New FRNLorrinix(gsIdLorrinix)
        Dim oDoc As New XmlDocument
        Dim gxOPROYNOV As New XmlDocument
        Dim oProNovDet As New ProyNovedadDetalle

        oProNovDet.CodCtivo = ioProyecto.CodCtivo
        oProNovDet.Ctivo = ioProyecto.Ctivo
        oProNovDet.IdPrestamo = Me.IdPrestamo
        oProNovDet.CtivoPrestamo = Me.Ctivo
        oProNovDet.Comentario = String.Empty
        oProNovDet.LIncorporada = String.Empty
        oProNovDet.NombrePrestamo = Me.Descripcion
        oProNovDet.Valor = Me.ValorCuotaCorriente
        oProNovDet.TipoNovedad = TipoNovedad.DevICCE

        ioProyecto.NoOperaciones += 1
        ioProyecto.ValorNovedad += Me.ValorCuotaCorriente

        ioProyecto.Detalle.Add(oProNovDet)

        ' registrarCambioNovedad persists Detalle(0). The detail added above is that item only
        ' when Detalle was empty on entry.
        registrarCambioNovedad(ioProyecto)

        Dim oProyNoveDoc As New XmlDocument
        Dim x As New Serialization.XmlSerializer(GetType(ProyNovedadV2))
        Using xmlDoc As MemoryStream = New MemoryStream()
            x.Serialize(xmlDoc, ioProyecto)
            xmlDoc.Flush()
            xmlDoc.Seek(0, SeekOrigin.Begin)
            oProyNoveDoc.Load(xmlDoc)
        End Using

        Return oProyNoveDoc
    End Function

    ''' <summary>
    ''' Removes the first detail's effect from the totals, persisting the header first and then
    ''' deleting this loan's detail. Example: ValorNovedad 500, NoOperaciones 3 and Detalle(0).Valor
    ''' 120 give 380 and 2. Detalle must not be empty.
    ''' </summary>
    Public Function eliminarProyNovedad(ByRef ioProyecto As ProyNovedadV2, ByVal sConexion As String)

        Dim oEmpresa As New FRNLorrinix(gsIdLorrinix)
        Dim oDoc As New XmlDocument
        Dim gxOPROYNOV As New XmlDocument

        Dim oDPTitulos As New List(Of DPTitulos)
        Dim oPRNovTmp As ProyNovedadV2
        Dim oProNovDet As New ProyNovedadDetalle

        ioProyecto.ValorNovedad -= ioProyecto.Detalle.Item(0).Valor
        ioProyecto.NoOperaciones -= 1
        oPRNovTmp = oEmpresa.registrar_CambioProYNovedad(ioProyecto)
        ' A returned Ctivo of "-1" skips the detail deletion. The returned header, not ioProyecto,
        ' is what gets serialized below.
        If oPRNovTmp.Ctivo <> "-1" Then
            oEmpresa.eliminarProYNovedadDetalle(oPRNovTmp, Me.IdPrestamo)
        End If

        Dim oProyNoveDoc As New XmlDocument
        Dim x As New Serialization.XmlSerializer(GetType(ProyNovedadV2))
        Using xmlDoc As MemoryStream = New MemoryStream()
            x.Serialize(xmlDoc, oPRNovTmp)
            xmlDoc.Flush()
            xmlDoc.Seek(0, SeekOrigin.Begin)
            oProyNoveDoc.Load(xmlDoc)
        End Using

        Return oProyNoveDoc
    End Function

    ''' <summary>
    ''' Expects Detalle(0) to be the old entry and Detalle(1) its replacement. Example: 500 - 120 +
    ''' 150 = 530. NoOperaciones stays unchanged.
    ''' </summary>
    Public Function modificarProyNovedad(ByRef ioProyecto As ProyNovedadV2)
        Dim oEmpresa As New FRNLorrinix(gsIdLorrinix)
        Dim oDoc As New XmlDocument
        Dim gxOPROYNOV As New XmlDocument

        Dim oProNovDet As New ProyNovedadDetalle

        ioProyecto.ValorNovedad -= ioProyecto.Detalle.Item(0).Valor
        ioProyecto.ValorNovedad += ioProyecto.Detalle.Item(1).Valor

        ' Removing index 0 shifts the replacement to index 0, which is the entry
        ' registrarCambioNovedad persists; this must happen before that call.
        ioProyecto.Detalle.RemoveAt(0)

        registrarCambioNovedad(ioProyecto)

        Dim oProyNoveDoc As New XmlDocument
        Dim x As New Serialization.XmlSerializer(GetType(ProyNovedadV2))
        Using xmlDoc As MemoryStream = New MemoryStream()
            x.Serialize(xmlDoc, ioProyecto)
            xmlDoc.Flush()
            xmlDoc.Seek(0, SeekOrigin.Begin)
            oProyNoveDoc.Load(xmlDoc)
        End Using

        Return oProyNoveDoc

    End Function

    ''' <summary>
    ''' Persists the projection header, then its first detail, stamped with the current user and
    ''' TDoc. The detail is skipped when the returned header's Ctivo is "-1". The stored detail goes
    ''' into the returned header's list, not into ioProyNovedad.
    ''' </summary>
    Public Sub registrarCambioNovedad(ByVal ioProyNovedad As ProyNovedadV2)
        Dim oEmpresa As New FRNLorrinix(gsIdLorrinix)
        Dim lPNov = oEmpresa.registrar_CambioProYNovedad(ioProyNovedad)
        If lPNov.Ctivo <> "-1" Then
            lPNov.Detalle(0) = oEmpresa.registrar_CambioProYNovedadDetalle(ioProyNovedad.Detalle(0), oEmpresa.UsuarioActual, oEmpresa.TDocUsuarioActual)
        End If
    End Sub

    ''' <summary>
    ''' Persists only Detalle(0) and replaces it in the list with the stored result; the header
    ''' itself is not registered here.
    ''' </summary>
    Public Sub registrarCambioProYPagoF(ByVal ioProYPagoF As ProyPagosF)
        Dim oEmpresa As New FRNLorrinix(gsIdLorrinix)
        ioProYPagoF.Detalle(0) = oEmpresa.registrar_CambioProYPagosFDetalle(ioProYPagoF.Detalle(0), oEmpresa.UsuarioActual, oEmpresa.TDocUsuarioActual)
    End Sub

    ''' <summary>
    ''' Rebuilds gxImpuestos only for a loan with a blank or "0" IdPrestamo and a TDoc of "3";
    ''' otherwise gxImpuestos stays unchanged. Any failure, including markup characters in the
    ''' attribute values concatenated below, leaves it as an empty IMPUESTOS element.
    ''' </summary>
    Public Sub cargarImpuestosAlPrestamo()


        Try
            If (Me.IdPrestamo.Trim() = "" Or Me.IdPrestamo.Trim() = "0") And Me.TDoc.Trim() = "3" Then
                Dim xPagoCuotas As New XmlDocument
                Dim sImpuestos = "<IMPUESTOS> "
                ' The product configuration is loaded lazily and cached in XProductoO for later
                ' calls.
                If Me.XProductoO Is Nothing Then
                    Dim oEmpresa As New FRNLorrinix(Me.IdLorrinix)
                    Me.XProductoO = oEmpresa.empresa_DProductosxFondo(Me.Producto)
                End If

                xPagoCuotas.LoadXml(Me.XProductoO.SelectSingleNode("/RESPUESTA/row/@PagoCuota").InnerText)

                For Each xCuota As XmlNode In xPagoCuotas.SelectNodes("/PGCUOTA/PCUOTA")
                    ' A CARGO wrapper is emitted only for quotas that have taxes; NOMBRE fills
                    ' both of its attributes. Each tax's four attributes must exist, or the catch
                    ' empties the list.
                    If xCuota.SelectNodes("IMPUESTO").Count > 0 Then
                        sImpuestos += "<CARGO NOMBRE='" + xCuota.Attributes("NOMBRE").Value + "' DESCRIPCION='" + xCuota.Attributes("NOMBRE").Value + "' >"
                    End If
                    For Each oImpuesto As XmlNode In xCuota.SelectNodes("IMPUESTO")
                        sImpuestos += "<IMPUESTO ID='" + oImpuesto.Attributes("ID").Value + "' DESCRIPCION='" + oImpuesto.Attributes("DESCRIPCION").Value + "' VALOR='" + oImpuesto.Attributes("VALOR").Value + "' DESCONTADO='" + oImpuesto.Attributes("DESCONTADO").Value + "' />"
                    Next
                    If xCuota.SelectNodes("IMPUESTO").Count > 0 Then
                        sImpuestos += "</CARGO>"
                    End If
                Next
                sImpuestos += "</IMPUESTOS> "
                gxImpuestos.LoadXml(sImpuestos)
            End If
        Catch ex As Exception
            gxImpuestos.LoadXml("<IMPUESTOS/>")
        End Try

    End Sub

    ''' <summary>
    ''' Posts a signed amount. A positive amount is a DB entry that raises the PRSTMSSALDOS property
    ''' named by sParametro; a negative amount is a CR entry for its absolute value. Example:
    ''' dValorAnt 100 and dValor -30 post CR 30 and set the property to 70. Zero does nothing.
    ''' </summary>
    Public Sub adicionarDetalle(ByVal dValor As Double, ByVal sNombre As String, ByVal sParametro As String, ByVal dValorAnt As Double)
        If dValor > 0 Then


            oDetalle.addValor(sNombre, "DB", dValor, 0, dValor, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
            ' CallByName is late-bound, so sParametro must name a settable property of
            ' PRSTMSSALDOS or this call fails at run time.
            CallByName(Me.PRSTMSSALDOS, sParametro, CallType.Set, dValorAnt + dValor)


        ElseIf dValor < 0 Then
            dValor = -1 * dValor
            oDetalle.addValor(sNombre, "CR", dValor, 0, dValor, Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
            CallByName(Me.PRSTMSSALDOS, sParametro, CallType.Set, dValorAnt - dValor)
        End If
    End Sub


End Class

''' <summary>
''' Kind of a novelty detail (ProyNovedadDetalle.TipoNovedad), the Nivel of its TBLParametros row in
''' Grupo 50.
''' </summary>
Public Enum TipoNovedad
    ''' <summary>
    ''' registrarProyNovedad tags each detail it builds with this value.
    ''' </summary>
    DevICCE = 1
End Enum
