' Collects two kinds of '@'-delimited text records in memory and renders them as XML documents.
' addValor stores ten-field detail lines, each with a normalized name, and addEValor stores
' ten-field header lines. The get methods later split each record by position and build XML by
' string concatenation, then parse it with LoadXml. Detail lines can be emitted on their own or
' nested under every header in the accounting document, which also carries the document given to
' setTrx. Records must therefore be added before the matching get method is called.
Imports System.Xml

Public Class ADetalle
    ''' <summary>
    ''' Detail records in the order addValor received them: name, action, value, previous value,
    ''' amount, account id, document number, document type, tax and memo, joined by '@'.
    ''' </summary>
    Private valores As New List(Of String)
    ''' <summary>
    ''' Trimmed, upper-cased copy of each detail name, kept in step with valores and used only for
    ''' lookups in ExistXMLActualizacion.
    ''' </summary>
    Private nombres As New List(Of String)
    ''' <summary>
    ''' Header records from addEValor, ten '@'-joined fields each; the first entry's id is stamped
    ''' on every accounting detail.
    ''' </summary>
    Private encabezadoValores As New List(Of String)
    ''' <summary>
    ''' Optional transaction document whose OuterXml is copied just before the closing TIPOTRX tag
    ''' by getXMLEncabezadoContabilidad.
    ''' </summary>
    Private xTRX As Xml.XmlDocument
    ''' <summary>
    ''' The kind is compared trimmed and upper-cased, so " encabezado " matches; any other string
    ''' reaches no Return and the function yields False.
    ''' </summary>
    Public Function isEmpty(ByVal sTipo As String) As Boolean
        Select Case sTipo.Trim.ToUpper
            Case "ENCABEZADO"
                Return encabezadoValores.Count = 0
            Case "ACTUALIZACION"
                Return valores.Count = 0
        End Select
    End Function
    ''' <summary>
    ''' The reference is stored as given and read only when the accounting document is built, so a
    ''' later call replaces it and Nothing omits it.
    ''' </summary>
    Public Sub setTrx(ByVal trx As Xml.XmlDocument)
        xTRX = trx
    End Sub
    ''' <summary>
    ''' Clears headers, details and the name index together so that they stay aligned; xTRX is left
    ''' as set.
    ''' </summary>
    Public Sub clear()
        valores.Clear()
        nombres.Clear()
        encabezadoValores.Clear()
    End Sub
    ''' <summary>
    ''' Drops only the headers, so the same detail lines can be rendered again under a new set of
    ''' headers.
    ''' </summary>
    Public Sub clearEncabezados()
        encabezadoValores.Clear()
    End Sub
    Public Sub addEValor(
                        ByVal sIdEncabezado As String,
                        ByVal sTrx As String,
                        ByVal sValor As String,
                        ByVal SFP As Decimal,
                        ByVal iCuota As Integer,
                        ByVal sReferencia As String,
                        ByVal sIddiario As String,
                        ByVal sIdPrestamo As String,
                        ByVal sCodCtivo As String,
                        ByVal sCtivo As String
                        )

        ' The Decimal and Integer become text through concatenation. No field may contain '@',
        ' because the readers split on it and pick fields by index, so an extra '@' shifts every
        ' later field.
        encabezadoValores.Add(sIdEncabezado & "@" & sTrx & "@" & sValor & "@" & SFP & "@" & iCuota & "@" & sReferencia & "@" & sIddiario & "@" & sIdPrestamo & "@" & sCodCtivo & "@" & sCtivo)
    End Sub
    Public Sub addValor(ByVal Nombre As String, ByVal accion As String, ByVal valor As String, Optional ByVal valorAnt As String = "", Optional ByVal sValor As String = "0", Optional ByVal sIdCuenta As String = "0", Optional ByVal sNDocT As String = "", Optional ByVal sTDocT As String = "", Optional ByVal sImpuesto As String = "0", Optional ByVal sMemo As String = "")
        valores.Add(Nombre & "@" & accion & "@" & valor & "@" & valorAnt & "@" & sValor & "@" & sIdCuenta & "@" & sNDocT & "@" & sTDocT & "@" & sImpuesto & "@" & sMemo)
        ' Duplicate names are allowed; the index only answers whether a name was added at least
        ' once.
        nombres.Add(Nombre.Trim.ToUpper)
    End Sub
    ''' <summary>
    ''' Renders every detail record as a DETALLE element with its raw field values. With no details,
    ''' the result is an empty DETALLES element.
    ''' </summary>
    Public Function getXMLActualizacion() As XmlDocument
        Dim sR As String = "<DETALLES>"
        Dim returnXml As New Xml.XmlDocument
        For Each valor As String In valores
            sR &= "<DETALLE"
            sR &= " NOMBRE=""" & valor.Split("@"c)(0) & """"
            sR &= " ACCION=""" & valor.Split("@"c)(1) & """"
            sR &= " VALOR=""" & valor.Split("@"c)(2) & """"
            sR &= " VALORA=""" & valor.Split("@"c)(3) & """"
            sR &= " VALORG=""" & valor.Split("@"c)(4) & """"
            ' A blank or whitespace-only account id is written as 0, so that IDCUENTA always
            ' carries a value.
            If valor.Split("@"c)(5).Trim = "" Then
                sR &= " IDCUENTA=""" & 0 & """"
            Else
                sR &= " IDCUENTA=""" & valor.Split("@"c)(5) & """"
            End If
            sR &= " NDOCT=""" & valor.Split("@"c)(6) & """"
            sR &= " TDOCT=""" & valor.Split("@"c)(7) & """"
            ' ORDEN is fixed at 0 for every element and does not depend on the record.
            sR &= " ORDEN=""0"""
            sR &= " IMPUESTO=""" & valor.Split("@"c)(8) & """"
            sR &= " MEMO=""" & valor.Split("@"c)(9) & """"
            sR &= "/>"
        Next
        sR &= "</DETALLES>"
        ' Values are inserted without escaping, so a quote, '<' or '&' in any field makes LoadXml
        ' throw an XmlException.
        returnXml.LoadXml(sR)
        Return returnXml
    End Function
    ''' <summary>
    ''' Builds a complete DETALLES document whose columns depend on the action field. For the "Caja"
    ''' example, Debito="150.00", Credito="0", Valor="150.00", and IdCuenta and CuentaContable are
    ''' both "12".
    ''' </summary>
    Private Function getXMLGContabilidadActualizacion() As XmlDocument
        Dim sR As String = "<DETALLES>"
        Dim returnXml As New Xml.XmlDocument
        For Each valor As String In valores
            sR &= "<DETALLE"

            ' The action is matched trimmed and upper-cased: DB puts the value in Debito, CR puts
            ' it in Credito, and ACTUALIZACION moves value and previous value into Estado and
            ' EAnterior.
            Select Case valor.Split("@"c)(1).Trim.ToUpper
                Case "DB"
                    sR &= " NombreCuenta=""" & valor.Split("@"c)(0) & """"
                    sR &= " Debito=""" & valor.Split("@"c)(2) & """"
                    sR &= " Credito=""" & 0 & """"
                    sR &= " Estado=""" & "" & """"
                    sR &= " EAnterior=""" & "" & """"
                    sR &= " Valor=""" & valor.Split("@"c)(4) & """"
                    If valor.Split("@"c)(5).Trim = "" Then
                        sR &= " IdCuenta=""" & 0 & """"
                        sR &= " CuentaContable=""" & 0 & """"
                    Else
                        sR &= " IdCuenta=""" & valor.Split("@"c)(5) & """"
                        sR &= " CuentaContable=""" & valor.Split("@"c)(5) & """"
                    End If
                    sR &= " NDocT=""" & valor.Split("@"c)(6) & """"
                    sR &= " TDocT=""" & valor.Split("@"c)(7) & """"
                    ' Every detail takes the id of the first header added, whatever headers
                    ' follow; with no headers it gets 0.
                    If encabezadoValores.Count > 0 Then sR &= " IdEncabezado=""" & encabezadoValores(0).Split("@"c)(0) & """" Else sR &= " IdEncabezado=""" & 0 & """"

                Case "CR"
                    sR &= " NombreCuenta=""" & valor.Split("@"c)(0) & """"
                    sR &= " Debito=""" & 0 & """"
                    sR &= " Credito=""" & valor.Split("@"c)(2) & """"
                    sR &= " Estado=""" & "" & """"
                    sR &= " EAnterior=""" & "" & """"
                    sR &= " Valor=""" & valor.Split("@"c)(4) & """"
                    If valor.Split("@"c)(5).Trim = "" Then
                        sR &= " IdCuenta=""" & 0 & """"
                        sR &= " CuentaContable=""" & 0 & """"
                    Else
                        sR &= " IdCuenta=""" & valor.Split("@"c)(5) & """"
                        sR &= " CuentaContable=""" & valor.Split("@"c)(5) & """"
                    End If
                    sR &= " NDocT=""" & valor.Split("@"c)(6) & """"
                    sR &= " TDocT=""" & valor.Split("@"c)(7) & """"
                    If encabezadoValores.Count > 0 Then sR &= " IdEncabezado=""" & encabezadoValores(0).Split("@"c)(0) & """" Else sR &= " IdEncabezado=""" & 0 & """"

                ' Debito and Credito are both 0 here, so update lines carry a state change rather
                ' than an amount.
                Case "ACTUALIZACION"
                    sR &= " NombreCuenta=""" & valor.Split("@"c)(0) & """"
                    sR &= " Debito=""" & 0 & """"
                    sR &= " Credito=""" & 0 & """"
                    sR &= " Estado=""" & valor.Split("@"c)(2) & """"
                    sR &= " EAnterior=""" & valor.Split("@"c)(3) & """"
                    sR &= " Valor=""" & valor.Split("@"c)(4) & """"
                    If valor.Split("@"c)(5).Trim = "" Then
                        sR &= " IdCuenta=""" & 0 & """"
                        sR &= " CuentaContable=""" & 0 & """"
                    Else
                        sR &= " IdCuenta=""" & valor.Split("@"c)(5) & """"
                        sR &= " CuentaContable=""" & valor.Split("@"c)(5) & """"
                    End If
                    sR &= " NDocT=""" & valor.Split("@"c)(6) & """"
                    sR &= " TDocT=""" & valor.Split("@"c)(7) & """"
                    If encabezadoValores.Count > 0 Then sR &= " IdEncabezado=""" & encabezadoValores(0).Split("@"c)(0) & """" Else sR &= " IdEncabezado=""" & 0 & """"

            End Select

            ' An action outside the three cases still closes the element, so an empty DETALLE with
            ' no attributes is emitted for it.
            sR &= "/>"
        Next
        sR &= "</DETALLES>"
        returnXml.LoadXml(sR)
        Return returnXml
    End Function
    ''' <summary>
    ''' Uses the same column mapping as the DETALLES builder plus an IMPUESTO attribute, but returns
    ''' an unwrapped string fragment meant to be spliced inside an ENCABEZADO element.
    ''' </summary>
    Private Function getXMLContabilidadActualizacion() As String
        Dim sR As String = ""
        Dim returnXml As New Xml.XmlDocument
        For Each valor As String In valores
            sR &= "<DETALLE"

            Select Case valor.Split("@"c)(1).Trim.ToUpper
                Case "DB"
                    sR &= " NombreCuenta=""" & valor.Split("@"c)(0) & """"
                    sR &= " Debito=""" & valor.Split("@"c)(2) & """"
                    sR &= " Credito=""" & 0 & """"
                    sR &= " Estado=""" & "" & """"
                    sR &= " EAnterior=""" & "" & """"
                    sR &= " Valor=""" & valor.Split("@"c)(4) & """"
                    If valor.Split("@"c)(5).Trim = "" Then
                        sR &= " IdCuenta=""" & 0 & """"
                        sR &= " CuentaContable=""" & 0 & """"
                    Else
                        sR &= " IdCuenta=""" & valor.Split("@"c)(5) & """"
                        sR &= " CuentaContable=""" & valor.Split("@"c)(5) & """"
                    End If
                    sR &= " NDocT=""" & valor.Split("@"c)(6) & """"
                    sR &= " TDocT=""" & valor.Split("@"c)(7) & """"
                    If encabezadoValores.Count > 0 Then sR &= " IdEncabezado=""" & encabezadoValores(0).Split("@"c)(0) & """" Else sR &= " IdEncabezado=""" & 0 & """"
                    ' The tax is copied as text from index 8; addValor defaults it to "0".
                    sR &= " IMPUESTO=""" & valor.Split("@"c)(8) & """"
                Case "CR"
                    sR &= " NombreCuenta=""" & valor.Split("@"c)(0) & """"
                    sR &= " Debito=""" & 0 & """"
                    sR &= " Credito=""" & valor.Split("@"c)(2) & """"
                    sR &= " Estado=""" & "" & """"
                    sR &= " EAnterior=""" & "" & """"
                    sR &= " Valor=""" & valor.Split("@"c)(4) & """"
                    If valor.Split("@"c)(5).Trim = "" Then
                        sR &= " IdCuenta=""" & 0 & """"
                        sR &= " CuentaContable=""" & 0 & """"
                    Else
                        sR &= " IdCuenta=""" & valor.Split("@"c)(5) & """"
                        sR &= " CuentaContable=""" & valor.Split("@"c)(5) & """"
                    End If
                    sR &= " NDocT=""" & valor.Split("@"c)(6) & """"
                    sR &= " TDocT=""" & valor.Split("@"c)(7) & """"
                    If encabezadoValores.Count > 0 Then sR &= " IdEncabezado=""" & encabezadoValores(0).Split("@"c)(0) & """" Else sR &= " IdEncabezado=""" & 0 & """"
                    sR &= " IMPUESTO=""" & valor.Split("@"c)(8) & """"
                Case "ACTUALIZACION"
                    sR &= " NombreCuenta=""" & valor.Split("@"c)(0) & """"
                    sR &= " Debito=""" & 0 & """"
                    sR &= " Credito=""" & 0 & """"
                    sR &= " Estado=""" & valor.Split("@"c)(2) & """"
                    sR &= " EAnterior=""" & valor.Split("@"c)(3) & """"
                    sR &= " Valor=""" & valor.Split("@"c)(4) & """"
                    If valor.Split("@"c)(5).Trim = "" Then
                        sR &= " IdCuenta=""" & 0 & """"
                        sR &= " CuentaContable=""" & 0 & """"
                    Else
                        sR &= " IdCuenta=""" & valor.Split("@"c)(5) & """"
                        sR &= " CuentaContable=""" & valor.Split("@"c)(5) & """"
                    End If
                    sR &= " NDocT=""" & valor.Split("@"c)(6) & """"
                    sR &= " TDocT=""" & valor.Split("@"c)(7) & """"
                    If encabezadoValores.Count > 0 Then sR &= " IdEncabezado=""" & encabezadoValores(0).Split("@"c)(0) & """" Else sR &= " IdEncabezado=""" & 0 & """"
                    sR &= " IMPUESTO=""" & valor.Split("@"c)(8) & """"
            End Select

            sR &= "/>"
        Next
        ' With no details this is an empty string, which leaves the enclosing ENCABEZADO element
        ' with no children.
        Return sR
    End Function
    ''' <summary>
    ''' The name is normalized the same way addValor normalizes stored names, so "caja " finds
    ''' "Caja".
    ''' </summary>
    Public Function ExistXMLActualizacion(ByVal nombre As String) As Boolean
        Return nombres.Contains(nombre.Trim.ToUpper)
    End Function
    ''' <summary>
    ''' Wraps each header in an ENCABEZADO element under a TIPOTRX root. Fields at index 3 and 4
    ''' come from addEValor's Decimal and quota arguments and appear as SALDO and CUOTA.
    ''' </summary>
    Public Function getXMLEncabezadoContabilidad() As Xml.XmlDocument
        Dim returnXml As New Xml.XmlDocument
        Dim sR As String = "<TIPOTRX MOTOR='PRESTAMOS'>"
        For Each encabezado As String In encabezadoValores
            sR &= "<ENCABEZADO"
            sR &= " IdEncabezado=""" & encabezado.Split("@"c)(0) & """"
            sR &= " IdTrx=""" & encabezado.Split("@"c)(1) & """"
            sR &= " VALOR=""" & encabezado.Split("@"c)(2) & """"
            sR &= " SALDO=""" & encabezado.Split("@"c)(3) & """"
            sR &= " CUOTA=""" & encabezado.Split("@"c)(4) & """"
            sR &= " REFERENCIA=""" & encabezado.Split("@"c)(5) & """"
            sR &= " IdDiario=""" & encabezado.Split("@"c)(6) & """"
            sR &= " IdPrestamo=""" & encabezado.Split("@"c)(7) & """"
            sR &= " CodCtivo=""" & encabezado.Split("@"c)(8) & """"
            sR &= " Ctivo=""" & encabezado.Split("@"c)(9) & """"
            sR &= ">"

            ' The fragment is rebuilt and repeated under each header. With two headers and three
            ' details, the output holds six DETALLE elements, all carrying the first header's
            ' IdEncabezado.
            sR &= getXMLContabilidadActualizacion()

            sR &= "</ENCABEZADO>"
        Next
        ' The transaction XML is added after all headers, so it sits as the last child of TIPOTRX.
        If Not xTRX Is Nothing Then
            sR &= xTRX.OuterXml
        End If
        sR &= "</TIPOTRX>"
        returnXml.LoadXml(sR)
        Return returnXml
    End Function
    ''' <summary>
    ''' Lists the headers alone, without details or the transaction document, under an ENCABEZADOS
    ''' root; with no headers, the root is empty.
    ''' </summary>
    Public Function getXMLEncabezado() As XmlDocument
        ' The space after the opening tag is ignored whitespace and adds no node.
        Dim sR As String = "<ENCABEZADOS> "
        Dim returnXml As New Xml.XmlDocument
        For Each encabezado As String In encabezadoValores
            sR &= "<ENCABEZADO"
            sR &= " IdEncabezado=""" & encabezado.Split("@"c)(0) & """"
            sR &= " IdTrx=""" & encabezado.Split("@"c)(1) & """"
            sR &= " VALOR=""" & encabezado.Split("@"c)(2) & """"
            sR &= " SALDO=""" & encabezado.Split("@"c)(3) & """"
            sR &= " CUOTA=""" & encabezado.Split("@"c)(4) & """"
            sR &= " REFERENCIA=""" & encabezado.Split("@"c)(5) & """"
            sR &= " IdDiario=""" & encabezado.Split("@"c)(6) & """"
            sR &= " IdPrestamo=""" & encabezado.Split("@"c)(7) & """"
            sR &= " CodCtivo=""" & encabezado.Split("@"c)(8) & """"
            sR &= " Ctivo=""" & encabezado.Split("@"c)(9) & """"
            sR &= "/>"
        Next
        sR &= "</ENCABEZADOS>"
        returnXml.LoadXml(sR)
        Return returnXml
    End Function

End Class
