' Handles loan payments and account statements, and generates CXP/CXC records against a journal
' (diario) transaction. Each operation first resolves a transaction id, from the POSTPAGO policy
' or from the product's TrxsPPal configuration, and opens the journal entry with
' crearTransaccionDiario. It then passes the returned IdDiario into the loan object's pago,
' estadoCuenta or CXP/CXC calls, and for payments and statements posts the result through
' AplicarContabilidadTotal. The caller's SqlCommand oCmdEjecutar is handed to each of these calls.
' Failures come back through the ByRef lError together with a RESPUESTA document from
' Globales.ArmarRtaError. postPagoTrx relies on updateCuentaPuente to stamp the new journal id on
' bridge-account detail rows after accounting succeeds.
Imports System.Data.SqlClient
Imports System.Math
Imports we.multitraza
Imports tc.seguridad
Imports KTS.PrisaDex


Partial Public Class FRNKatios

#Region "Operaciones"

    ''' <summary>
    ''' Works only when the POSTPAGO policy validates and VLR is above zero; in every other case it
    ''' returns the empty xRtaAplContab document. The order is: open the journal entry, run
    ''' Prestamo.pago with that IdDiario, build a combined document (plan, DIARIO, Pagos,
    ''' ATRIBUTOS), post accounting, then update bridge accounts. Any exception becomes a 10003
    ''' response. soIdDiario is assigned right after pago, so the caller keeps the journal id even
    ''' if a later step throws.
    ''' </summary>
    Public Function postPagoTrx(ByVal sPolitica As String, ByRef Prestamo As PRSTSM, ByVal xParametros As System.Xml.XmlDocument, ByVal oCmdEjecutar As SqlCommand, ByVal sIdTrxPpal As String, ByRef lError As Long, ByVal sRef As String, ByVal dFechaPago As Date, ByVal xNodeT As Xml.XmlNode, ByVal sOperacion As String, ByVal isAbonoCapital As Boolean, isPostPagoSaldo As Boolean, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal xDoc As String, ByVal isCuentaOrigen As String, ByVal isPostPago As Boolean, ByRef bAplPagoAnt As Boolean, ByVal bPagoCAnteriores As Boolean, ByVal bAPLContabilidad As Boolean, ByRef soIdDiario As String, ByRef sError As String, ByVal ByValbModificarREF As Boolean) As System.Xml.XmlDocument

        Dim bPostpago As Boolean
        Dim value As Double
        Dim oTrxDiario As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim xRtaDePago As String
        Dim sIdDiario As String
        Dim xTrxDiario As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim sCadena, sCuadena As String

        Dim xRtaAplContab As System.Xml.XmlDocument = New System.Xml.XmlDocument

        Dim _Globales As Globales = Globales.GetInstance

        Try

            Dim soAjxDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument


            '1. Valido poliza para saber cual es la transaccion que se va hacer
            bPostpago = Prestamo.validarPolitica("POSTPAGO", sPolitica.Trim, xParametros, oCmdEjecutar, True)
            If bPostpago = True Then
                ' CDec reads VLR, and the result is then stored in a Double. A missing VLR node
                ' throws inside the Try and yields the 10003 response. A VLR of "0" skips
                ' everything and returns the empty document.
                value = CDec(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText)
                If value > 0 Then
                    'Si esta activado 

                    If ByValbModificarREF And xParametros.SelectSingleNode("/PARAMETROS/ATRIBUTO[@ID='REF']") IsNot Nothing Then
                        ' Only the REF text inside xParametros is rewritten, before Prestamo.pago
                        ' reads it. The sRef argument passed to crearTransaccionDiario keeps the
                        ' caller's value.
                        xParametros.SelectSingleNode("/PARAMETROS/ATRIBUTO[@ID='REF']").InnerText = "APLSALDOS"
                    End If

                    ' The document label joins the trimmed type and number with a dash, so TDoc
                    ' "CC " and NDoc " 123" give "CC-123".
                    soAjxDoc = crearTransaccionDiario(sIdTrxPpal, value, Prestamo.TDoc.Trim & "-" & Prestamo.NDoc.Trim, Prestamo.Descripcion, Prestamo.IdPrestamo, sRef, dFechaPago, oCmdEjecutar, , "0", "0")
                    ' This check and the next three reject the journal response if ERROR is not
                    ' "0" or if the IdDiario, CodCtivo or Ctivo attribute is absent. Each throw
                    ' lands in the outer Catch, so the caller only sees the generic 10003 message.
                    If soAjxDoc.SelectSingleNode("//ERROR").InnerText <> "0" Then
                        Throw New System.Exception("Error creando transaccion en el diario")
                    End If
                    If soAjxDoc.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                        Throw New System.Exception("Error al crear la transaccion")
                    End If
                    If soAjxDoc.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                        Throw New System.Exception("Error al crear la transaccion")
                    End If
                    If soAjxDoc.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                        Throw New System.Exception("Error al crear la transaccion")
                    End If
                    ' IdDiario is the journal id that ties the payment to this entry. It goes to
                    ' Prestamo.pago and is returned through soIdDiario.
                    sIdDiario = soAjxDoc.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                    sCuadena = soAjxDoc.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
                    sCadena = soAjxDoc.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText
                    ' The Trxs attribute of xNodeT holds a TRXS XML string. It is narrowed to the
                    ' TRX whose TRX attribute equals the upper-cased, trimmed sOperacion. If no
                    ' TRX matches, the whole TRXS document stays loaded and the TRX root check
                    ' further down will fail unless the payment response supplies one.
                    xTrxDiario.LoadXml(xNodeT.Attributes("Trxs").InnerText)
                    If xTrxDiario.SelectSingleNode("/TRXS/TRX[@TRX='" & sOperacion.Trim.ToUpper & "']") IsNot Nothing Then
                        xTrxDiario.LoadXml(xTrxDiario.SelectSingleNode("/TRXS/TRX[@TRX='" & sOperacion.Trim.ToUpper & "']").OuterXml)
                    End If
                    ' The returned string must be well-formed XML. If it is not, LoadXml throws
                    ' into the outer Catch after soIdDiario has already been set.
                    xRtaDePago = Prestamo.pago(xParametros, True, isAbonoCapital, isPostPagoSaldo, IUEmpresa, TDocIUEmpresa, xDoc, isCuentaOrigen, isPostPago,
                                               oCmdEjecutar, lError, sIdDiario, bAplPagoAnt, bPagoCAnteriores, False)
                    soIdDiario = sIdDiario

                    oTrxDiario.LoadXml(xRtaDePago)
                    ' A TRX found in the payment response at DIARIO/TIPOTRX replaces the
                    ' configured transaction definition.
                    If oTrxDiario.SelectSingleNode("DIARIO/TIPOTRX/TRX") IsNot Nothing Then
                        Dim sTrxDiario As String
                        sTrxDiario = oTrxDiario.SelectSingleNode("DIARIO/TIPOTRX/TRX").OuterXml
                        xTrxDiario.LoadXml(sTrxDiario)
                    End If
                    ' The root must be TRX. If neither the configuration nor the payment response
                    ' produced one, no accounting is posted and the empty document is returned at
                    ' the end.
                    If xTrxDiario.SelectSingleNode("TRX") IsNot Nothing Then

                        '/ Limpio codigos contables si es que no se aplican 
                        If Not bAPLContabilidad Then
                            ' Removes the first child repeatedly until none remain. The TRX
                            ' element and its attributes stay, so AplicarContabilidadTotal still
                            ' receives a transaction, just one without entries.
                            While (xTrxDiario.SelectSingleNode("TRX").ChildNodes.Count > 0)
                                xTrxDiario.SelectSingleNode("TRX").RemoveChild(xTrxDiario.SelectSingleNode("TRX").FirstChild)
                            End While
                        End If

                        Dim oTrxDiarioTotal As System.Xml.XmlDocument = New System.Xml.XmlDocument
                        ' The combined document starts from the loan plan. DIARIO, Pagos and
                        ' ATRIBUTOS are appended under its root element in that order.
                        oTrxDiarioTotal.LoadXml(Prestamo.TraerPlanXML(False).OuterXml)
                        'agrego el nodo de la respuesta del pago de ktsprestamo original,
                        'que tiene todos los movimientos del prestamo
                        Try
                            ' If the payment response has no DIARIO node, ImportNode throws and
                            ' the empty Catch skips it. The combined document then simply lacks
                            ' that section.
                            oTrxDiarioTotal.DocumentElement.AppendChild(oTrxDiarioTotal.ImportNode(oTrxDiario.SelectSingleNode("DIARIO"), True))
                        Catch ex As Exception
                        End Try
                        If xParametros.DocumentElement.SelectSingleNode("Pagos") IsNot Nothing Then
                            oTrxDiarioTotal.DocumentElement.AppendChild(oTrxDiarioTotal.ImportNode(xParametros.DocumentElement.SelectSingleNode("Pagos"), True))
                        Else

                            Dim oXmlDoc As New System.Xml.XmlDocument
                            ' Builds a single Pago when the caller sent no Pagos list, using the
                            ' source account, the VLR amount and the loan description.
                            ' SecurityElement.Escape turns quotes and <>& into entities so the
                            ' values fit inside the single-quoted attributes.
                            oXmlDoc.LoadXml("<Pagos><Pago Cuenta='" & System.Security.SecurityElement.Escape(isCuentaOrigen) & "' Valor='" & value & "' Memo='Pago " & System.Security.SecurityElement.Escape(Prestamo.Descripcion.TrimEnd) & "' /></Pagos>")
                            oTrxDiarioTotal.DocumentElement.AppendChild(oTrxDiarioTotal.ImportNode(oXmlDoc.DocumentElement, True))

                        End If

                        Dim xAtributos As System.Xml.XmlDocument = New System.Xml.XmlDocument
                        Dim sStr As String = String.Empty
                        ' ATRIBUTOS is always appended. It holds a copy of the CPGO attribute when
                        ' present and is empty otherwise.
                        sStr += "<ATRIBUTOS>"
                        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CPGO']") IsNot Nothing Then
                            sStr += xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CPGO']").OuterXml
                        End If
                        sStr += "</ATRIBUTOS>"
                        xAtributos.LoadXml(sStr)
                        oTrxDiarioTotal.DocumentElement.AppendChild(oTrxDiarioTotal.ImportNode(xAtributos.DocumentElement, True))

                        'Siempre lo mando a aplicar al que originó
                        xRtaAplContab = AplicarContabilidadTotal(xTrxDiario, "PAGO " & Prestamo.Descripcion.TrimEnd, oTrxDiarioTotal,
                                                                    oCmdEjecutar, lError,
                                                                    CDec(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText), Prestamo.Descripcion.Trim, 0, sRef, dFechaPago.ToString("yyyy/MM/dd"), "0", Prestamo.IdPrestamo, Prestamo.TDoc.Trim & "-" & Prestamo.NDoc.Trim)
                        ' An ERROR node with any value other than "0" stops the operation. lError
                        ' takes that text, sError takes TECNICA when present, and the accounting
                        ' response goes back unchanged, so the bridge-account updates never run.
                        If (xRtaAplContab.SelectSingleNode("/RESPUESTA/ERROR") IsNot Nothing) AndAlso (xRtaAplContab.SelectSingleNode("/RESPUESTA/ERROR").InnerText.Trim <> "0") Then
                            lError = xRtaAplContab.SelectSingleNode("/RESPUESTA/ERROR").InnerText
                            If xRtaAplContab.SelectSingleNode("/RESPUESTA/TECNICA") IsNot Nothing Then
                                sError = xRtaAplContab.SelectSingleNode("/RESPUESTA/TECNICA").InnerText
                            End If

                            Return xRtaAplContab
                        End If

                        'Actualizar la tabla detalle 
                        'Si es ctas puentes y esta pagando la de otro retomo el id diario del que estoy pagando, 
                        If xParametros.DocumentElement.SelectSingleNode("CuentasPuente") IsNot Nothing Then

                            ' The IdDiario is read from the accounting response's TRANSACCION
                            ' element, not from the journal entry opened earlier.
                            Dim IdDiarioActual As String = xRtaAplContab.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario").Value
                            For Each nPago As Xml.XmlNode In xParametros.DocumentElement.SelectSingleNode("CuentasPuente").ChildNodes()
                                ' Each child of CuentasPuente must carry an IDDetalle attribute.
                                ' The loop returns a 10003 response at the first non-zero lError,
                                ' and rows after it are not updated.
                                updateCuentaPuente(nPago.Attributes.GetNamedItem("IDDetalle").Value, IdDiarioActual, oCmdEjecutar, lError)
                                If lError <> 0 Then
                                    Return _Globales.ArmarRtaError("10003", lError & sError)
                                End If
                            Next
                        End If

                    End If
                End If
            End If
            ' Returns the accounting response, or the empty document when the policy, amount or
            ' TRX checks skipped the work.
            Return xRtaAplContab

        Catch ex As Exception
            ' Every exception maps to the same fixed message, and lError is not changed here.
            Return _Globales.ArmarRtaError("10003", "Excepcion no contralada")
        End Try

    End Function

    ''' <summary>
    ''' Parses sParametros and does work only when VLR is above zero. It loads the loan, resolves
    ''' the ESTADOCUENTA IDTRX from the product's TrxsPPal, opens a journal entry, calls
    ''' estadoCuenta and posts accounting. The result depends only on lError: 0 gives code "00000"
    ''' and anything else gives "10003". When VLR is zero or less, the lError value the caller
    ''' passed in decides the result. The configuration and journal checks are outside any Try, so
    ''' their exceptions reach the caller.
    ''' </summary>
    Public Function procesarEstadoCuentaTrx(ByVal sTDocUsuarioActivo As String,
                                            ByVal sNDocUsuarioActivo As String,
                                            ByVal sUrlStorage As String,
                                            ByVal xDoc As String,
                                            ByVal sParametros As String,
                                            ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long,
                                            ByVal bAplicaSF As Boolean,
                                            ByVal sModeloVenta As String,
                                            ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String,
                                            Optional ByVal isAbonoCapital As Boolean = False,
                                            Optional ByVal isPostPago As Boolean = False,
                                            Optional ByVal isPostPagoSaldo As Boolean = False,
                                            Optional bPagoCAnteriores As Boolean = False) As System.Xml.XmlDocument

        Trace.we7Trace.GetInstance.escribir(TraceLevel.Error, "procesarPagoTrx ", "procesarPagoTrx Inicio")

        Dim xParametrosCtaPagos As System.Xml.XmlDocument = New System.Xml.XmlDocument

        Dim value As Decimal
        Dim FPagos As Date

        Dim bPagosManuales As Boolean

        'Variables para almacenar el resultado de la ejecutarPolitica, de poder haber realizado varios
        'funcionalidades dentro de la operacion, eg; generar + transferir, debe ecumular la info. 
        'del resultado. 
        Dim sIdDiario As String
        Dim sCodCuenta As String
        Dim sNombreCuenta As String

        Dim sRef As String
        Dim xTrxMlt As System.Xml.XmlDocument = New System.Xml.XmlDocument()

        Dim xRtaDePago As String
        Dim xRtaAplContab As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim sError As String

        Dim ogsql As GSQL = New GSQL(gsConexion)
        Dim _Globales As Globales = Globales.GetInstance
        Dim oParametro As SqlParameter = New SqlParameter()

        Dim oAjxDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim soAjxDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim soAjxDoc1 As System.Xml.XmlDocument = New System.Xml.XmlDocument

        oAjxDoc.LoadXml(sParametros)

        ' The company configuration is loaded once into xConfigEmpresa and reused by later calls.
        If xConfigEmpresa Is Nothing Then
            xConfigEmpresa = empresa_Configuracionv2()
        End If
        Dim xConfig As Xml.XmlNode
        Dim xConfigPagos As String = String.Empty

        xConfig = xConfigEmpresa.SelectSingleNode("/RESPUESTA/katios")
        If Not xConfig.Attributes("XMLConfigPagos") Is Nothing Then
            xConfigPagos = "<?xml version=""1.0"" encoding=""iso-8859-1""?>" & Trim(xConfig.Attributes("XMLConfigPagos").InnerText)
        End If

        ' VLR and FPG are required. They are converted implicitly from text, and a missing node or
        ' unconvertible text throws straight to the caller.
        value = oAjxDoc.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText
        FPagos = oAjxDoc.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText
        bPagosManuales = False
        sRef = ""
        ' "0" is the default journal argument. A COMPROBANTE attribute replaces it, and the value
        ' reaches crearTransaccionDiario as its last argument.
        sIdDiario = "0"

        If value > 0 Then
            If oAjxDoc.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='COMPROBANTE']") IsNot Nothing Then
                sIdDiario = oAjxDoc.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='COMPROBANTE']").InnerText
            End If
            If oAjxDoc.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") IsNot Nothing Then
                sRef = oAjxDoc.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
            End If

            If oAjxDoc.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']") IsNot Nothing Then
                bPagosManuales = oAjxDoc.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']").InnerText
            End If
            Dim xKtsPrestamo As PRSTSM
            ' Reuses the loaded OCPrestamo when there is one. Otherwise a new PRSTSM is built for
            ' gsIdKatios and the active user but is not stored back into OCPrestamo.
            If OCPrestamo Is Nothing Then
                xKtsPrestamo = New PRSTSM(gsIdKatios,
                                        sTDocUsuarioActivo,
                                           sNDocUsuarioActivo,
                                           sUrlStorage,
                                           xDoc,
                                           False,
                                           oCmdEjecutar, lError, True)
            Else
                xKtsPrestamo = OCPrestamo
            End If
            '1. Valido poliza para saber cual es la transaccion que se va hacer

            Dim sTrx As String = "ESTADOCUENTA"
            Dim xRtaTrx1 As System.Xml.XmlDocument = New System.Xml.XmlDocument
            Dim xConfProd1 As System.Xml.XmlDocument = New System.Xml.XmlDocument
            Dim soAjxDoc2 As System.Xml.XmlDocument = New System.Xml.XmlDocument
            Dim xTrxDiario1 As System.Xml.XmlDocument = New System.Xml.XmlDocument
            xRtaTrx1 = empresa_DProductosxFondo(xKtsPrestamo.Producto)

            Dim xNode As Xml.XmlNode
            xNode = xRtaTrx1.SelectSingleNode("/RESPUESTA/row")

            ' The product row's TrxsPPal inner XML must have a single root element for LoadXml to
            ' accept it.
            xConfProd1.LoadXml(xNode.SelectSingleNode("//TrxsPPal").InnerXml)

            ' These three checks require an ESTADOCUENTA TRX, an IDTRX attribute on it and a
            ' non-blank IDTRX. Each throws to the caller, because this part is not inside a Try.
            If xConfProd1.SelectSingleNode("//TRX[@TRX='" + sTrx.Trim.ToUpper + "']") Is Nothing Then
                Throw New System.Exception("Error: No existe transaccion principal configurada en TrxsPPal")
            End If
            If xConfProd1.SelectSingleNode("//TRX[@TRX='" + sTrx.Trim.ToUpper + "' and @IDTRX]") Is Nothing Then
                Throw New System.Exception("Error: No existe IDTRX configurado en TrxsPPal")
            End If

            Dim sIdTrxPpal1 As String = xConfProd1.SelectSingleNode("//TRX[@TRX='" + sTrx.Trim.ToUpper + "']").Attributes.GetNamedItem("IDTRX").Value.Trim

            If sIdTrxPpal1.Trim.Equals(String.Empty) Then
                Throw New System.Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
            End If

            ' Unlike postPagoTrx, this call passes the COMPROBANTE or "0" value through as the
            ' journal argument.
            soAjxDoc2 = crearTransaccionDiario(sIdTrxPpal1, value, xKtsPrestamo.TDoc.Trim & "-" & xKtsPrestamo.NDoc.Trim,
                                                  xKtsPrestamo.Descripcion, xKtsPrestamo.IdPrestamo, sRef, FPagos, oCmdEjecutar, , , sIdDiario)

            If soAjxDoc2.SelectSingleNode("//ERROR").InnerText <> "0" Then
                Throw New System.Exception("Error creando transaccion en el diario")
            End If
            If soAjxDoc2.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New System.Exception("Error al crear la transaccion")
            End If
            If soAjxDoc2.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                Throw New System.Exception("Error al crear la transaccion")
            End If
            If soAjxDoc2.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                Throw New System.Exception("Error al crear la transaccion")
            End If

            sIdDiario = soAjxDoc2.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
            sCodCuenta = soAjxDoc2.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
            sNombreCuenta = soAjxDoc2.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText
            xTrxDiario1.LoadXml(xNode.Attributes("Trxs").InnerText)

            Try
                ' If no ESTADOCUENTA TRX exists, OuterXml on Nothing throws and the empty Catch
                ' leaves the whole TRXS document loaded.
                xTrxDiario1.LoadXml(xTrxDiario1.SelectSingleNode("/TRXS/TRX[@TRX='" + sTrx.Trim.ToUpper + "']").OuterXml)
            Catch ex As Exception
            End Try

            ' estadoCuenta receives the parsed parameters and the new IdDiario, and returns the
            ' XML that drives the accounting below.
            xRtaDePago = xKtsPrestamo.estadoCuenta(oAjxDoc, bAplicaSF, isAbonoCapital, isPostPagoSaldo, IUEmpresa, TDocIUEmpresa, xDoc, isCuentaOrigen, isPostPago, oCmdEjecutar, lError, sIdDiario,
                                                   bPagoCAnteriores)

            ' Any failure while parsing the statement or posting accounting sets lError to 1000,
            ' which turns the final result into a 10003 response.
            Try

                soAjxDoc.LoadXml(xRtaDePago)
                If soAjxDoc.SelectSingleNode("DIARIO/TIPOTRX/TRX") IsNot Nothing Then
                    Dim sTrxDiario As String
                    sTrxDiario = soAjxDoc.SelectSingleNode("DIARIO/TIPOTRX/TRX").OuterXml
                    xTrxDiario1.LoadXml(sTrxDiario)
                End If
                If xTrxDiario1.SelectSingleNode("TRX") IsNot Nothing Then
                    Dim xAtributos As System.Xml.XmlDocument = New System.Xml.XmlDocument
                    Dim sStr As String

                    sStr = String.Empty
                    sStr += "<ATRIBUTOS>"
                    If oAjxDoc.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CPGO']") IsNot Nothing Then
                        sStr += oAjxDoc.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CPGO']").OuterXml
                    End If
                    sStr += "</ATRIBUTOS>"
                    xAtributos.LoadXml(sStr)




                    Dim PorcentajeInteres As Double
                    ' Takes the Interes attribute of the first Cuota under /PRESTAMO/CUOTAAPAGAR,
                    ' or 0 when it is absent, for the AplicarContabilidadTotal call.
                    If soAjxDoc.SelectSingleNode("/PRESTAMO/CUOTAAPAGAR/Cuota[1]/@Interes") IsNot Nothing Then
                        PorcentajeInteres = soAjxDoc.SelectSingleNode("/PRESTAMO/CUOTAAPAGAR/Cuota[1]/@Interes").Value
                    Else
                        PorcentajeInteres = 0
                    End If


                    ' The whole statement response is passed as the combined document, along with
                    ' the journal id obtained above.
                    xRtaAplContab = AplicarContabilidadTotal(xTrxDiario1, "PAGO " & xKtsPrestamo.Descripcion.TrimEnd, soAjxDoc,
                                                                oCmdEjecutar, lError,
                                                                PorcentajeInteres, xKtsPrestamo.Descripcion.Trim, 0, sRef, FPagos.ToString("yyyy/MM/dd"), sIdDiario, xKtsPrestamo.IdPrestamo, xKtsPrestamo.TDoc.Trim & "-" & xKtsPrestamo.NDoc.Trim)
                End If
            Catch ex As Exception
                lError = 1000
            End Try


        End If


        ' The message is lError followed by sError, so lError 1000 produces code 10003 with text
        ' starting "1000".
        If lError <> 0 Then
            Trace.we7Trace.GetInstance.escribir(TraceLevel.Error, "Credito ", "Pago Aplicar contabilidad Error:" & sError)
            Return _Globales.ArmarRtaError("10003", lError & sError)
        Else
            Trace.we7Trace.GetInstance.escribir(TraceLevel.Error, "Credito ", "Pago Aplicar contabilidad Ok")
            Return _Globales.ArmarRtaError("00000", lError & sError)
        End If
    End Function

    ''' <summary>
    ''' Sets Retoma on the Detalle row identified by IdDetalle, limited to the current gsIdKatios.
    ''' In postPagoTrx the origin is the IDDetalle from CuentasPuente and the retoma is the new
    ''' IdDiario. It returns ERROR 0 on success, or 10003 carrying lError and the Datos text.
    ''' </summary>
    Public Function updateCuentaPuente(ByVal idDetalleOrigen As String, ByVal idDetalleRetoma As String, ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long) As System.Xml.XmlDocument

        Dim sSQL As String
        Dim ogsql As GSQL = New GSQL(gsConexion)
        Dim oRta As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim _Globales As Globales = Globales.GetInstance
        Dim Datos As String

        sSQL = ""

        ' Each value is embedded in a quoted literal with its single quotes doubled, so "A'1"
        ' becomes 'A''1'.
        sSQL = "UPDATE Detalle set Retoma='" + Replace(idDetalleRetoma, "'", "''") + "' where IdDetalle='" + Replace(idDetalleOrigen, "'", "''") + "' and IDKatios='" + Replace(gsIdKatios, "'", "''") + "'"

        If ogsql.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, lError, Datos) Then
            oRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

            Return oRta
        Else
            Return _Globales.ArmarRtaError("10003", lError & Datos)
        End If

    End Function

    ''' <summary>
    ''' Opens a GENCXPCXC journal entry with a zero amount and the reference "CXPCXC". It then runs
    ''' one CXP/CXC call for each TRX under CREDITO/TRXS in sConceptos. Success returns the new
    ''' IdDiario. Any exception inside the Try sets lError to 99 and the function returns Nothing.
    ''' </summary>
    Public Function procesarGenCXPCXC(ByVal dFechaPago As Date,
                                      ByVal sTDocUsuarioActivo As String,
                                      ByVal sNDocUsuarioActivo As String,
                                      ByVal sUrlStorage As String,
                                      ByVal xDoc As String,
                                      ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long,
                                      ByVal sModeloVenta As String,
                                      ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String,
                                      ByVal dFecha As String,
                                      ByVal sMemo As String,
                                      ByVal sTipo As String,
                                      ByVal sConceptos As String,
                                      Optional ByVal bAbonoCapital As Boolean = False) As String

        Trace.we7Trace.GetInstance.escribir(TraceLevel.Off, "generacionCXCCXP()", "Inicio")

        Dim xKtsPrestamo As PRSTSM
        Dim sCodCuenta As String = ""
        Dim sObsSec As String
        Dim sNombreCuenta As String = ""
        Dim sIdDiarioP As String

        Dim sVariacion As String = "GENCXPCXC"
        Dim soAjxDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim xConfProd As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim xRtaTrx As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim xTrxDiario As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim soAjxDividido As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim soAjxDocConceptos As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim xConcepto As System.Xml.XmlNode
        Dim soAjxDoc1 As System.Xml.XmlDocument = New System.Xml.XmlDocument

        ' sConceptos is parsed before the Try, so malformed XML reaches the caller instead of
        ' becoming error 99.
        soAjxDocConceptos.LoadXml(sConceptos)

        If OCPrestamo Is Nothing Then
            xKtsPrestamo = New PRSTSM(gsIdKatios,
                                    sTDocUsuarioActivo,
                                      sNDocUsuarioActivo,
                                      sUrlStorage,
                                      xDoc,
                                      False,
                                      oCmdEjecutar, lError, True)
        Else
            xKtsPrestamo = OCPrestamo
        End If

        soAjxDoc = empresa_DProductosxFondo(xKtsPrestamo.Producto)

        ' The product configuration is attached to the loan only when it has none yet.
        If xKtsPrestamo.XProductoO Is Nothing Then
            xKtsPrestamo.XProductoO = soAjxDoc
        End If

        Dim xNode As Xml.XmlNode
        xNode = soAjxDoc.SelectSingleNode("/RESPUESTA/row")

        xConfProd.LoadXml(xNode.SelectSingleNode("//TrxsPPal").InnerXml)
        xTrxDiario.LoadXml(xNode.Attributes("PagoCuota").Value)

        Try

            If xConfProd.SelectSingleNode("//TRX[@TRX='" + sVariacion.Trim.ToUpper + "']") Is Nothing Then
                Throw New System.Exception("Error: No existe transaccion principal configurada en TrxsPPal")
            End If
            If xConfProd.SelectSingleNode("//TRX[@TRX='" + sVariacion.Trim.ToUpper + "' and @IDTRX]") Is Nothing Then
                Throw New System.Exception("Error: No existe IDTRX configurado en TrxsPPal")
            End If

            sIdDiarioP = xConfProd.SelectSingleNode("//TRX[@TRX='" + sVariacion.Trim.ToUpper + "']").Attributes.GetNamedItem("IDTRX").Value.Trim

            If sIdDiarioP.Trim.Equals(String.Empty) Then
                Throw New System.Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
            End If
            Trace.we7Trace.GetInstance.escribir(TraceLevel.Off, "generacionCXCCXP()", "Crear trx diario")
            Dim xRtaDiario As New System.Xml.XmlDocument
            ' The amount is zero and sMemo is the description. The trailing arguments differ from
            ' the payment calls.
            xRtaDiario = crearTransaccionDiario(sIdDiarioP, 0, xKtsPrestamo.TDoc.Trim & "-" & xKtsPrestamo.NDoc.Trim,
                                                  sMemo, xKtsPrestamo.IdPrestamo, "CXPCXC",
                                                  dFechaPago, oCmdEjecutar, , , "0", , "1", "12345678")

            If xRtaDiario.SelectSingleNode("//ERROR").InnerText <> "0" Then
                Throw New System.Exception("Error creando transaccion en el diario")
            End If
            If xRtaDiario.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New System.Exception("Error al crear la transaccion")
            End If
            If xRtaDiario.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                Throw New System.Exception("Error al crear la transaccion")
            End If
            If xRtaDiario.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                Throw New System.Exception("Error al crear la transaccion")
            End If
            ' sNombreCuenta actually holds the IdDiario. It is passed to each getFlagsCXPCXC call
            ' and is the function's return value.
            sNombreCuenta = xRtaDiario.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
            sCodCuenta = xRtaDiario.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
            sObsSec = xRtaDiario.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText

            Trace.we7Trace.GetInstance.escribir(TraceLevel.Off, "generacionCXCCXP()", "IdDiario = " & sNombreCuenta)


            Dim primerReg As Boolean = False

            ' primerReg starts true only for capital payments and becomes true after the first
            ' concept in every case.
            If bAbonoCapital Then
                primerReg = True
            End If

            Dim iReg = 1
            ' iReg counts from 1, and iReg = totRegs tells each call whether its concept is the
            ' last. With three TRX nodes the calls receive False, False, True.
            Dim totRegs As Integer = soAjxDocConceptos.SelectNodes("//CREDITO/TRXS/TRX").Count
            ' TIPOCXCCXP on CREDITO is required; if it is missing, the exception sets lError to
            ' 99. Its upper-cased value picks the branch: "CXC" calls ReintegrarCXPCXC with
            ' bAbonoCapital, and anything else calls GenCXPCXC with False.
            Dim tipoCupenta As String = soAjxDocConceptos.SelectSingleNode("//CREDITO").Attributes.GetNamedItem("TIPOCXCCXP").Value.Trim.ToUpper
            For Each xConcepto In soAjxDocConceptos.SelectNodes("//CREDITO/TRXS/TRX")
                If tipoCupenta.ToUpper.Equals("CXC") Then
                    xKtsPrestamo.ReintegrarCXPCXC(xKtsPrestamo.getFlagsCXPCXC(xConcepto.Attributes.GetNamedItem("NombreCuenta").Value, xConcepto.Attributes.GetNamedItem("DB").Value, sNombreCuenta, "1", sMemo, xKtsPrestamo.PRSTMSSALDOS.Cpagadas, primerReg, False, True, True), oCmdEjecutar, lError, xKtsPrestamo.oDetalle, iReg = totRegs, bAbonoCapital)
                Else
                    xKtsPrestamo.GenCXPCXC(xKtsPrestamo.getFlagsCXPCXC(xConcepto.Attributes.GetNamedItem("NombreCuenta").Value, xConcepto.Attributes.GetNamedItem("DB").Value, sNombreCuenta, "1", sMemo, xKtsPrestamo.PRSTMSSALDOS.Cpagadas, primerReg, False, True, True), oCmdEjecutar, lError, xKtsPrestamo.oDetalle, iReg = totRegs, False)
                End If

                ' Because primerReg becomes true after the first pass, oDetalle is cleared at most
                ' once, after the first concept and only when bAbonoCapital is false. With
                ' bAbonoCapital true it is never cleared here.
                If Not primerReg And Not bAbonoCapital Then
                    xKtsPrestamo.oDetalle.clear()
                End If

                primerReg = True
                iReg = iReg + 1
            Next

            ' Values of lError set by the per-concept calls are left for the caller to read; the
            ' loop does not stop on them.
            procesarGenCXPCXC = sNombreCuenta
            Exit Function

        Catch ex As Exception
            ' Exit Try falls through to the final trace without assigning the function name, so
            ' the caller receives Nothing as the journal id.
            lError = 99
            Trace.we7Trace.GetInstance.escribir(TraceLevel.Off, "generacionCXCCXP()", "Error = " & ex.Message)
            Exit Try
        End Try
        ' Only reached after an exception, because the success path leaves through Exit Function.
        Trace.we7Trace.GetInstance.escribir(TraceLevel.Off, "generacionCXCCXP()", "Fin")
    End Function

#End Region 'Operaciones

End Class
