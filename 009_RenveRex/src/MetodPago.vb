' Declares the contract that a payment method implements. Its properties expose a header id, an
' object of type PRSTSM, a trace switch and a payment amount. The payment operations, from
' pagarCXC through durante, take an XML parameters document and a SqlCommand, report an error code
' through a ByRef Long and return an XmlDocument, so the implementation runs its queries on the
' command the caller supplies. The validation and lookup functions from validarReglas onward
' return Boolean, String or XmlDocument and take no error code.
Imports System.Data.SqlClient

Public Interface MetodPago
    Property VIdEncabezado() As Integer
    Property oPrstm() As PRSTSM
    Property bTrace() As Boolean
    Property dValorPago() As Decimal

    Function pagarCXC(ByRef xParametros As System.Xml.XmlDocument, oCmdEjecutar As SqlCommand, ByRef lError As Long, lIdiario As Long) As System.Xml.XmlDocument

    Function pagar(ByRef xParametros As System.Xml.XmlDocument, oCmdEjecutar As SqlCommand, ByRef lError As Long, lIdiario As Long) As System.Xml.XmlDocument
    Function prePago(ByRef xParametros As System.Xml.XmlDocument, oCmdEjecutar As SqlCommand, ByRef lError As Long, lIdiario As Long) As System.Xml.XmlDocument
    Function estadoCuenta(ByRef xParametros As System.Xml.XmlDocument, oCmdEjecutar As SqlCommand, ByRef lError As Long, lIdiario As Long) As System.Xml.XmlDocument
    ''' <summary>
    ''' Unlike the other operations, it takes the payment document ByRef as a separate argument,
    ''' receives the parameters ByVal and has no lIdiario.
    ''' </summary>
    Function simular(ByRef xPago As System.Xml.XmlDocument, xParametros As System.Xml.XmlDocument, oCmdEjecutar As SqlCommand, ByRef lError As Long) As System.Xml.XmlDocument
    Function pre(ByRef xParametros As System.Xml.XmlDocument, oCmdEjecutar As SqlCommand, ByRef lError As Long, lIdiario As Long) As System.Xml.XmlDocument
    Function preEstadoCuenta(ByRef xParametros As System.Xml.XmlDocument, oCmdEjecutar As SqlCommand, ByRef lError As Long, lIdiario As Long) As System.Xml.XmlDocument
    ''' <summary>
    ''' Because dValorPago and xContabilidad are ByRef, the implementation can hand a changed amount
    ''' and accounting document back to the caller.
    ''' </summary>
    Function abonarCapital(xParametros As System.Xml.XmlDocument, ByRef dValorPago As Decimal, ByRef xContabilidad As System.Xml.XmlDocument, oCmdEjecutar As SqlCommand, ByRef lError As Long, lIdiario As Long) As System.Xml.XmlDocument
    ''' <summary>
    ''' The two trailing flags default to False when omitted, and bAplicaSF is explicitly ByVal, so
    ''' changes to it stay inside the implementation.
    ''' </summary>
    Function aumentarSaldoAFavor(xParametros As System.Xml.XmlDocument, ByRef dValorPago As Decimal, ByVal bAplicaSF As Boolean, dSaldoFavorIn As Decimal, ByRef xContabilidad As System.Xml.XmlDocument, oCmdEjecutar As SqlCommand, ByRef lError As Long, lIdiario As Long, Optional bSigCuota As Boolean = False, Optional bPagCAnteriores As Boolean = False) As System.Xml.XmlDocument
    ''' <summary>
    ''' bPagaCuotaCompleta is ByRef, so the caller reads back whatever value the implementation
    ''' leaves in it.
    ''' </summary>
    Function pagarC(ByRef xParametros As System.Xml.XmlDocument, sTipo As String, ByRef dValorPago As Decimal, ByRef bPagaCuotaCompleta As Boolean, oCmdEjecutar As SqlCommand, ByRef lError As Long, lIdiario As Long) As System.Xml.XmlDocument
    Function pagarCEstadoCuenta(ByRef xParametros As System.Xml.XmlDocument, oCmdEjecutar As SqlCommand, ByRef lError As Long, lIdiario As Long) As System.Xml.XmlDocument
    Function post(ByRef xParametros As System.Xml.XmlDocument, oCmdEjecutar As SqlCommand, ByRef lError As Long, lIdiario As Long) As System.Xml.XmlDocument
    Function durante(ByRef xParametros As System.Xml.XmlDocument, oCmdEjecutar As SqlCommand, ByRef lError As Long, lIdiario As Long) As System.Xml.XmlDocument

    Function validarReglas(xNode As System.Xml.XmlNode, bAplicaSFCuota As Boolean, isPostPago As Boolean, dValorPago As Decimal, sTipo As String, oCmdEjecutar As SqlCommand) As Boolean
    ''' <summary>
    ''' The node, the amount, the ADetalle object and oValorREL are ByRef, so changes made while
    ''' processing are visible to the caller afterwards.
    ''' </summary>
    Function barrerConceptos(bAplicaSF As Boolean, iCuotaPendiente As Integer, ByRef bPagaCuotaCompleta As Boolean, ByRef xNodeP As System.Xml.XmlNode, ByRef dValorPago As Decimal, oCmdEjecutar As SqlCommand, bFirst As Boolean, bAplicaExcedente As Boolean, xParametros As System.Xml.XmlDocument, lIdiario As Long, ByRef oDetAux As ADetalle, ByRef oValorREL As Decimal, sMetodologiaMora As String, bAplicaSFCuota As Boolean, sFlags As String) As System.Xml.XmlDocument
    ''' <summary>
    ''' validarPolitica, retomarValor and validarMomento accept the same three optional arguments,
    ''' which default to False, False and Nothing.
    ''' </summary>
    Function validarPolitica(sMomento As String, sPolitica As String, ByRef xParametros As System.Xml.XmlDocument, oCmdEjecutar As SqlCommand, Optional bSAF As Boolean = False, Optional bVEspecida As Boolean = False, Optional xNodeC As System.Xml.XmlNode = Nothing) As Boolean
    Function retomarValor(sNombre As String, ByRef xParametros As System.Xml.XmlDocument, oCmdEjecutar As SqlCommand, Optional bSAF As Boolean = False, Optional bVEspecida As Boolean = False, Optional xNodeC As System.Xml.XmlNode = Nothing) As String
    Function validarMomento(sMomento As String, ByRef xParametros As System.Xml.XmlDocument, oCmdEjecutar As SqlCommand, Optional bSAF As Boolean = False, Optional bVEspecida As Boolean = False, Optional xNodeC As System.Xml.XmlNode = Nothing) As Boolean
End Interface
