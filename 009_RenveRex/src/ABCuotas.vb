' Holds the state of a payment method that implements MetodPago: a trace flag, the payment amount,
' a PRSTSM object, a header id, and XML documents, totals and lookup dictionaries kept as fields.
' Both constructors switch tracing on, and only the second attaches a PRSTSM. The properties read
' and write their backing fields directly, with no validation.
Imports System.Xml

Partial Public Class ABCuotas
    Implements MetodPago
    Private bInteresesMoraIncompletos As Boolean = False
    Private gbTrace As Boolean
    Private gdValorPago As Decimal
    Private goPrstm As PRSTSM
    Private xDocConf As XmlDocument
    Private lsTipo As String = String.Empty
    Private lsMetodo As String = String.Empty
    Private xAmortizacionT As XmlDocument
    Private sEncabezado As String
    Private iCuotaS As Integer
    Private xUltimoNodo As XmlDocument
    Private idEncabezado As Long
    Private gsTipo As String
    Private bPrincipal As Boolean
    Private bPago As Boolean
    Private gsMomento As String
    ''' <summary>
    ''' Four arithmetic operator symbols stored as one comma-separated string.
    ''' </summary>
    Private sOperadores As String = "+,-,*,/"
    Private dCXCActualesK As Decimal = 0
    Private dCXCActualesOC As Decimal = 0
    ''' <summary>
    ''' Created together with the instance, so it is not Nothing right after construction.
    ''' </summary>
    Private dCXCActualesDetalle As New Dictionary(Of String, Decimal)
    Private dValorExcedente As Double = -1
    Private HMTipoCuota As New Dictionary(Of Integer, String)
    Private HMMetodoCuota As New Dictionary(Of Integer, String)
    Private dValorImpuestoParcial As Decimal = 0
    Private sMetodologiaMoraTemporal As String = ""
    ''' <summary>
    ''' Leaves oPrstm as Nothing, so a PRSTSM must be assigned through the property before anything
    ''' relies on it.
    ''' </summary>
    Public Sub New()
        gbTrace = True
    End Sub

    Public Sub New(ByRef oPrstm As PRSTSM)
        gbTrace = True
        ' Me. is needed because the parameter has the same name as the property; without it the
        ' parameter would be assigned to itself.
        Me.oPrstm = oPrstm
    End Sub
    Public Property bTrace() As Boolean Implements MetodPago.bTrace
        Get
            Return gbTrace
        End Get

        Set(ByVal value As Boolean)
            gbTrace = value
        End Set
    End Property


    Public Property VIdEncabezado() As Integer Implements MetodPago.VIdEncabezado
        Get
            ' CInt narrows the stored Long and throws OverflowException outside the Integer range,
            ' but values set here always fit because the setter takes an Integer.
            Return CInt(idEncabezado)
        End Get
        Set(ByVal value As Integer)
            idEncabezado = value
        End Set
    End Property


    Public Property oPrstm() As PRSTSM Implements MetodPago.oPrstm
        Get
            Return goPrstm
        End Get
        Set(ByVal value As PRSTSM)
            goPrstm = value
        End Set
    End Property


    Public Property dValorPago() As Decimal Implements MetodPago.dValorPago
        Get
            Return gdValorPago
        End Get
        Set(ByVal value As Decimal)
            ' No range check, so zero or negative amounts are stored unchanged.
            gdValorPago = value
        End Set
    End Property


End Class
