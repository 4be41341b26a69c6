Imports System.Data.SqlClient
Imports System.Xml

Partial Public Class FRNKatios

    ''' <summary>
    ''' The real amortization of loan sIdPrestamo as of dFecha (Date.MinValue: today), with arrears
    ''' and insurance, as get_OPrestamoAmortizacionR builds it.
    ''' </summary>
    Public Function getAmortizacionReal(ByVal sIdPrestamo As String, ByVal dFecha As Date) As XmlDocument
        Dim oPrestamo As PRSTSM = get_OPrestamo(sIdPrestamo, "1")
        If dFecha = Date.MinValue Then dFecha = Date.Today
        Dim sParametros As String = "<PARAMETROS><ATRIBUTO ID='FPG'>" & dFecha.ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='AMORTI'>1</ATRIBUTO>" &
            "<ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='FLAGS'>" & getFlagsDefecto(0, False, oPrestamo) & "</ATRIBUTO></PARAMETROS>"
        Return get_OPrestamoAmortizacionR(TDocUsuarioActual, gsUsuarioActual, "", oPrestamo.TraerPlanXML(False).OuterXml, sParametros, "")
    End Function

    ''' <summary>
    ''' procesarPagoTRXWeb inside the caller's transaction oCmdEjecutar, so that several payments are
    ''' committed or rolled back together by the caller; sIdDiarioPapa is the journal entry of the
    ''' first payment. Without a command it is the plain procesarPagoTRXWeb. A failed payment gives
    ''' error 10003 as there. The early-payment mark that procesarPagoTRXWeb writes after its own
    ''' commit is not written here: it would wait on the caller's open transaction.
    ''' </summary>
    Public Function procesarPagoTRXWeb(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal bAplicaSF As Boolean, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String, ByVal sIdDiarioPapa As String, ByVal oCmdEjecutar As SqlCommand) As XmlDocument
        If oCmdEjecutar Is Nothing Then
            Return procesarPagoTRXWeb(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sParametros, bAplicaSF, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, sIdDiarioPapa)
        End If
        Dim lnError As Long
        Dim lsError As String = ""
        Dim bRegAnt As Boolean = False
        Dim sIdDiario As String = ""
        Dim loDocRta As XmlDocument = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sParametros, oCmdEjecutar, lnError, bAplicaSF, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bRegAnt, False, False, False, False, sIdDiario, sIdDiarioPapa)
        If Not loDocRta.SelectSingleNode("/RESPUESTA/TECNICA") Is Nothing Then
            lsError = loDocRta.SelectSingleNode("/RESPUESTA/TECNICA").InnerText
        End If
        If lnError <> 0 Then Return Globales.GetInstance.ArmarRtaError("10003", CStr(lnError) + lsError)
        Return loDocRta
    End Function

End Class
