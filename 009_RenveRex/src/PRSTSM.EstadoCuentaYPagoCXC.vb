' Prepares payment requests for the PRSTSM partial class and hands them to an ABCuotas
' payment-method object built around this same instance. Each of the three public methods first
' reads the company payment configuration that FRNKatios returns for IdKatios. validarPolitica
' passes its arguments straight through. estadoCuenta and pagoCXC build an ATRIBUTOS XML document
' from the caller's xParametros, their own arguments and instance fields, then call the matching
' ABCuotas operation with the caller's SqlCommand, lError and lIdiario. Both copy VLR back into
' xParametros, return the response XML as text, and write entry and exit lines to the we7Trace
' singleton.
Imports PrisaDex
Imports ElraZo
Imports System
Imports WE7EncCLV
Imports System.Xml
Imports wnvhtmltopdf.modWnvHtmlPdf
Imports wnvhtmltopdf.ManejadorHTMLAPDF
Imports System.Management
Imports System.Web
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.Xml.Schema
Imports wnvpdfmerge.Manejador_PDF
Imports IDAutomation.LinearBarCode.Code128
Imports System.Drawing.Imaging

Partial Public Class PRSTSM

#Region "Validar Politica"
    ''' <summary>
    ''' Delegates a policy check for the given moment and policy name to ABCuotas and returns
    ''' whatever its validarPolitica returns; bSAF and oCmdEjecutar are forwarded unchanged.
    ''' </summary>
    Public Function validarPolitica(ByVal sMomento As String, ByVal sPolitica As String,
                              ByRef xParametros As XmlDocument, ByVal oCmdEjecutar As SqlCommand,
                              Optional ByVal bSAF As Boolean = False)
        ' The local starts as Nothing, so the configuration lookup below runs on every call;
        ' nothing is kept between calls.
        Dim xmlConfPago As XmlDocument

        If xmlConfPago Is Nothing Then
            Dim oKatios As New RenveRex.FRNKatios(IdKatios)
            Dim xCfg2 As New XmlDocument

            ' The company configuration keeps the payment settings as XML text inside the
            ' XMLConfPago attribute of its katios element.
            xCfg2 = oKatios.empresa_AsociadaConfiguracion(IdKatios)

            ' Each level is tested in turn, so a missing configuration, katios element or
            ' XMLConfPago attribute leaves xmlConfPago as Nothing instead of throwing.
            If Not xCfg2 Is Nothing Then
                If Not xCfg2.DocumentElement.SelectSingleNode("katios") Is Nothing Then
                    If Not xCfg2.DocumentElement.SelectSingleNode("katios").Attributes("XMLConfPago") Is Nothing Then
                        Dim xmlConfPagos As String = xCfg2.DocumentElement.SelectSingleNode("katios").Attributes("XMLConfPago").Value
                        xmlConfPago = New XmlDocument
                        ' LoadXml throws an XmlException if the stored attribute text is not
                        ' well-formed XML.
                        xmlConfPago.LoadXml(xmlConfPagos)
                    End If
                End If
            End If
        End If

        'Se determina el metodo de pago a utilizar
        Dim sMetodoPago As String = ""
        If Not xmlConfPago Is Nothing Then
            ' When a configuration was loaded it must have a PAGOS root element; otherwise
            ' SelectSingleNode returns Nothing and reading Attributes throws a
            ' NullReferenceException.
            If Not xmlConfPago.SelectSingleNode("PAGOS").Attributes("METODO") Is Nothing Then
                ' When METODO is absent, sMetodoPago stays an empty string.
                sMetodoPago = xmlConfPago.SelectSingleNode("PAGOS").Attributes("METODO").Value
            End If
        End If

        Dim ClsMtds As MetodPago
        ' ABCuotas is built with this PRSTSM instance and is used through the MetodPago type.
        ClsMtds = New ABCuotas(Me)
        ClsMtds.bTrace = False
        ' Tracing is switched off and dValorPago set to -1 on this instance before the check;
        ' estadoCuenta and pagoCXC set neither.
        ClsMtds.dValorPago = -1

        ' The last two arguments are fixed at False and Nothing for every call made from here.
        Return ClsMtds.validarPolitica(sMomento, sPolitica, xParametros, oCmdEjecutar, bSAF, False, Nothing)
    End Function
#End Region

#Region "Transacciones relacionadas con prestamos (antes se llamaba abonos y recaudos)"

    ''' <summary>
    ''' Builds the attribute document for a loan account-statement request, runs
    ''' ABCuotas.estadoCuenta with the caller's command, error variable and diary id, and returns
    ''' the response as an XML string.
    ''' </summary>
    Public Function estadoCuenta(ByVal xParametros As XmlDocument, ByVal bAplicaSF As Boolean, ByVal isAbonoCapital As Boolean,
                                 ByVal isPostPagoSaldo As Boolean,
                                 ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String,
                                 ByVal xDoc As String, ByVal isCuentaOrigen As String, ByVal isPostPago As Boolean,
                                 ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long, ByVal lIdiario As Long,
                                 Optional ByVal bPagoPuente As Boolean = False, Optional ByVal bPagoCAnteriores As Boolean = False, Optional ByVal sFlagsPago As String = "") As String

        ' Paired with the exit trace at the end; if any step throws, only this entry line is
        ' written.
        Trace.we7Trace.GetInstance.escribir(1, "pago ", "pago Entro")

        ' Same configuration lookup as validarPolitica, so a malformed XMLConfPago string throws
        ' here before any attribute is built.
        Dim xmlConfPago As XmlDocument

        If xmlConfPago Is Nothing Then
            Dim oKatios As New RenveRex.FRNKatios(IdKatios)
            Dim xCfg2 As New XmlDocument

            xCfg2 = oKatios.empresa_AsociadaConfiguracion(IdKatios)

            If Not xCfg2 Is Nothing Then
                If Not xCfg2.DocumentElement.SelectSingleNode("katios") Is Nothing Then
                    If Not xCfg2.DocumentElement.SelectSingleNode("katios").Attributes("XMLConfPago") Is Nothing Then
                        Dim xmlConfPagos As String = xCfg2.DocumentElement.SelectSingleNode("katios").Attributes("XMLConfPago").Value
                        xmlConfPago = New XmlDocument
                        xmlConfPago.LoadXml(xmlConfPagos)
                    End If
                End If
            End If
        End If

        'Se determina el metodo de pago a utilizar
        Dim sMetodoPago As String = ""
        If Not xmlConfPago Is Nothing Then
            If Not xmlConfPago.SelectSingleNode("PAGOS").Attributes("METODO") Is Nothing Then
                sMetodoPago = xmlConfPago.SelectSingleNode("PAGOS").Attributes("METODO").Value
            End If
        End If

        Dim ClsMtds As MetodPago
        ClsMtds = New ABCuotas(Me)

        Dim xmlAtributos As XmlDocument
        xmlAtributos = New XmlDocument

        Dim strTrax As String
        ' The request is assembled as one string and parsed only at LoadXml below, so any fragment
        ' that breaks well-formedness shows up there as an XmlException.
        strTrax = "<ATRIBUTOS>"

        'Valor del pago
        strTrax = strTrax & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").OuterXml
        ' VLR and FPG are copied whole with OuterXml, so xParametros must contain both; if either
        ' is missing, SelectSingleNode returns Nothing and this line throws a
        ' NullReferenceException.
        strTrax = strTrax & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").OuterXml


        ' NDOCACT and TDOCACT come from the active-user fields of this instance, not from the
        ' caller's parameters.
        strTrax = strTrax & "<ATRIBUTO ID=""" & "NDOCACT" & """>" & sNDUsuarioActivo _
                  & "</ATRIBUTO>"

        'TDOCUSUARIOACTIVO
        strTrax = strTrax & "<ATRIBUTO ID=""" & "TDOCACT" & """>" & sTDUsuarioActivo _
                & "</ATRIBUTO>"

        ' The company identifier, its document type and the origin account come straight from the
        ' method arguments.
        strTrax = strTrax & "<ATRIBUTO ID=""" & "IUEMP" & """>" & IUEmpresa & "</ATRIBUTO>"
        strTrax = strTrax & "<ATRIBUTO ID=""" & "TDOCIUEMP" & """>" & TDocIUEmpresa & "</ATRIBUTO>"
        strTrax = strTrax & "<ATRIBUTO ID=""" & "CORIGEN" & """>" & isCuentaOrigen & "</ATRIBUTO>"

        'Consecutivo del recibo
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then
            ' REF is copied whole when present; otherwise an element holding a single space is
            ' emitted, so REF is always present in the request.
            strTrax = strTrax & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").OuterXml
        Else
            strTrax = strTrax & "<ATRIBUTO ID=""REF""> </ATRIBUTO>"
        End If

        'Consecutivo del origen
        strTrax = strTrax & "<ATRIBUTO ID=""" & "CORIGEN" & """>" & isCuentaOrigen & "</ATRIBUTO>"
        'Identificador del storage parametro 453
        strTrax = strTrax & "<ATRIBUTO ID=""" & "URLSTOR" & """>" & Me.sUrlStorage & "</ATRIBUTO>"
        'pago manual
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']") Is Nothing Then
            ' MANUAL carries the caller's text unchanged and defaults to 0.
            strTrax = strTrax + "<ATRIBUTO ID=""MANUAL"">" + xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']").InnerText + "</ATRIBUTO>"
        Else
            strTrax = strTrax + "<ATRIBUTO ID=""MANUAL"">" + CStr(0) + "</ATRIBUTO>"
        End If

        'Post pago
        If isPostPago Then
            ' POSTPA encodes isPostPago as 1 or 0.
            strTrax = strTrax & "<ATRIBUTO ID=""POSTPA"">" & 1 & "</ATRIBUTO>"
        Else
            strTrax = strTrax & "<ATRIBUTO ID=""POSTPA"">" & 0 & "</ATRIBUTO>"
        End If

        'Post fecha
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTFECHA']") Is Nothing Then
            ' POSTFECHA is optional and is left out entirely when absent, unlike the flags below,
            ' which always get a default.
            strTrax = strTrax & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTFECHA']").OuterXml
        End If

        'Tipo de documento
        strTrax = strTrax & "<ATRIBUTO ID=""XDOC"">" & xDoc & "</ATRIBUTO>"

        'AMR
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']") Is Nothing Then
            ' AMR takes one of three defaults: absent gives 1, present but blank gives 0, and any
            ' other text is converted implicitly to Boolean. For example "1" or "True" gives 1,
            ' and "0" or "False" gives 0; text that is neither numeric nor a Boolean word throws
            ' an InvalidCastException.
            If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']").InnerText.Trim = "" Then
                If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']").InnerText Then
                    strTrax = strTrax & "<ATRIBUTO ID=""AMR"">" & 1 & "</ATRIBUTO>"
                Else
                    strTrax = strTrax & "<ATRIBUTO ID=""AMR"">" & 0 & "</ATRIBUTO>"
                End If
            Else
                strTrax = strTrax & "<ATRIBUTO ID=""AMR"">" & 0 & "</ATRIBUTO>"
            End If
        Else
            strTrax = strTrax & "<ATRIBUTO ID=""AMR"">" & 1 & "</ATRIBUTO>"
        End If

        'AMRS
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']") Is Nothing Then
            ' AMRS uses the same three-way rule as AMR: absent gives 1, blank gives 0, otherwise
            ' the text's Boolean value.
            If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']").InnerText.Trim = "" Then
                If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']").InnerText Then
                    strTrax = strTrax & "<ATRIBUTO ID=""AMRS"">" & 1 & "</ATRIBUTO>"
                Else
                    strTrax = strTrax & "<ATRIBUTO ID=""AMRS"">" & 0 & "</ATRIBUTO>"
                End If
            Else
                strTrax = strTrax & "<ATRIBUTO ID=""AMRS"">" & 0 & "</ATRIBUTO>"
            End If
        Else
            strTrax = strTrax & "<ATRIBUTO ID=""AMRS"">" & 1 & "</ATRIBUTO>"
        End If

        'Asignacion Siguiente cuota
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ASNC']") Is Nothing Then
            ' ASNC uses the same rule as well, so a request that omits it gets 1.
            If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ASNC']").InnerText.Trim = "" Then
                If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ASNC']").InnerText Then
                    strTrax = strTrax & "<ATRIBUTO ID=""ASNC"">" & 1 & "</ATRIBUTO>"
                Else
                    strTrax = strTrax & "<ATRIBUTO ID=""ASNC"">" & 0 & "</ATRIBUTO>"
                End If
            Else
                strTrax = strTrax & "<ATRIBUTO ID=""ASNC"">" & 0 & "</ATRIBUTO>"
            End If
        Else
            strTrax = strTrax & "<ATRIBUTO ID=""ASNC"">" & 1 & "</ATRIBUTO>"
        End If


        'Pagos
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']") Is Nothing Then
            ' PGTO copies the caller's text and defaults to 0.
            strTrax = strTrax & "<ATRIBUTO ID=""PGTO"">" & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']").InnerText & "</ATRIBUTO>"
        Else
            strTrax = strTrax & "<ATRIBUTO ID=""PGTO"">" & 0 & "</ATRIBUTO>"
        End If

        'sacuota
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SCUOTA']") Is Nothing Then
            ' SCUOTA defaults to -1 rather than the 0 used for PGTO.
            strTrax = strTrax & "<ATRIBUTO ID=""SCUOTA"">" & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SCUOTA']").InnerText & "</ATRIBUTO>"
        Else
            strTrax = strTrax & "<ATRIBUTO ID=""SCUOTA"">" & -1 & "</ATRIBUTO>"
        End If

        'Amortizacion Programada
        If Not xParametros.DocumentElement.SelectSingleNode("Cuotas") Is Nothing Then
            ' The Cuotas element is inserted whole as a direct child of ATRIBUTOS, not wrapped in
            ' an ATRIBUTO.
            strTrax = strTrax & xParametros.DocumentElement.SelectSingleNode("Cuotas").OuterXml
        End If

        Dim iAplica As Integer

        iAplica = 0
        ' iAplica is the 0/1 form of bAplicaSF and is used in both flag branches.
        If bAplicaSF Then iAplica = 1

        ' If the caller supplies flags, an ASFCUOTA FLAG carrying iAplica is put in front of
        ' sFlagsPago inside FLAGS; otherwise the policy defaults are used. For example, with
        ' bAplicaSF True and non-empty flags, FLAGS starts with a FLAG whose APLICA is 1, followed
        ' by the caller's text.
        If sFlagsPago <> "" Then
            Dim xFLagASF As String = "<FLAG  NOMBRE=""ASFCUOTA"" APLICA=""" & CStr(iAplica) & """ />"""
            strTrax = strTrax & "<ATRIBUTO ID=""FLAGS"">" & xFLagASF & sFlagsPago & "</ATRIBUTO>"
        Else
            'para guardar los flags de por defecto de la politica
            Dim sDefault As String

            ' getFlagsDefecto gets iAplica and isAbonoCapital; the other three arguments are fixed
            ' at Nothing, 0 and Nothing.
            sDefault = getFlagsDefecto(CInt(iAplica), isAbonoCapital, Nothing, 0, Nothing)

            strTrax = strTrax & "<ATRIBUTO ID=""FLAGS"">" & sDefault & "</ATRIBUTO>"
        End If

        strTrax = strTrax + "</ATRIBUTOS>"

        ' Parses the assembled text; this is where a malformed fragment from any argument or
        ' copied node fails.
        xmlAtributos.LoadXml(strTrax)

        Dim xRta As New XmlDocument

        ' The XmlDocument created above is replaced by the one ABCuotas.estadoCuenta returns.
        xRta = ClsMtds.estadoCuenta(xmlAtributos, oCmdEjecutar, lError, lIdiario)

        ' VLR is copied back from the request document, so if ABCuotas changed the amount inside
        ' xmlAtributos, the caller sees the new amount in xParametros.
        xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText = xmlAtributos.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText

        Trace.we7Trace.GetInstance.escribir(1, "pago ", "pago Salio")
        ' The caller gets the response serialized as a string, not the XmlDocument itself.
        Return xRta.OuterXml

    End Function

#End Region
#Region "transacciones de cartera"
    ''' <summary>
    ''' Builds the same request as estadoCuenta plus the receivables fields (PCXC, and ABC as an
    ''' override of isAbonoCapital), sends it to ABCuotas.pagarCXC, and returns the response XML as
    ''' a string.
    ''' </summary>
    Public Function pagoCXC(ByVal xParametros As XmlDocument, ByVal bAplicaSF As Boolean, ByVal isAbonoCapital As Boolean,
                            ByVal isPostPagoSaldo As Boolean,
                            ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String,
                            ByVal xDoc As String, ByVal isCuentaOrigen As String, ByVal isPostPago As Boolean,
                            ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long, ByVal lIdiario As Long,
                            Optional ByVal bPagoPuente As Boolean = False, Optional ByVal bPagoCAnteriores As Boolean = False, Optional ByVal sFlagsPago As String = "") As String

        ' The entry and exit trace text is identical to estadoCuenta's, so the trace does not show
        ' which of the two methods ran.
        Trace.we7Trace.GetInstance.escribir(1, "pago ", "pago Entro")

        ' The payment configuration is looked up again on every call; a malformed XMLConfPago
        ' string throws here.
        Dim xmlConfPago As XmlDocument

        If xmlConfPago Is Nothing Then
            Dim oKatios As New RenveRex.FRNKatios(IdKatios)
            Dim xCfg2 As New XmlDocument

            xCfg2 = oKatios.empresa_AsociadaConfiguracion(IdKatios)

            If Not xCfg2 Is Nothing Then
                If Not xCfg2.DocumentElement.SelectSingleNode("katios") Is Nothing Then
                    If Not xCfg2.DocumentElement.SelectSingleNode("katios").Attributes("XMLConfPago") Is Nothing Then
                        Dim xmlConfPagos As String = xCfg2.DocumentElement.SelectSingleNode("katios").Attributes("XMLConfPago").Value
                        xmlConfPago = New XmlDocument
                        xmlConfPago.LoadXml(xmlConfPagos)
                    End If
                End If
            End If
        End If

        'Se determina el metodo de pago a utilizar
        Dim sMetodoPago As String = ""
        If Not xmlConfPago Is Nothing Then
            If Not xmlConfPago.SelectSingleNode("PAGOS").Attributes("METODO") Is Nothing Then
                sMetodoPago = xmlConfPago.SelectSingleNode("PAGOS").Attributes("METODO").Value
            End If
        End If

        Dim ClsMtds As MetodPago
        ClsMtds = New ABCuotas(Me)

        Dim xmlAtributos As XmlDocument
        xmlAtributos = New XmlDocument

        Dim strTrax As String
        strTrax = "<ATRIBUTOS>"

        'Valor del pago
        strTrax = strTrax & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").OuterXml
        ' As in estadoCuenta, VLR and FPG must both exist in xParametros, or this line throws a
        ' NullReferenceException.
        strTrax = strTrax & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").OuterXml

        ' The active-user document number and type come from instance fields.
        strTrax = strTrax & "<ATRIBUTO ID=""" & "NDOCACT" & """>" & sNDUsuarioActivo _
                      & "</ATRIBUTO>"

        'TDOCUSUARIOACTIVO
        strTrax = strTrax & "<ATRIBUTO ID=""" & "TDOCACT" & """>" & sTDUsuarioActivo _
                & "</ATRIBUTO>"

        strTrax = strTrax & "<ATRIBUTO ID=""" & "IUEMP" & """>" & IUEmpresa & "</ATRIBUTO>"
        strTrax = strTrax & "<ATRIBUTO ID=""" & "TDOCIUEMP" & """>" & TDocIUEmpresa & "</ATRIBUTO>"
        strTrax = strTrax & "<ATRIBUTO ID=""" & "CORIGEN" & """>" & isCuentaOrigen & "</ATRIBUTO>"

        'Consecutivo del recibo
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then
            strTrax = strTrax & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").OuterXml
        Else
            strTrax = strTrax & "<ATRIBUTO ID=""REF""> </ATRIBUTO>"
        End If

        'Consecutivo del origen
        strTrax = strTrax & "<ATRIBUTO ID=""" & "CORIGEN" & """>" & isCuentaOrigen & "</ATRIBUTO>"
        'Identificador del storage parametro 453
        strTrax = strTrax & "<ATRIBUTO ID=""" & "URLSTOR" & """>" & Me.sUrlStorage & "</ATRIBUTO>"
        'pago manual
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']") Is Nothing Then
            ' MANUAL carries the caller's text unchanged and defaults to 0.
            strTrax = strTrax + "<ATRIBUTO ID=""MANUAL"">" + xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']").InnerText + "</ATRIBUTO>"
        Else
            strTrax = strTrax + "<ATRIBUTO ID=""MANUAL"">" + CStr(0) + "</ATRIBUTO>"
        End If

        'Post pago
        If isPostPago Then
            strTrax = strTrax & "<ATRIBUTO ID=""POSTPA"">" & 1 & "</ATRIBUTO>"
        Else
            strTrax = strTrax & "<ATRIBUTO ID=""POSTPA"">" & 0 & "</ATRIBUTO>"
        End If

        'Post fecha
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTFECHA']") Is Nothing Then
            ' POSTFECHA is left out when the caller does not send it.
            strTrax = strTrax & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTFECHA']").OuterXml
        End If

        'Tipo de documento
        strTrax = strTrax & "<ATRIBUTO ID=""XDOC"">" & xDoc & "</ATRIBUTO>"

        'AMR
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']") Is Nothing Then
            ' Same AMR rule as in estadoCuenta: absent gives 1, blank gives 0, otherwise the
            ' implicit Boolean value of the text.
            If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']").InnerText.Trim = "" Then
                If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']").InnerText Then
                    strTrax = strTrax & "<ATRIBUTO ID=""AMR"">" & 1 & "</ATRIBUTO>"
                Else
                    strTrax = strTrax & "<ATRIBUTO ID=""AMR"">" & 0 & "</ATRIBUTO>"
                End If
            Else
                strTrax = strTrax & "<ATRIBUTO ID=""AMR"">" & 0 & "</ATRIBUTO>"
            End If
        Else
            strTrax = strTrax & "<ATRIBUTO ID=""AMR"">" & 1 & "</ATRIBUTO>"
        End If

        'AMRS
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']") Is Nothing Then
            If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']").InnerText.Trim = "" Then
                If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']").InnerText Then
                    strTrax = strTrax & "<ATRIBUTO ID=""AMRS"">" & 1 & "</ATRIBUTO>"
                Else
                    strTrax = strTrax & "<ATRIBUTO ID=""AMRS"">" & 0 & "</ATRIBUTO>"
                End If
            Else
                strTrax = strTrax & "<ATRIBUTO ID=""AMRS"">" & 0 & "</ATRIBUTO>"
            End If
        Else
            strTrax = strTrax & "<ATRIBUTO ID=""AMRS"">" & 1 & "</ATRIBUTO>"
        End If

        'Asignacion Siguiente cuota
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ASNC']") Is Nothing Then
            If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ASNC']").InnerText.Trim = "" Then
                If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ASNC']").InnerText Then
                    strTrax = strTrax & "<ATRIBUTO ID=""ASNC"">" & 1 & "</ATRIBUTO>"
                Else
                    strTrax = strTrax & "<ATRIBUTO ID=""ASNC"">" & 0 & "</ATRIBUTO>"
                End If
            Else
                strTrax = strTrax & "<ATRIBUTO ID=""ASNC"">" & 0 & "</ATRIBUTO>"
            End If
        Else
            strTrax = strTrax & "<ATRIBUTO ID=""ASNC"">" & 1 & "</ATRIBUTO>"
        End If


        'Pagos
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']") Is Nothing Then
            strTrax = strTrax & "<ATRIBUTO ID=""PGTO"">" & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']").InnerText & "</ATRIBUTO>"
        Else
            strTrax = strTrax & "<ATRIBUTO ID=""PGTO"">" & 0 & "</ATRIBUTO>"
        End If

        'sacuota
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SCUOTA']") Is Nothing Then
            ' SCUOTA defaults to -1 when absent.
            strTrax = strTrax & "<ATRIBUTO ID=""SCUOTA"">" & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SCUOTA']").InnerText & "</ATRIBUTO>"
        Else
            strTrax = strTrax & "<ATRIBUTO ID=""SCUOTA"">" & -1 & "</ATRIBUTO>"
        End If

        'Amortizacion Programada
        If Not xParametros.DocumentElement.SelectSingleNode("Cuotas") Is Nothing Then
            strTrax = strTrax & xParametros.DocumentElement.SelectSingleNode("Cuotas").OuterXml
        End If

        Dim iAplica As Integer

        iAplica = 0
        ' iAplica is 1 when bAplicaSF is True and 0 otherwise.
        If bAplicaSF Then iAplica = 1

        'Referencia de cartera (para Rubro)
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then
            strTrax = strTrax & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").OuterXml
        Else
            strTrax = strTrax & "<ATRIBUTO ID=""REF""> </ATRIBUTO>"
        End If

        'Conversion a abono a capital
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ABC']") Is Nothing Then
            ' When ABC is present it overrides the isAbonoCapital argument; CBool accepts "True",
            ' "False" or numeric text. It only affects the default flags, because the branch with
            ' caller-supplied flags never reads it. For example, ABC "1" with empty sFlagsPago
            ' makes getFlagsDefecto receive True whatever the caller passed.
            isAbonoCapital = CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ABC']").InnerXml)
        End If


        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PCXC']") Is Nothing Then
            ' PCXC is copied whole, or replaced by a single-space placeholder, so the element is
            ' always present.
            strTrax = strTrax & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PCXC']").OuterXml
        Else
            strTrax = strTrax & "<ATRIBUTO ID=""PCXC""> </ATRIBUTO>"
        End If

        ' Flags are chosen the same way as in estadoCuenta: the caller's flags after an ASFCUOTA
        ' FLAG, or the policy defaults.
        If sFlagsPago <> "" Then
            Dim xFLagASF As String = "<FLAG  NOMBRE=""ASFCUOTA"" APLICA=""" & CStr(iAplica) & """ />"""
            strTrax = strTrax & "<ATRIBUTO ID=""FLAGS"">" & xFLagASF & sFlagsPago & "</ATRIBUTO>"
        Else
            'para guardar los flags de por defecto de la politica
            Dim sDefault As String

            sDefault = getFlagsDefecto(CInt(iAplica), isAbonoCapital, Nothing, 0, Nothing)

            strTrax = strTrax & "<ATRIBUTO ID=""FLAGS"">" & sDefault & "</ATRIBUTO>"
        End If


        strTrax = strTrax + "</ATRIBUTOS>"

        xmlAtributos.LoadXml(strTrax)

        Dim xRta As New XmlDocument

        ' pagarCXC gets the request document, the caller's SqlCommand, lError and lIdiario, and
        ' its result replaces the XmlDocument created above.
        xRta = ClsMtds.pagarCXC(xmlAtributos, oCmdEjecutar, lError, lIdiario)

        ' The possibly changed VLR goes back into the caller's xParametros.
        xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText = xmlAtributos.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText

        Trace.we7Trace.GetInstance.escribir(1, "pago ", "pago Salio")
        ' Returns the pagarCXC response serialized as a string.
        Return xRta.OuterXml

    End Function
#End Region

End Class
