' Holds one request record that both XmlSerializer and DataContractSerializer can read and write,
' with most scalar values as XML attributes and the nested Credito, Causales, VerificacionT and
' Personas data as child elements. Apart from XMLSolidarios, every property only stores and
' returns its value; nothing is computed from other fields or validated. XMLSolidarios is the one
' two-way view: it parses the Solidarios string into an element on each read and writes an
' element's text back on assignment. The constructor creates a Credito up front, so a new
' instance, and one read from XML without a CREDITO element, has a non-Nothing Credito.
Imports System
Imports System.Collections.Generic
Imports System.Xml.Serialization
Imports System.Xml

<Serializable(), _
XmlRoot("SolicitudesxFondo")> _
<System.Runtime.Serialization.DataContract()> _
Public Class Solicitud
    Private gsIdLorrinix As String
    Private gsIdSolicitud As String
    Private gdFecha As Date
    Private gsEstado As String
    Private gsEstadoP As String
    Private gsEstadoA As String
    Private gsEstadoPA As String
    Private giDias As Integer
    Private gdValor As Double
    Private giPlazo As Integer
    Private gdValorInicial As Double
    Private giPlazoInicial As Integer
    Private gdTasaInicial As Double
    Private gdValorCuota As Double
    Private gdValorCuotaTotal As Double
    Private gdValoradmin As Double
    Private gdInteres As Double
    Private gsProducto As String
    Private gsAdicionales As String
    Private gxAdicionales As System.Xml.XmlDocument
    Private gdValorSeguro As Double
    Private gdValorAporte As Double
    Private gdSEGFactor As Double
    Private gsNDoc As String
    Private gsTDoc As String
    ''' <summary>
    ''' Raw XML text behind both Solidarios and XMLSolidarios; it is the only stored copy, so the
    ''' element view is rebuilt from it on every read.
    ''' </summary>
    Private gsSolidarios As String
    Private gxSolidarios As System.Xml.XmlDocument
    Private gsNDocFuncionario As String
    Private gsTDocFuncionario As String
    Private gsDescripcion As String

    Private goPersonas As System.Xml.XmlDocument

    Private gsNDocFuncionarioA As String
    Private gsTDocFuncionarioA As String
    Private gsObservacion As String
    Private gsKAsociada As String
    Private gsComercial As String
    Private gsPGCodigo As String
    Private gsOFCodigo As String

    Private goCausales As List(Of Causales)
    Private goVerificacionT As List(Of VerificacionT)
    Private goCausalesTemp As List(Of Causales)
    Private goVerificacionTTemp As List(Of VerificacionT)

    Private gsPrioridad As String
    Private gdPValorAdmin As Double
    Private gsTipoDesembolso As String
    Private gsCuentaDesembolso As String
    Private gsEstadoGeneral As String
    Private gsIdPrestamo As String
    Private gsEstadoPrestamo As String
    Private goCredito As Credito
    Private gsCargos As String
    ''' <summary>
    ''' Starts as a single space rather than Nothing, so an instance that never sets it still writes
    ''' parteSolicitud=" " to XML instead of leaving the attribute out.
    ''' </summary>
    Private gsParteSolicitud As String = " "
    Private gsIDTipoAmortizacion As String

    ''' <summary>
    ''' XmlSerializer calls this parameterless constructor before filling members, so Credito exists
    ''' before deserialization and stays as this empty object when the input has no CREDITO element.
    ''' The lists, by contrast, stay Nothing until assigned or read.
    ''' </summary>
    Public Sub New()
        goCredito = New Credito
    End Sub

    <XmlAttribute("IDTipoAmortizacion")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property IDTipoAmortizacion As String
        Get
            Return gsIDTipoAmortizacion
        End Get
        Set(value As String)
            gsIDTipoAmortizacion = value
        End Set
    End Property

    <XmlAttribute("parteSolicitud")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property ParteSolicitud As String
        Get
            Return gsParteSolicitud
        End Get
        Set(value As String)
            gsParteSolicitud = value
        End Set
    End Property

    ''' <summary>
    ''' The XML attribute is XCARGOS while the DataContract member keeps the property name Cargos,
    ''' so the two formats use different names; renaming either side breaks readers of that format.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("XCARGOS")> _
    Public Property Cargos As String
        Get
            Return gsCargos
        End Get
        Set(value As String)
            gsCargos = value
        End Set
    End Property

    <XmlAttribute("EstadoPrestamo")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property EstadoPrestamo As String
        Get
            Return gsEstadoPrestamo
        End Get
        Set(value As String)
            gsEstadoPrestamo = value
        End Set
    End Property

    <XmlAttribute("IdPrestamo")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property IdPrestamo As String
        Get
            Return gsIdPrestamo
        End Get
        Set(value As String)
            gsIdPrestamo = value
        End Set
    End Property

    ''' <summary>
    ''' Written as a CREDITO child element; setting it to Nothing drops the element from XML output.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlElement("CREDITO")> _
    Public Property Credito As Credito
        Get
            Return goCredito
        End Get
        Set(ByVal value As Credito)
            goCredito = value
        End Set
    End Property

    ''' <summary>
    ''' ValorInicial, PlazoInicial and TasaInicial sit beside Valor, Plazo and Interes with no link
    ''' between them; assigning one set never updates the other.
    ''' </summary>
    <XmlAttribute("ValorInicial")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property ValorInicial As Double
        Get
            Return gdValorInicial
        End Get
        Set(value As Double)
            gdValorInicial = value
        End Set
    End Property

    <XmlAttribute("PlazoInicial")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property PlazoInicial As Integer
        Get
            Return giPlazoInicial
        End Get
        Set(value As Integer)
            giPlazoInicial = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("TasaInicial")> _
    Public Property TasaInicial As Double
        Get
            Return gdTasaInicial
        End Get
        Set(value As Double)
            gdTasaInicial = value

        End Set
    End Property

    <XmlAttribute("EstadoGeneral")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property EstadoGeneral As String
        Get
            Return gsEstadoGeneral
        End Get
        Set(value As String)
            gsEstadoGeneral = value
        End Set
    End Property

    ''' <summary>
    ''' Both strings are stored independently; nothing here checks that a CuentaDesembolso is
    ''' present for a given TipoDesembolso.
    ''' </summary>
    <XmlAttribute("TipoDesembolso")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property TipoDesembolso As String
        Get
            Return gsTipoDesembolso
        End Get
        Set(value As String)
            gsTipoDesembolso = value
        End Set
    End Property

    <XmlAttribute("CuentaDesembolso")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property CuentaDesembolso As String
        Get
            Return gsCuentaDesembolso
        End Get
        Set(value As String)
            gsCuentaDesembolso = value
        End Set
    End Property

    ''' <summary>
    ''' PValorAdmin and Valoradmin are separate Double values; neither is derived from the other
    ''' here.
    ''' </summary>
    <XmlAttribute("PValorAdmin")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property PValorAdmin As Double
        Get
            Return gdPValorAdmin
        End Get
        Set(value As Double)
            gdPValorAdmin = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Prioridad")> _
    Public Property Prioridad As String
        Get
            Return gsPrioridad
        End Get
        Set(value As String)
            gsPrioridad = value
        End Set
    End Property

    ''' <summary>
    ''' PGCodigo and OFCodigo are kept as text, so leading zeros survive and no numeric check is
    ''' made.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("PGCodigo")> _
    Public Property PGCodigo As String
        Get
            Return gsPGCodigo
        End Get
        Set(value As String)
            gsPGCodigo = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("OFCodigo")> _
    Public Property OFCodigo As String
        Get
            Return gsOFCodigo
        End Get
        Set(value As String)
            gsOFCodigo = value
        End Set
    End Property

    ''' <summary>
    ''' XmlElement on a list adds no wrapper: each item becomes a Causales element directly under
    ''' the request element. CausalesTemp works the same way with CausalesTemp elements, so readers
    ''' tell the two lists apart only by element name.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlElement("Causales")> _
    Public Property Causales() As List(Of Causales)

        Get
            Return goCausales
        End Get
        Set(ByVal value As List(Of Causales))
            goCausales = value
        End Set
    End Property

    ''' <summary>
    ''' Serialized alongside Causales in both formats; nothing in this class moves items between the
    ''' two lists.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlElement("CausalesTemp")> _
    Public Property CausalesTemp() As List(Of Causales)
        Get
            Return goCausalesTemp
        End Get
        Set(ByVal value As List(Of Causales))
            goCausalesTemp = value
        End Set
    End Property

    <XmlAttribute("Observacion")>
    <System.Runtime.Serialization.DataMember()> _
    Public Property Observacion() As String
        Get
            Return gsObservacion
        End Get
        Set(ByVal value As String)
            gsObservacion = value
        End Set
    End Property

    ''' <summary>
    ''' Held as a whole XmlDocument rather than typed objects, so its content is not checked against
    ''' any shape here.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlElement("Personas")> _
    Public Property Personas() As System.Xml.XmlDocument

        Get
            Return goPersonas
        End Get
        Set(ByVal value As System.Xml.XmlDocument)
            goPersonas = value
        End Set
    End Property

    ''' <summary>
    ''' Each VerificacionT becomes an INFORMETELEFONICO element, the same name as VerificacionT's
    ''' own XmlRoot, so a report has the same layout whether it stands alone or sits inside a
    ''' request. VerificacionTTemp follows the same layout under INFORMETELEFONICOTemp elements.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlElement("INFORMETELEFONICO")> _
    Public Property VerificacionT As List(Of VerificacionT)
        Get
            Return goVerificacionT
        End Get
        Set(ByVal value As List(Of VerificacionT))
            goVerificacionT = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    <XmlElement("INFORMETELEFONICOTemp")> _
    Public Property VerificacionTTemp As List(Of VerificacionT)
        Get
            Return goVerificacionTTemp
        End Get
        Set(ByVal value As List(Of VerificacionT))
            goVerificacionTTemp = value
        End Set
    End Property

    <XmlAttribute("Descripcion")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property Descripcion() As String
        Get
            Return gsDescripcion
        End Get
        Set(ByVal value As String)
            gsDescripcion = value
        End Set
    End Property

    ''' <summary>
    ''' Two staff document pairs are kept, TDocFuncionario with NDocFuncionario and the A-suffixed
    ''' pair, as separate strings with no check that a type comes with its number.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("TDocFuncionarioA")> _
    Public Property TDocFuncionarioA() As String
        Get
            Return gsTDocFuncionarioA
        End Get
        Set(ByVal value As String)
            gsTDocFuncionarioA = value
        End Set
    End Property

    <XmlAttribute("NDocFuncionarioA")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property NDocFuncionarioA() As String
        Get
            Return gsNDocFuncionarioA
        End Get
        Set(ByVal value As String)
            gsNDocFuncionarioA = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("TDocFuncionario")> _
    Public Property TDocFuncionario() As String
        Get
            Return gsTDocFuncionario
        End Get
        Set(ByVal value As String)
            gsTDocFuncionario = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("NDocFuncionario")> _
    Public Property NDocFuncionario() As String
        Get
            Return gsNDocFuncionario
        End Get
        Set(ByVal value As String)
            gsNDocFuncionario = value
        End Set
    End Property

    <XmlAttribute("IdLorrinix")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property IdLorrinix() As String
        Get
            Return gsIdLorrinix
        End Get
        Set(ByVal value As String)
            gsIdLorrinix = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("IdSolicitud")> _
    Public Property IdSolicitud() As String
        Get
            Return gsIdSolicitud
        End Get
        Set(ByVal value As String)
            gsIdSolicitud = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer writes this as an xs:dateTime string; a Fecha never set holds Date's default
    ''' value and is still written, since value-type attributes are not omitted.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Fecha")> _
    Public Property Fecha() As Date
        Get
            Return gdFecha
        End Get
        Set(ByVal value As Date)
            gdFecha = value
        End Set
    End Property

    <XmlAttribute("EstadoPA")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property EstadoPA() As String
        Get
            Return gsEstadoPA
        End Get
        Set(ByVal value As String)
            gsEstadoPA = value
        End Set
    End Property

    <XmlAttribute("EstadoA")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property EstadoA() As String
        Get
            Return gsEstadoA
        End Get
        Set(ByVal value As String)
            gsEstadoA = value
        End Set
    End Property

    <XmlAttribute("EstadoP")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property EstadoP() As String
        Get
            Return gsEstadoP
        End Get
        Set(ByVal value As String)
            gsEstadoP = value
        End Set
    End Property

    ''' <summary>
    ''' Estado, EstadoP, EstadoA, EstadoPA, EstadoGeneral and EstadoPrestamo are independent
    ''' strings; the class keeps no rule tying one to another or limiting their values.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Estado")> _
    Public Property Estado() As String
        Get
            Return gsEstado
        End Get
        Set(ByVal value As String)
            gsEstado = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Dias")> _
    Public Property Dias() As Integer
        Get
            Return giDias
        End Get
        Set(ByVal value As Integer)
            giDias = value
        End Set
    End Property

    ''' <summary>
    ''' Numeric attributes such as Valor, Plazo and ValorCuota are always written, as 0 when never
    ''' set, whereas string attributes left Nothing are omitted, so a reader cannot tell an unset
    ''' number from a real zero.
    ''' </summary>
    <XmlAttribute("Valor")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property Valor() As Double
        Get
            Return gdValor
        End Get
        Set(ByVal value As Double)
            gdValor = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Plazo")> _
    Public Property Plazo() As Integer
        Get
            Return giPlazo
        End Get
        Set(ByVal value As Integer)
            giPlazo = value
        End Set
    End Property

    <XmlAttribute("ValorCuota")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property ValorCuota() As Double
        Get
            Return gdValorCuota
        End Get
        Set(ByVal value As Double)
            gdValorCuota = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, not summed from ValorCuota, ValorSeguro, ValorAporte or Valoradmin.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("ValorCuotaTotal")> _
    Public Property ValorCuotaTotal() As Double
        Get
            Return gdValorCuotaTotal
        End Get
        Set(ByVal value As Double)
            gdValorCuotaTotal = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Valoradmin")> _
    Public Property Valoradmin() As Double
        Get
            Return gdValoradmin
        End Get
        Set(ByVal value As Double)
            gdValoradmin = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Interes")> _
    Public Property Interes() As Double
        Get
            Return gdInteres
        End Get
        Set(ByVal value As Double)
            gdInteres = value
        End Set
    End Property

    <XmlAttribute("Producto")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property Producto() As String
        Get
            Return gsProducto
        End Get
        Set(ByVal value As String)
            gsProducto = value
        End Set
    End Property

    ''' <summary>
    ''' With no XmlAttribute, XmlSerializer writes this as an Adicionales child element, so any XML
    ''' text in it is escaped as character data rather than embedded as markup.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    Public Property Adicionales() As String
        Get
            Return gsAdicionales
        End Get
        Set(ByVal value As String)
            gsAdicionales = value
        End Set
    End Property

    <XmlAttribute("ValorAporte")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property ValorAporte() As Double
        Get
            Return gdValorAporte
        End Get
        Set(ByVal value As Double)
            gdValorAporte = value
        End Set
    End Property

    <XmlAttribute("ValorSeguro")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property ValorSeguro() As Double
        Get
            Return gdValorSeguro
        End Get
        Set(ByVal value As Double)
            gdValorSeguro = value
        End Set
    End Property

    ''' <summary>
    ''' Stored only; ValorSeguro is not computed from it here.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("SEGFactor")> _
    Public Property SEGFactor() As Double
        Get
            Return gdSEGFactor
        End Get
        Set(ByVal value As Double)
            gdSEGFactor = value
        End Set
    End Property

    ''' <summary>
    ''' Document numbers are strings, so leading zeros are kept as entered.
    ''' </summary>
    <XmlAttribute("NDoc")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property NDoc() As String
        Get
            Return gsNDoc
        End Get
        Set(ByVal value As String)
            gsNDoc = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("TDoc")> _
    Public Property TDoc() As String
        Get
            Return gsTDoc
        End Get
        Set(ByVal value As String)
            gsTDoc = value
        End Set
    End Property

    ''' <summary>
    ''' Both Solidarios and XMLSolidarios are serialized, so output carries the text twice: escaped
    ''' in this attribute and parsed under XMLSolidarios. When reading, XmlSerializer handles
    ''' attributes before child elements, and the data contract reads members in name order, so in
    ''' both cases the XMLSolidarios value is written into gsSolidarios last and wins.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Solidarios")> _
    Public Property Solidarios() As String
        Get
            Return gsSolidarios
        End Get
        Set(ByVal value As String)
            gsSolidarios = value
        End Set
    End Property

    ''' <summary>
    ''' Each read parses Solidarios into a new XmlDocument, so edits made to the returned element
    ''' are lost unless it is assigned back. Example: Solidarios
    ''' "&lt;SOLIDARIOS&gt;&lt;S/&gt;&lt;/SOLIDARIOS&gt;" returns that SOLIDARIOS root element with
    ''' its one child.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlElement("XMLSolidarios")> _
    Public Property XMLSolidarios() As System.Xml.XmlElement
        Get
            Dim gxSolidarios As System.Xml.XmlDocument

            gxSolidarios = New XmlDocument
            ' Nothing or blank text yields an empty SOLIDARIOS element. Text that is not well-formed
            ' XML yields Nothing, so the element is left out and the text goes only in Solidarios.
            If String.IsNullOrWhiteSpace(gsSolidarios) Then
                gxSolidarios.LoadXml("<SOLIDARIOS/>")
            Else
                Try
                    gxSolidarios.LoadXml(gsSolidarios)
                Catch ex As XmlException
                    Return Nothing
                End Try
            End If

            Return gxSolidarios.DocumentElement
        End Get
        Set(ByVal value As System.Xml.XmlElement)
            ' Replaces Solidarios with the element's OuterXml, which includes the element's own
            ' tag, so a get followed by a set keeps the same root element.
            gsSolidarios = value.OuterXml
        End Set
    End Property

    <XmlAttribute("KAsociada")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property KAsociada() As String
        Get
            Return gsKAsociada
        End Get
        Set(ByVal value As String)
            gsKAsociada = value
        End Set
    End Property

    <XmlAttribute("Comercial")> _
    <System.Runtime.Serialization.DataMember()> _
    Public Property Comercial() As String
        Get
            Return gsComercial
        End Get
        Set(ByVal value As String)
            gsComercial = value
        End Set
    End Property


    ''' <summary>
    ''' Auto-implemented, with the same attribute plus data member pattern as the hand-written
    ''' properties around it.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("Segmento")> Public Property Segmento As String
    ' The request's disbursement instructions (giro); CRUDInstruccionGiroSolicitud stores them apart.
    <System.Runtime.Serialization.DataMember()> Public Property InstruccionGiro As New List(Of InstruccionGiroDetalleBD)
End Class
