' Holds the data of one PRESTAMOS record in private fields and exposes part of it through
' properties. Properties marked XmlAttribute become attributes of the PRESTAMOS root element under
' XmlSerializer. Only members marked DataMember make up the data-contract shape, so the two
' serializers do not emit the same set of members. Tax data is kept both as the Impuestos string
' and as the document returned by xImpuestos, which is reloaded from that string on every read. A
' FRNKatios instance is handed in through setFrnLorrinix and is read back only inside the class.
Imports PrisaDex
Imports ElraZo
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.Runtime.Serialization


<Serializable()>
<DataContract()>
<XmlRoot("PRESTAMOS")>
Partial Public Class PRSTSM

    ''' <summary>
    ''' None of these private fields carries DataMember or XmlAttribute. A field reaches either
    ''' serializer only through a property that is marked for it.
    ''' </summary>
    Private gsNDoc As String
    Private gsTDoc As String
    Private gsDescripcion As String
    Private gsIdTipoPrestamo As String
    Private gddFechaCreacion As DateTime
    Private gddFechaInicial As DateTime
    Private gsConceptos As String
    Private gsCondiciones As String
    Private gddFechaDesembolso As DateTime
    Private gsImpuestos As String
    Private gxAmortizacionInicial As XmlDocument
    Private giPlazo As Integer
    Private gsIdEstado As String
    Private gsEstadoPago As String
    Private glDiasVencidos As String
    Private gsSolidarios As String
    Private gdCtivo As Decimal
    Private gsEmpresa As String
    Private gsAsociado1 As String
    Private gsAsociado2 As String
    Private gsAsociado3 As String
    Private gsSubEstado As String
    Private gsPGCodigo As String
    Private gsPagaduria As String
    ''' <summary>
    ''' Declared Decimal despite its string-style prefix, so values assigned to it are numbers, not
    ''' text.
    ''' </summary>
    Private gsOFCodigo As Decimal
    Private gsKAsociada As String
    Private gsComercial As String
    Private gsIdPrestamo As String
    Private gsIdCuentaOrden As String
    Private gsNoPrestamo As String
    Private gsNombre As String
    Private goPSaldos As PrestamosSdos
    Private goDetalle As List(Of PrisaDex.DPrestamo)
    Private gsTDocFondeador As String
    Private gsNDocFondeador As String
    Private gsTDocPagaduria As String
    Private gsNDocPagaduria As String
    Private gsProducto As String
    Private gdCapitalInicial As Double
    Private gdCapitalSolicitado As Double
    Private gdInteres As Double
    Private gsSolicitud As String
    Private gsParametros As String
    Private giDiasIncorporacion As Integer
    Private gsMetodoIncorporacion As String
    Private gsIdLorrinix As String
    Private gsCodCtivoCompra As String
    Private gsCtivoCompra As String
    Private goPRSTMSCmd As SqlCommand
    ''' <summary>
    ''' This is the only public field. XmlSerializer writes public fields as child elements of
    ''' PRESTAMOS, while DataContractSerializer skips it because it has no DataMember.
    ''' </summary>
    Public sProyectoProyectoVentaActivo As String
    Private sTDUsuarioActivo As String
    Private sNDUsuarioActivo As String
    Private sUrlStorage As String
    Private iAprox As String
    Private gdValorCuotaCorriente As Double
    Private gdValorCuotaTotal As Double
    Private gxCuotas As String
    Private gxDias As String
    Private gxAdministrativos As String
    Private gsCrearCuenta As String
    Private gdIdProyectoVenta As String
    Private gsFFestivo As DateTime
    Private IdDiario As Long
    Private gdIMora As Double
    Private gxProductoI As XmlDocument
    Private glIdProductoRetoma As Long
    Private gdFUpago As DateTime
    Private gdiCuota As Double
    Private gdPIncorporacion As Decimal
    Private sPagoCuota As String
    Private sAPagoCuota As String
    Private sPagoDCuota As Decimal
    Private sAPagoDCuota As String
    Private sConceptosC As String
    Private xConfEmpresa As XmlDocument
    Private gxTrxCuotaT As XmlDocument
    Private oloParametros As PrisaDex.Parametros
    Private gFRNLorrinix As FRNKatios

    ''' <summary>
    ''' Stores the reference exactly as passed and replaces any earlier one. Passing Nothing makes
    ''' getFrnLorrinix return Nothing again.
    ''' </summary>
    Public Sub setFrnLorrinix(oFrnLorrinix As FRNKatios)
        gFRNLorrinix = oFrnLorrinix
    End Sub

    ''' <summary>
    ''' Private, so the instance passed to setFrnLorrinix is only readable inside this class; it
    ''' stays Nothing until setFrnLorrinix is called.
    ''' </summary>
    Private Function getFrnLorrinix() As FRNKatios
        Return gFRNLorrinix
    End Function

    ''' <summary>
    ''' Has no XmlAttribute or DataMember, so XmlSerializer writes it as a child element but it is
    ''' not part of the data contract. The same holds for Saldos, glIdDiario, loParametros, iCuota,
    ''' XProductoO and xImpuestos.
    ''' </summary>
    Public Property CambioCondiciones As Boolean
        Get
            Return bCambioCondiciones
        End Get
        Set(value As Boolean)
            bCambioCondiciones = value
        End Set
    End Property

    Public Property CambiaValorCuota As Boolean
        Get
            Return bCambiaValorCuota
        End Get
        Set(value As Boolean)
            bCambiaValorCuota = value
        End Set
    End Property

    ''' <summary>
    ''' Edad de mora is kept as a string, so any arithmetic on it needs a conversion first.
    ''' </summary>
    <XmlAttribute("EdadMora")>
    <DataMember()>
    Public Property EdadMora As String
        Get
            Return gsEdadMora
        End Get
        Set(ByVal value As String)
            gsEdadMora = value
        End Set
    End Property

    <XmlAttribute("SaldoInicial")>
    <DataMember()>
    Public Property SaldoInicial As Double
        Get
            Return gdSaldoInicial
        End Get
        Set(value As Double)
            gdSaldoInicial = value
        End Set
    End Property

    Public Property Saldos As Boolean
        Get
            Return bSaldos
        End Get
        Set(value As Boolean)
            bSaldos = value
        End Set
    End Property

    ''' <summary>
    ''' Serialized under the attribute name FDMetodologiaPagoFond rather than the property name.
    ''' Renaming the property keeps existing XML readable, but changing the attribute text does not.
    ''' </summary>
    <XmlAttribute("FDMetodologiaPagoFond")>
    <DataMember()>
    Public Property MetodologiaPagoFond As Int32
        Get
            Return giMetodologiaPagoFond
        End Get
        Set(value As Int32)
            giMetodologiaPagoFond = value
        End Set
    End Property

    ''' <summary>
    ''' Like MetodologiaPagoFond, it is written under an FD-prefixed attribute name, so the XML name
    ''' and the property name differ.
    ''' </summary>
    <XmlAttribute("FDCuentaRecaudoFond")>
    <DataMember()>
    Public Property CuentaRecaudoFond As String
        Get
            Return gsCuentaRecaudoFond
        End Get
        Set(value As String)
            gsCuentaRecaudoFond = value
        End Set
    End Property

    Private gsCuentaRecaudoFond As String
    <XmlAttribute("Pagaduria")>
    <DataMember()>
    Public Property Pagaduria As String
        Get
            Return gsPagaduria
        End Get
        Set(value As String)
            gsPagaduria = value
        End Set
    End Property

    <XmlAttribute("NDocEmpresa")>
    <DataMember()>
    Public Property NDocEmpresa As String
        Get
            Return gsNDocEmpresa
        End Get
        Set(value As String)
            gsNDocEmpresa = value
        End Set
    End Property

    Private gsNDocEmpresa As String

    <XmlAttribute("TDocEmpresa")>
    <DataMember()>
    Public Property TDocEmpresa As String
        Get
            Return gsTDocEmpresa
        End Get
        Set(value As String)
            gsTDocEmpresa = value
        End Set
    End Property

    Private gsTDocEmpresa As String
    ''' <summary>
    ''' Decimal keeps the disbursed balance exact under XML round-tripping, unlike the Double used
    ''' for SaldoInicial.
    ''' </summary>
    <XmlAttribute("SaldoDesembolsado")>
    <DataMember()>
    Public Property SaldoDesembolsado As Decimal
        Get
            Return dSaldoDesembolsado
        End Get
        Set(value As Decimal)
            dSaldoDesembolsado = value
        End Set
    End Property

    Private dSaldoDesembolsado As Decimal

    ''' <summary>
    ''' Written as TAmortizacion, so XML consumers must use that attribute name, not
    ''' TipoAmortizacion.
    ''' </summary>
    <DataMember()>
    <XmlAttribute("TAmortizacion")>
    Public Property TipoAmortizacion() As String
        Get
            Return gsTipoAmortizacion
        End Get
        Set(value As String)
            gsTipoAmortizacion = value
        End Set
    End Property

    Private gsTipoAmortizacion As String

    ''' <summary>
    ''' Exposes the IdDiario field under a different name. Reads and writes go straight to that
    ''' field.
    ''' </summary>
    Public Property glIdDiario() As Long
        Get
            Return IdDiario
        End Get
        Set(value As Long)
            IdDiario = value
        End Set
    End Property


    ''' <summary>
    ''' Returns and stores the same Parametros object reference, so changes made through the
    ''' returned object affect this instance.
    ''' </summary>
    Public Property loParametros As PrisaDex.Parametros
        Get
            Return oloParametros
        End Get
        Set(value As PrisaDex.Parametros)
            oloParametros = value
        End Set
    End Property

    Public Property iCuota() As Double
        Get
            Return gdiCuota
        End Get
        Set(value As Double)
            gdiCuota = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as Decimal, so a value such as 0.1 round-trips exactly through the XML attribute.
    ''' </summary>
    <XmlAttribute("PIncorporacion")>
    <DataMember()>
    Public Property PIncorporacion() As Decimal
        Get
            Return gdPIncorporacion
        End Get
        Set(value As Decimal)
            gdPIncorporacion = value
        End Set
    End Property
    ''' <summary>
    ''' As an XML attribute the DateTime is written in xs:dateTime text form. An unset value is
    ''' DateTime.MinValue, and it is still written out.
    ''' </summary>
    <XmlAttribute("FechaPagoReferencia")>
    <DataMember()>
    Public Property FechaPagoReferencia As DateTime
        Get
            Return dFechaPagoReferencia
        End Get
        Set(value As DateTime)
            dFechaPagoReferencia = value
        End Set
    End Property

    ''' <summary>
    ''' Hands out and accepts the gxProductoI document by reference, so edits to the returned
    ''' document change this instance's data.
    ''' </summary>
    Public Property XProductoO As XmlDocument
        Get
            Return gxProductoI
        End Get
        Set(value As XmlDocument)
            gxProductoI = value
        End Set
    End Property

    Public Property xImpuestos As XmlDocument
        Get
            ' When Impuestos holds text, each read replaces the document's content with a fresh
            ' parse of that string. Changes made through the document are lost on the next read
            ' unless they are also written back to Impuestos. A document must be assigned before
            ' reading while Impuestos is non-empty, because LoadXml is called on it. A Nothing
            ' string compares equal to "" in VB, so no load happens then.
            If gsImpuestos <> "" Then gxImpuestos.LoadXml(gsImpuestos)
            Return gxImpuestos
        End Get
        Set(value As XmlDocument)
            gxImpuestos = value
        End Set
    End Property

    ''' <summary>
    ''' This string is what gets serialized, and it is the value xImpuestos parses. Setting
    ''' xImpuestos alone does not change it.
    ''' </summary>
    <XmlAttribute("Impuestos")>
    <DataMember()>
    Public Property Impuestos As String
        Get
            Return gsImpuestos
        End Get
        Set(value As String)
            gsImpuestos = value
        End Set
    End Property

End Class
