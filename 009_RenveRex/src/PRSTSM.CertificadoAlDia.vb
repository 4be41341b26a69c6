' Builds the input for a loan certificate and returns the certificate that FRNLorrinix produces
' from it. The payment methodology comes from the xAPLPago attribute of xNodeT, defaulting to
' CUOTAMES; under CUOTAMES it can move the certificate date. The person's loans with a matching
' Ctivo, the optional final amounts and the caller's extra parameters are joined into one
' XMLVALORES/PARAMETROS string. That string goes to prestamo_getCertificado, and its reply is
' loaded as the returned document. Any exception is caught, and ocertificado is still returned.
Option Strict Off
Imports PrisaDex
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Web
Imports System.Data.SqlClient
Imports <xmlns:ns="VBFormatos.xsd">


Partial Public Class PRSTSM


#Region "Variables"

#End Region

#Region "Post 24may2017 cambiosbloquedeartículosaLORRINIX"
    Public Function getCertificadoaldia(ByVal dFecha As Date,
                                        ByVal xNodeT As XmlNode,
                                        ByVal oCmdEjecutar As SqlClient.SqlCommand,
                                        ByRef lError As Long,
                                        Optional dInteresFinal As Double = -1,
                                        Optional dSeguroFinal As Double = -1,
                                        Optional bAplicaPagoTotal As Boolean = False,
                                        Optional ByVal sMetodologiaPTotal As String = "",
                                        Optional ByVal sParametros As String = "",
                                        Optional ByVal dSaldoCapital As Double = -1) As Xml.XmlDocument

        Dim xNode As XmlNode
        Dim ocertificado As New Xml.XmlDocument
        Dim oPrstm As FRNLorrinix = New FRNLorrinix(Me.IdLorrinix)
        
        Dim xDocxPersona As Xml.XmlDocument
        Dim xDocPagos As XmlDocument = New XmlDocument()
        Dim sMetodologiaPagoTotal As String = "CUOTAMES"
        
        Dim oParametrosCert As XmlDocument

        xDocxPersona = New XmlDocument

        Try

            ' When sParametros is empty, oParametrosCert stays Nothing, and the FLAGS and PTOTAL
            ' copying further down is skipped.
            If sParametros <> "" Then
                oParametrosCert = New XmlDocument
                oParametrosCert.LoadXml(sParametros)
            End If
        


            ' The xAPLPago attribute holds XML text, so it is parsed into its own document.
            ' Without xNodeT, xDocPagos stays empty and the default methodology is kept.
            If xNodeT IsNot Nothing Then
                xDocPagos = New XmlDocument
                xDocPagos.LoadXml(xNodeT.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
            End If

            ' The default CUOTAMES stays unless a PAGOS root carries a METODOLOGIAPAGOTOTAL
            ' attribute.
            If xDocPagos.SelectSingleNode("PAGOS") IsNot Nothing _
            AndAlso xDocPagos.SelectSingleNode("PAGOS").Attributes("METODOLOGIAPAGOTOTAL") IsNot Nothing Then
                sMetodologiaPagoTotal = xDocPagos.SelectSingleNode("PAGOS").Attributes("METODOLOGIAPAGOTOTAL").Value
            End If

            Select Case sMetodologiaPagoTotal
                Case "CUOTAMES"

                    ' Under CUOTAMES, dates on days 1 to 5 move to day 5 of the same month. For
                    ' example, 2017/03/02 becomes 2017/03/05, while 2017/03/06 is unchanged.
                    If dFecha.Day >= 1 AndAlso dFecha.Day <= 5 Then
                        dFecha = CDate(dFecha.ToString("yyyy/MM/") & "05")
                    End If

            End Select

            xDocxPersona = oPrstm.get_PrestamoxPersona(Me.IdLorrinix, Me.NDoc)

            Dim sOuterXML As String

            sOuterXML = "<PRESTAMOS NDOC='" & Me.NDoc & "' >"

            ' Only the loans whose Ctivo attribute equals Me.Ctivo are copied whole into the
            ' PRESTAMOS wrapper.
            For Each xNode In xDocxPersona.SelectNodes("/RESPUESTA/Prstms[@Ctivo='" & Me.Ctivo & "']")
                sOuterXML &= xNode.OuterXml
            Next

            sOuterXML &= "</PRESTAMOS>"

            Dim sCadena As String
            sCadena = "<XMLVALORES>"

            sCadena &= "<PARAMETROS>"

            'Cambio en fecha de certificación para el certificado al dia.
            sCadena &= "<ATR ID='FechaPago'>" & dFecha.ToString("yyyy/MM/dd") & "</ATR>"
            ' Payment, issue and generation dates all take dFecha after the day-5 adjustment.
            sCadena &= "<ATR ID='FechaExpedicion'>" & dFecha.ToString("yyyy/MM/dd") & "</ATR>"
            sCadena &= "<ATR ID='FechaGeneracion'>" & dFecha.ToString("yyyy/MM/dd") & "</ATR>"

            sCadena &= "<ATR ID='Prestamos'><RESPUESTA>" & sOuterXML & "</RESPUESTA></ATR>"


            ' The value -1 marks an amount the caller did not pass, so its ATR element is left
            ' out. The Double is written with the current culture's number format.
            If dInteresFinal <> -1 Then
                sCadena &= "<ATR ID='IntFinales'><RESPUESTA>" & dInteresFinal & "</RESPUESTA></ATR>"
            End If

            If dSeguroFinal <> -1 Then
                sCadena &= "<ATR ID='SegFinales'><RESPUESTA>" & dSeguroFinal & "</RESPUESTA></ATR>"
            End If

            If dSaldoCapital <> -1 Then
                sCadena &= "<ATR ID='Capital'><RESPUESTA>" & dSaldoCapital & "</RESPUESTA></ATR>"
            End If

            ' CInt(True) is -1, so multiplying by -1 writes 1 for True and 0 for False.
            sCadena &= "<ATR ID='PGTO'>" & CInt(bAplicaPagoTotal) * -1 & "</ATR>"
            sCadena &= "<ATR ID='MPTO'>" & sMetodologiaPTotal & "</ATR>"

            If oParametrosCert IsNot Nothing Then
                ' Only the inner XML of the FLAGS attribute is wrapped in a new ATR. PTOTAL is
                ' copied with its own element.
                If oParametrosCert.SelectSingleNode("PARAMETROS/ATRIBUTO[@ID='FLAGS']") IsNot Nothing Then
                    sCadena &= "<ATR ID='FLAGS'>" & oParametrosCert.SelectSingleNode("PARAMETROS/ATRIBUTO[@ID='FLAGS']").InnerXml & "</ATR>"
                End If

                If oParametrosCert.SelectSingleNode("PARAMETROS/PTOTAL") IsNot Nothing Then
                    sCadena &= oParametrosCert.SelectSingleNode("PARAMETROS/PTOTAL").OuterXml
                End If
            End If

            sCadena &= "</PARAMETROS>"
            sCadena &= "</XMLVALORES>"

            Select Case sMetodologiaPagoTotal
                Case "CUOTAMES"
                    ' The reply string is parsed with LoadXml, so it must be well-formed XML. A
                    ' parse failure lands in the catch below.
                    ocertificado.LoadXml(oPrstm.prestamo_getCertificado(Me.sTDUsuarioActivo, Me.sNDUsuarioActivo, sCadena, oCmdEjecutar, lError))
                Case Else
                    ocertificado.LoadXml(oPrstm.prestamo_getCertificado(Me.sTDUsuarioActivo, Me.sNDUsuarioActivo, sCadena, oCmdEjecutar, lError))
            End Select

        Catch ex As Exception

        End Try

        Return ocertificado


    End Function


#End Region


End Class
