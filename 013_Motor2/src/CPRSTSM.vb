Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports PrisaDex
Imports WE7Fachada

''' <summary>
''' Holds one loan's header data. The idSession-plus-XML constructor fills it from a PRESTAMO
''' document, and TraerPlanXML writes it back out as a larger PRESTAMO document, adding person
''' lookups and a per-folder spreadsheet template. XmlRoot names the element PRESTAMOS for
''' XmlSerializer. That root is separate from the PRESTAMO root TraerPlanXML builds by hand.
''' </summary>
<DataContract()> _
<Serializable()> _
<XmlRoot("PRESTAMOS")> _
Public Class CPRSTSM
    ''' <summary>
    ''' Session parameters taken from the cache by the idSession constructors. The two-string
    ''' constructor leaves this Nothing. CompletarDatos reads osession.Carpeta for co-signer
    ''' lookups, which is why only a session constructor calls it.
    ''' </summary>
    Private osession As PrisaDex.Parametros
    ''' <summary>
    ''' Facade for every person and configuration lookup in this class. Each constructor builds it
    ''' with the folder and the active user, then calls Culture on it before any other member uses
    ''' it.
    ''' </summary>
    Private lofachadaWeb As FachadaWeb
    ''' <summary>
    ''' Cache that the idSession constructors use to turn the session id into the session object.
    ''' </summary>
    Private oCache As ABSCache = (New Cache()).getCache()
    ''' <summary>
    ''' Storage that TraerPlanXML uses to check for, and load, the spreadsheet template under the
    ''' Notas folder.
    ''' </summary>
    Private aoStorage As ElraZo.ABSStorage = (New RenveRex.Storage()).getStorage

    Dim gsNDoc As String
    Dim gsTDoc As String
    Dim gsDescripcion As String
    Dim gsIdTipoPrestamo As String
    Dim gddFechaCreacion As DateTime
    Dim gddFechaInicial As DateTime
    Dim gddFechaDesembolso As DateTime
    Dim giPlazo As Integer
    Dim gsIdEstado As String
    Dim gsEstadoPago As String
    Dim glDiasVencidos As Long
    ''' <summary>
    ''' Holds an XML string, not a plain value: a SOLIDARIOS root with one Row per co-signer.
    ''' CompletarDatos builds it and TraerPlanXML parses it again.
    ''' </summary>
    Dim gsSolidarios As String
    Dim gdCtivo As Decimal
    Dim gsEmpresa As String
    Dim gsAsociado1 As String
    Dim gsAsociado2 As String
    Dim gsAsociado3 As String
    Dim gsSubEstado As String
    Dim gsPGCodigo As String
    ''' <summary>
    ''' Despite the gs prefix this field is a Decimal, so text assigned to it goes through VB
    ''' numeric conversion.
    ''' </summary>
    Dim gsOFCodigo As Decimal
    Dim gsKAsociada As String
    ''' <summary>
    ''' When filled from the COMERCIAL node it has the shape TDoc-NDoc, for example 1-456.
    ''' TraerPlanXML looks it up only when it splits into exactly two non-empty parts.
    ''' </summary>
    Dim gsComercial As String
    Dim gsIdPrestamo As String
    Dim gsNoPrestamo As String
    Dim gsNombre As String
    ''' <summary>
    ''' CompletarDatos replaces this with a new CPrestamosSdos on every run, so balances from a
    ''' previous load never mix with new ones.
    ''' </summary>
    Dim goPSaldos As CPrestamosSdos
    Dim gsTDocFondeador As String
    Dim gsNDocFondeador As String
    Dim gsTDocPagaduria As String
    Dim gsNDocPagaduria As String
    Dim gsProducto As String
    Dim gdCapitalInicial As Double
    Dim gdCapitalSolicitado As Double
    Dim gdInteres As Double
    Dim gsSolicitud As String
    Dim gsParametros As String

    Dim gdValorCuotaTotal As Double
    Dim gdValorCuotaCorriente As Double

    Dim giDiasIncorporacion As Integer
    Dim gsMetodoIncorporacion As String
    ''' <summary>
    ''' Folder identifier. It is written out as Carpeta, passed to every facade lookup in
    ''' TraerPlanXML, and used as the subfolder in the template path.
    ''' </summary>
    Dim gsIdLorrinix As String
    Dim sTDUsuarioActivo As String
    Dim sNDUsuarioActivo As String
    Dim sUrlStorage As String
    Dim gsNombrePagaduria As String
    Dim iAprox As String
    Dim iCuota As Double
    ''' <summary>
    ''' Starts as an empty XmlDocument whose OuterXml is an empty string. TraerPlanXML tests for
    ''' exactly that case to write an empty ADICIONALESGRUPO placeholder.
    ''' </summary>
    Dim gxAdicionales As XmlDocument = New XmlDocument
    Dim gsXMLPrestamo As String


    Public Property PIncorporacion As Decimal
        Get
            Return gdPIncorporacion
        End Get
        Set(ByVal value As Decimal)
            gdPIncorporacion = value
        End Set
    End Property

    Public Property IdProductoRetoma As Long
        Get
            Return glIdProductoRetoma
        End Get
        Set(ByVal value As Long)
            glIdProductoRetoma = value
        End Set
    End Property
    Dim gdIdProyectoVenta As String

    ''' <summary>
    ''' Starts empty, and CompletarDatos appends one entry per child of ENCABEZADO/PRESTAMOSCARGOS.
    ''' The setter swaps the whole list object rather than copying entries into it.
    ''' </summary>
    Dim oPrestamosCargos As New List(Of PrisaDex.PrestamosCargos)
    Public Property PrestamosCargos() As List(Of PrisaDex.PrestamosCargos)
        Get
            Return oPrestamosCargos
        End Get
        Set(value As List(Of PrisaDex.PrestamosCargos))
            oPrestamosCargos = value
        End Set
    End Property
    Dim glIdProductoRetoma As Long
    Dim gdPIncorporacion As Decimal
    '/**************************************************************************************************
    '// Public Property IdProyectoVenta As String
    '// Descripción:Crea objetos PRESTAMOS.CPRSTSM
    '// Creación : (Sep./16/2008)
    '// Modificación : 
    '/**************************************************************************************************
    Public Property IdProyectoVenta As String
        Get
            Return gdIdProyectoVenta
        End Get
        Set(value As String)
            gdIdProyectoVenta = value
        End Set
    End Property
    ''' <summary>
    ''' Builds the object without a session. The folder and user are set directly, osession and
    ''' asIdSession stay Nothing, and no XML is loaded, so all properties keep their defaults until
    ''' a caller sets them.
    ''' </summary>
    Sub New(sIdkatios As String, sUsuarioActivo As String)
        gsIdLorrinix = sIdkatios
        sNDUsuarioActivo = sUsuarioActivo
        lofachadaWeb = New FachadaWeb(sIdkatios, sUsuarioActivo)
        lofachadaWeb.Culture()
    End Sub

    Private asIdSession As String
    ''' <summary>
    ''' Resolves the session from the cache and takes the facade folder and user from its Carpeta
    ''' and UsuarioActivo. On a new instance osession is always Nothing, so the block always runs.
    ''' The cached object must expose both members, or the late-bound access throws.
    ''' </summary>
    Public Sub New(ByVal idSession As String)
        asIdSession = idSession
        If osession Is Nothing Then
            osession = oCache.getObject(asIdSession)
            gsIdLorrinix = osession.Carpeta
            lofachadaWeb = New FachadaWeb(osession.Carpeta, osession.UsuarioActivo)
            lofachadaWeb.Culture()
        End If
    End Sub

    ''' <summary>
    ''' The session setup must finish before CompletarDatos runs, because loading co-signers calls
    ''' lofachadaWeb and reads osession.Carpeta.
    ''' </summary>
    Public Sub New(ByVal idSession As String, xmlDoc As XmlDocument)
        asIdSession = idSession
        If osession Is Nothing Then
            osession = oCache.getObject(asIdSession)
            gsIdLorrinix = osession.Carpeta
            lofachadaWeb = New FachadaWeb(osession.Carpeta, osession.UsuarioActivo)
            lofachadaWeb.Culture()
        End If
        CompletarDatos(xmlDoc)
    End Sub

    ''' <summary>
    ''' Copies optional ENCABEZADO children into the properties, and an absent node leaves its
    ''' property unchanged. Text reaches typed properties through VB implicit conversion under the
    ''' current culture, so empty or non-numeric text for a number or date throws
    ''' InvalidCastException and aborts the constructor. When two nodes feed the same property, the
    ''' later read wins.
    ''' </summary>
    Private Sub CompletarDatos(xmlDoc As XmlDocument)
        ' Records whether IdEstado arrived in the XML, so the ACTIVO default applied further down
        ' never overwrites an explicit state, even an empty one.
        Dim gbCambiarEstado As Boolean = False
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Producto") IsNot Nothing Then
            Producto = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Producto").InnerText
        End If
        ' The Nombre node feeds Descripcion, not the Nombre property. A Descripcion node read
        ' later replaces it when both are present.
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Nombre") IsNot Nothing Then
            Descripcion = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Nombre").InnerText
        End If
        ' Ctivo is Decimal: text 12 becomes 12. An empty Ctivo node throws, because no empty-text
        ' guard is applied here.
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Ctivo") IsNot Nothing Then
            Ctivo = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Ctivo").InnerText
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/IdPrestamo") IsNot Nothing Then
            IdPrestamo = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/IdPrestamo").InnerText
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/IdProyectoVenta") IsNot Nothing Then
            IdProyectoVenta = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/IdProyectoVenta").InnerText
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/IdEstado") IsNot Nothing Then
            IdEstado = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/IdEstado").InnerText
            gbCambiarEstado = True
        End If

        ' The Carpeta node is used only when there is no Empresa node. An Empresa node that is
        ' present but empty still wins and sets an empty string.
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Empresa") IsNot Nothing Then
            Empresa = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Empresa").InnerText
        ElseIf xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Carpeta") IsNot Nothing Then
            Empresa = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Carpeta").InnerText
        End If


        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Asociado1") IsNot Nothing Then
            Asociado1 = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Asociado1").InnerText
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Asociado2") IsNot Nothing Then
            Asociado2 = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Asociado2").InnerText
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Asociado3") IsNot Nothing Then
            Asociado3 = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Asociado3").InnerText
        End If


        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/TDocPagaduria") IsNot Nothing Then
            TDocPagaduria = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/TDocPagaduria").InnerText
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/NDocPagaduria") IsNot Nothing Then
            NDocPagaduria = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/NDocPagaduria").InnerText
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/TDocFondeador") IsNot Nothing Then
            TDocFondeador = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/TDocFondeador").InnerText
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Solicitud") IsNot Nothing Then
            Solicitud = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Solicitud").InnerText
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SubEstado") IsNot Nothing Then
            SubEstado = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SubEstado").InnerText
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/PGCodigo") IsNot Nothing Then
            PGCodigo = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/PGCodigo").InnerText
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/OFCodigo") IsNot Nothing Then
            OFCodigo = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/OFCodigo").InnerText
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Parametros") IsNot Nothing Then
            Parametros = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Parametros").InnerText
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/KAsociada") IsNot Nothing Then
            KAsociada = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/KAsociada").InnerText
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Comercial") IsNot Nothing Then
            Comercial = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Comercial").InnerText
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Parametros") IsNot Nothing Then
            Parametros = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Parametros").InnerText
        End If


        ' The three date nodes convert through VB's String-to-Date rules under the current
        ' culture. Text the culture cannot parse throws.
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FechaCreacion") IsNot Nothing Then
            FechaCreacion = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FechaCreacion").InnerText
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FechaInicial") IsNot Nothing Then
            FechaInicial = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FechaInicial").InnerText
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FechaDesembolso") IsNot Nothing Then
            FechaDesembolso = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FechaDesembolso").InnerText
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/CapitalSolicitado") IsNot Nothing Then
            CapitalSolicitado = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/CapitalSolicitado").InnerText
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/PGNombre") IsNot Nothing Then
            gsNombrePagaduria = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/PGNombre").InnerText
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Descripcion") IsNot Nothing Then
            Descripcion = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Descripcion").InnerText
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DEUDOR/TDoc") IsNot Nothing Then
            TDoc = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DEUDOR/TDoc").InnerText
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DEUDOR/NDoc") IsNot Nothing Then
            NDoc = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DEUDOR/NDoc").InnerText
        End If
        ' The Tipo node maps to IdTipoPrestamo. TraerPlanXML writes it back as Tipo and also
        ' switches on it.
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Tipo") IsNot Nothing Then
            IdTipoPrestamo = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Tipo").InnerText
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Plazo") IsNot Nothing Then
            Plazo = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Plazo").InnerText
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Intereses") IsNot Nothing Then
            Interes = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Intereses").InnerText
        End If
        ' The Fecha node replaces any FechaInicial read above. TraerPlanXML later writes the value
        ' both as FechaInicial and as a formatted Fecha.
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Fecha") IsNot Nothing Then
            FechaInicial = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Fecha").InnerText

        End If
        ' The Valor node becomes CapitalInicial. That value drives the ACTIVO default below and
        ' the Cuatro element in TraerPlanXML.
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Valor") IsNot Nothing Then
            CapitalInicial = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Valor").InnerText
        End If

        ' The whole ADICIONALESGRUPO element is copied through OuterXml, so the stored document's
        ' root is ADICIONALESGRUPO. TraerPlanXML then writes it out without wrapping it again.
        If xmlDoc.SelectSingleNode("/PRESTAMO/ADICIONALESGRUPO") IsNot Nothing Then
            gxAdicionales.LoadXml(xmlDoc.SelectSingleNode("/PRESTAMO/ADICIONALESGRUPO").OuterXml)
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/estadopago") IsNot Nothing Then
            EstadoPago = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/estadopago").InnerText
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DiasVencidos") IsNot Nothing Then
            DiasVencidos = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DiasVencidos").InnerText
        End If

        ' For example, Valor 5000000 with no IdEstado node sets gsIdEstado to ACTIVO. With Valor
        ' 0, or an IdEstado node present, the state is left as read. This must stay after the
        ' Valor read.
        If CapitalInicial > 0 And gbCambiarEstado = False Then
            gsIdEstado = "ACTIVO"
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/OFCodigo") IsNot Nothing Then
            OFCodigo = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/OFCodigo").InnerText
        End If

        ' Created before any SALDOS node is read, so PRSTMSSALDOS is never Nothing after a load,
        ' even when the XML has no SALDOS element.
        goPSaldos = New CPrestamosSdos

        ' For the two quota values an empty node becomes 0 instead of throwing. A missing node
        ' leaves the Double field at its initial 0.
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaCorriente") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaCorriente").InnerText <> "" Then
                ValorCuotaCorriente = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaCorriente").InnerText
            Else
                ValorCuotaCorriente = 0
            End If
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaTotal") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaTotal").InnerText <> "" Then
                ValorCuotaTotal = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaTotal").InnerText
            Else
                ValorCuotaTotal = 0
            End If
        End If


        ' Each SALDOS node follows one rule: non-empty text goes through CDec, and empty text
        ' gives 0. XPath is case-sensitive, so CPagadas here and Cpagadas below are different
        ' nodes. When both exist, the later Cpagadas value is the one kept.
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/CPagadas") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/CPagadas").InnerText <> "" Then
                goPSaldos.Cpagadas = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/CPagadas").InnerText)
            Else
                goPSaldos.Cpagadas = 0
            End If
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCActual") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCActual").InnerText <> "" Then
                goPSaldos.SCActual = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCActual").InnerText)
            Else
                goPSaldos.SCActual = 0
            End If
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAA") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAA").InnerText <> "" Then
                goPSaldos.SCAA = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAA").InnerText)
            Else
                goPSaldos.SCAA = 0
            End If
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAS") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAS").InnerText <> "" Then
                goPSaldos.SCAS = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAS").InnerText)
            Else
                goPSaldos.SCAS = 0
            End If
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAI") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAI").InnerText <> "" Then
                goPSaldos.SCAI = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAI").InnerText)
            Else
                goPSaldos.SCAI = 0
            End If
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAK") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAK").InnerText <> "" Then
                goPSaldos.SCAK = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SCAK").InnerText)
            Else
                goPSaldos.SCAK = 0
            End If
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SaldoAFavor") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SaldoAFavor").InnerText <> "" Then
                goPSaldos.SaldoAFavor = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SaldoAFavor").InnerText)
            Else
                goPSaldos.SaldoAFavor = 0
            End If
        End If
        ' Unlike its neighbours, this node has no empty-text guard, and its text goes straight to
        ' the property's own conversion.
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/FechaUltimoPago") IsNot Nothing Then
            goPSaldos.FechaUltimoPago = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/FechaUltimoPago").InnerText
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SaldoCapital") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SaldoCapital").InnerText <> "" Then
                goPSaldos.SaldoCapital = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SaldoCapital").InnerText)
            Else
                goPSaldos.SaldoCapital = 0
            End If
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/Cvencidas") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/Cvencidas").InnerText <> "" Then
                goPSaldos.Cvencidas = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/Cvencidas").InnerText)
            Else
                goPSaldos.Cvencidas = 0
            End If
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/Cpagadas") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/Cpagadas").InnerText <> "" Then
                goPSaldos.Cpagadas = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/Cpagadas").InnerText)
            Else
                goPSaldos.Cpagadas = 0
            End If
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/Ccausadas") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/Ccausadas").InnerText <> "" Then
                goPSaldos.Ccausadas = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/Ccausadas").InnerText)
            Else
                goPSaldos.Ccausadas = 0
            End If
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/CapitalVencido") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/CapitalVencido").InnerText <> "" Then
                goPSaldos.CapitalVencido = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/CapitalVencido").InnerText)
            Else
                goPSaldos.CapitalVencido = 0
            End If
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/KPAGADO") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/KPAGADO").InnerText <> "" Then
                goPSaldos.KPAGADO = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/KPAGADO").InnerText)
            Else
                goPSaldos.KPAGADO = 0
            End If
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/IPAGADO") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/IPAGADO").InnerText <> "" Then
                goPSaldos.IPAGADO = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/IPAGADO").InnerText)
            Else
                goPSaldos.IPAGADO = 0
            End If
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SPAGADO") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SPAGADO").InnerText <> "" Then
                goPSaldos.SPAGADO = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SPAGADO").InnerText)
            Else
                goPSaldos.SPAGADO = 0
            End If
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/APAGADO") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/APAGADO").InnerText <> "" Then
                goPSaldos.APAGADO = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/APAGADO").InnerText)
            Else
                goPSaldos.APAGADO = 0
            End If
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/IMTOTAL") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/IMTOTAL").InnerText <> "" Then
                goPSaldos.IMTOTAL = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/IMTOTAL").InnerText)
            Else
                goPSaldos.IMTOTAL = 0
            End If
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/ISTOTAL") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/ISTOTAL").InnerText <> "" Then
                goPSaldos.ISTOTAL = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/ISTOTAL").InnerText)
            Else
                goPSaldos.ISTOTAL = 0
            End If
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SaldoTitulos") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SaldoTitulos").InnerText <> "" Then
                goPSaldos.SaldoTitulos = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SaldoTitulos").InnerText)
            Else
                goPSaldos.SaldoTitulos = 0
            End If
        End If
        ' The text is assigned without CDec, so conversion is left to the type of the CPagadasF
        ' property.
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/CPagadasF") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/CPagadasF").InnerText <> "" Then
                goPSaldos.CPagadasF = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/CPagadasF").InnerText
            Else
                goPSaldos.CPagadasF = 0
            End If
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SKFondeador") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SKFondeador").InnerText <> "" Then
                goPSaldos.SKFondeador = CDec(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/SALDOS/SKFondeador").InnerText)
            Else
                goPSaldos.SKFondeador = 0
            End If
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/OFCodigo") IsNot Nothing Then
            If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/OFCodigo").InnerText <> "" Then
                gsOFCodigo = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/OFCodigo").InnerText
            Else
                gsOFCodigo = 0
            End If
        End If


        ' Rebuilds the co-signer list in a fixed shape: TDoc becomes TipoDoc, NDoc fills both
        ' Documento and IdUsuario, and Nombre comes from a lookup. With no Row elements the result
        ' is still the empty pair SOLIDARIOS/SOLIDARIOS, which TraerPlanXML relies on to write its
        ' person sections.
        Dim sXMLData As String = "<SOLIDARIOS>"
        ' SelectNodes gives a list, and with no matching Row elements the loop body simply does
        ' not run.
        If xmlDoc.SelectNodes("/PRESTAMO/ENCABEZADO/SOLIDARIOS/Row") Is Nothing = False Then
            Dim oNodos As XmlNodeList = xmlDoc.SelectNodes("/PRESTAMO/ENCABEZADO/SOLIDARIOS/Row")
            For Each oNodo As XmlNode In oNodos
                sXMLData += "<Row>"
                If oNodo.SelectSingleNode("TDoc") Is Nothing = False Then
                    sXMLData += "<TipoDoc>" + oNodo.SelectSingleNode("TDoc").InnerText + "</TipoDoc>"
                End If
                Dim sNombre As String = String.Empty

                Try
                    If oNodo.SelectSingleNode("TDoc") Is Nothing = False AndAlso _
                        oNodo.SelectSingleNode("NDoc") Is Nothing = False Then

                        ' Type 1 uses the natural-person lookup and any other type uses the
                        ' legal-person lookup. The key joins the trimmed values, for example TDoc
                        ' 1 and NDoc 123 give 1-123. A lookup that throws is swallowed, leaving
                        ' Nombre empty while the row is still written.
                        If oNodo.SelectSingleNode("TDoc").InnerText.Equals("1") Then
                            sNombre = lofachadaWeb.empresa_getPersonaNGeneral((oNodo.SelectSingleNode("TDoc").InnerText.Trim + "-" + _
                                                                                   oNodo.SelectSingleNode("NDoc").InnerText.Trim),
                                                                             osession.Carpeta, True).Nombre
                        Else
                            sNombre = lofachadaWeb.empresa_getPersonaJGeneral((oNodo.SelectSingleNode("TDoc").InnerText.Trim + "-" + _
                                                                                  oNodo.SelectSingleNode("NDoc").InnerText.Trim),
                                                                            osession.Carpeta, False).Nombre
                        End If
                    End If
                Catch ex As Exception

                End Try

                ' Only the name is escaped. TipoDoc, Documento, Tipo, CiuDocumento and Edad go in
                ' raw, so an ampersand or angle bracket in them makes the parse in TraerPlanXML
                ' throw.
                sXMLData += "<Nombre>" + System.Security.SecurityElement.Escape(sNombre) + "</Nombre>"

                If oNodo.SelectSingleNode("NDoc") Is Nothing = False Then
                    sXMLData += "<Documento>" + oNodo.SelectSingleNode("NDoc").InnerText + "</Documento>"
                    sXMLData += "<IdUsuario>" + oNodo.SelectSingleNode("NDoc").InnerText + "</IdUsuario>"
                End If

                If oNodo.SelectSingleNode("Tipo") Is Nothing = False Then
                    sXMLData += "<Tipo>" + oNodo.SelectSingleNode("Tipo").InnerText + "</Tipo>"
                End If

                If oNodo.SelectSingleNode("CiuDocumento") Is Nothing = False Then
                    sXMLData += "<CiuDocumento>" + oNodo.SelectSingleNode("CiuDocumento").InnerText + "</CiuDocumento>"
                End If

                If oNodo.SelectSingleNode("Edad") Is Nothing = False Then
                    sXMLData += "<Edad>" + oNodo.SelectSingleNode("Edad").InnerText + "</Edad>"
                End If

                sXMLData += "</Row>"
            Next
        End If
        sXMLData += "</SOLIDARIOS>"
        gsSolidarios = sXMLData

        ' The funder type from FONDEADOR/EMPRESA replaces any TDocFondeador node read earlier.
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FONDEADOR/EMPRESA/TDoc") IsNot Nothing Then
            gsTDocFondeador = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FONDEADOR/EMPRESA/TDoc").InnerText
        End If

        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FONDEADOR/EMPRESA/NDoc") IsNot Nothing Then
            ' The += appends the node text to whatever gsNDocFondeador already holds. On a new
            ' object that is Nothing, so the result is just the text. This node is the only source
            ' CompletarDatos uses for the funder number.
            gsNDocFondeador += xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/FONDEADOR/EMPRESA/NDoc").InnerText
        End If

        ' Both COMERCIAL children must exist. They are joined as TDoc-NDoc, for example 1 and 456
        ' give 1-456, and the result replaces any Comercial node read above.
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/COMERCIAL/TDoc") IsNot Nothing AndAlso _
           xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/COMERCIAL/NDoc") IsNot Nothing Then
            gsComercial = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/COMERCIAL/TDoc").InnerText
            gsComercial += "-"
            gsComercial += xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/COMERCIAL/NDoc").InnerText
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DiasIncorporacion") IsNot Nothing Then
            DiasIncorporacion = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DiasIncorporacion").InnerText
        End If
        If xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/MetodoIncorporacion") IsNot Nothing Then
            ' Appends to the current MetodoIncorporacion value rather than replacing it. On a new
            ' object the result equals the node text.
            MetodoIncorporacion += xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/MetodoIncorporacion").InnerText
        End If

        'GUARDAR CARGOS DEFINO EN EL PRSTMO
        If xmlDoc.DocumentElement.SelectSingleNode("ENCABEZADO/PRESTAMOSCARGOS") IsNot Nothing Then
            For Each oNodo As XmlNode In xmlDoc.DocumentElement.SelectSingleNode("ENCABEZADO/PRESTAMOSCARGOS").ChildNodes

                Dim oPrestamoCargo As New PrisaDex.PrestamosCargos
                oPrestamoCargo.Nombre = oNodo.Attributes.GetNamedItem("NOMBRE").Value
                oPrestamoCargo.TipoCargo = oNodo.Attributes.GetNamedItem("TIPOCARGO").Value
                oPrestamoCargo.FinIncluido = oNodo.Attributes.GetNamedItem("FININCLUIDO").Value
                ' VALOR goes through CDbl under the current culture, so 1500.5 gives 1500.5 only
                ' where the dot is the decimal separator.
                oPrestamoCargo.Valor = CDbl(oNodo.Attributes.GetNamedItem("VALOR").Value)
                oPrestamosCargos.Add(oPrestamoCargo)
            Next

        End If
    End Sub


    '/**************************************************************************************************
    '// Public Property IdSession As String 
    '// Descripción:Crea objetos PRESTAMOS.CPRSTSM
    '// Creación : 
    '// Modificación : 
    '/**************************************************************************************************
    Public Property IdSession As String
        Get
            ' The setter changes only the stored id. The session object and facade built by the
            ' constructor stay as they were.
            Return asIdSession
        End Get
        Set(ByVal value As String)
            asIdSession = value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property Solicitud() As String
        Get
            Return gsSolicitud
        End Get
        Set(ByVal Value As String)
            gsSolicitud = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property Comercial() As String
        Get
            Return gsComercial
        End Get
        Set(ByVal Value As String)
            gsComercial = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>   
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/*************************************************************************************************** 
    Public Property KAsociada() As String
        Get
            Return gsKAsociada
        End Get
        Set(ByVal Value As String)
            gsKAsociada = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property OFCodigo() As Decimal
        Get
            ' Setting this from text converts through Decimal, so 12 becomes 12 and empty text
            ' throws.
            Return gsOFCodigo
        End Get
        Set(ByVal Value As Decimal)
            gsOFCodigo = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property PGCodigo() As String
        Get
            Return gsPGCodigo
        End Get
        Set(ByVal Value As String)
            gsPGCodigo = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property SubEstado() As String
        Get
            Return gsSubEstado
        End Get
        Set(ByVal Value As String)
            gsSubEstado = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property Asociado1() As String
        Get
            Return gsAsociado1
        End Get
        Set(ByVal Value As String)
            gsAsociado1 = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación :
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property Asociado2() As String
        Get
            Return gsAsociado2
        End Get
        Set(ByVal Value As String)
            gsAsociado2 = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property Asociado3() As String
        Get
            Return gsAsociado3
        End Get
        Set(ByVal Value As String)
            gsAsociado3 = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre :
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property Empresa() As String
        Get
            Return gsEmpresa
        End Get
        Set(ByVal Value As String)
            gsEmpresa = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property Ctivo() As Decimal
        Get
            Return gdCtivo
        End Get
        Set(ByVal Value As Decimal)
            gdCtivo = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property Solidarios() As String
        Get
            Return gsSolidarios
        End Get
        Set(ByVal Value As String)
            gsSolidarios = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property IdEstado() As String
        Get
            ' CompletarDatos may set this to ACTIVO on its own when CapitalInicial is positive and
            ' the XML carries no IdEstado.
            Return gsIdEstado
        End Get
        Set(ByVal Value As String)
            gsIdEstado = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property EstadoPago() As String
        Get
            Return gsEstadoPago
        End Get
        Set(ByVal Value As String)
            gsEstadoPago = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property DiasVencidos() As Long
        Get
            Return glDiasVencidos
        End Get
        Set(ByVal Value As Long)
            glDiasVencidos = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property Plazo() As Integer
        Get
            Return giPlazo
        End Get
        Set(ByVal Value As Integer)
            giPlazo = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property Descripcion() As String
        Get
            Return gsDescripcion
        End Get
        Set(ByVal Value As String)
            gsDescripcion = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property IdTipoPrestamo() As String
        Get
            Return gsIdTipoPrestamo
        End Get
        Set(ByVal Value As String)
            gsIdTipoPrestamo = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property NDoc() As String
        Get
            Return gsNDoc
        End Get
        Set(ByVal Value As String)
            gsNDoc = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property FechaCreacion() As DateTime
        Get
            Return gddFechaCreacion
        End Get
        Set(ByVal Value As DateTime)
            gddFechaCreacion = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property FechaInicial() As DateTime
        Get
            ' The default Date.MinValue means unset. TraerPlanXML then leaves out the FechaInicial
            ' element, though it still writes Fecha.
            Return gddFechaInicial
        End Get
        Set(ByVal Value As DateTime)
            gddFechaInicial = Value

        End Set
    End Property

    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property DiasIncorporacion() As Integer
        Get
            Return giDiasIncorporacion
        End Get
        Set(ByVal Value As Integer)
            giDiasIncorporacion = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property MetodoIncorporacion() As String
        Get
            Return gsMetodoIncorporacion
        End Get
        Set(ByVal Value As String)
            gsMetodoIncorporacion = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property FechaDesembolso() As DateTime
        Get
            Return gddFechaDesembolso
        End Get
        Set(ByVal Value As DateTime)
            gddFechaDesembolso = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property TDoc() As String
        Get
            Return gsTDoc
        End Get
        Set(ByVal Value As String)
            gsTDoc = Value
        End Set
    End Property

    '/**************************************************************************************************
    '// Public Property NombrePagaduria As String
    '// Descripción:Crea objetos PRESTAMOS.CPRSTSM
    '// Creación : (Nov./09/2010)
    '// Modificación : 
    '/**************************************************************************************************
    Public Property NombrePagaduria As String
        Get
            Return gsNombrePagaduria
        End Get
        Set(value As String)
            gsNombrePagaduria = value
        End Set
    End Property
    '(******************************************************************************************************************)
    '?METODO: Propiedad 
    '   DESCRIPCION: String 
    '(*******************************************************************************************************************)

    Public Property Parametros() As String
        Get
            Return gsParametros
        End Get
        Set(ByVal Value As String)
            gsParametros = Value
        End Set
    End Property

    '(******************************************************************************************************************)
    '?METODO: Propiedad de Interes
    '   DESCRIPCION: Metodo para manipulacion de la propiedad Interes
    '   PARAMETROS: 
    '       Interes=Double Propiedad Interes
    '       Value=Double Distribución de condiciones por producto 
    '(*******************************************************************************************************************)
    Public Property Interes() As Double
        Get
            Return gdInteres
        End Get
        Set(ByVal Value As Double)
            gdInteres = Value
        End Set
    End Property


    '(******************************************************************************************************************)
    '?METODO: Propiedad CapitalInicial
    '   DESCRIPCION: Metodo para manipulacion de la propiedad CapitalInicial
    '   PARAMETROS: 
    '       CapitalInicial=Double Propiedad CapitalInicial 
    '       Value=Double Capital inicial 
    '(*******************************************************************************************************************)
    Public Property CapitalInicial() As Double
        Get
            Return gdCapitalInicial
        End Get
        Set(ByVal Value As Double)
            gdCapitalInicial = Value
        End Set
    End Property

    '(******************************************************************************************************************)
    '?METODO: Propiedad 
    '   DESCRIPCION: String 
    '(*******************************************************************************************************************)

    Public Property ValorCuotaTotal() As Decimal
        Get

            ' The backing field is a Double. Values go Decimal to Double on set and come back
            ' through CDec on get, and a Double converted to Decimal keeps at most 15 significant
            ' digits.
            Return CDec(gdValorCuotaTotal)
        End Get
        Set(ByVal Value As Decimal)
            gdValorCuotaTotal = Value
        End Set
    End Property
    '(******************************************************************************************************************)
    '?METODO: Propiedad 
    '   DESCRIPCION: String 
    '(*******************************************************************************************************************)

    Public Property ValorCuotaCorriente() As Decimal
        Get

            Return CDec(gdValorCuotaCorriente)
        End Get
        Set(ByVal Value As Decimal)
            gdValorCuotaCorriente = Value
        End Set
    End Property

    '(******************************************************************************************************************)
    '?METODO: Propiedad CapitalSolicitado
    '   DESCRIPCION: Metodo para manipulacion de la propiedad CapitalSolicitado
    '   PARAMETROS: 
    '       CapitalSolicitado=Double Propiedad CapitalSolicitado
    '       Value=Double Capital solicitado 
    '(*******************************************************************************************************************)
    Public Property CapitalSolicitado() As Double
        Get
            Return gdCapitalSolicitado
        End Get
        Set(ByVal Value As Double)
            gdCapitalSolicitado = Value
        End Set
    End Property
    '/**************************************************************************************************
    '// Public Property Producto As String
    '// Descripción:Crea objetos PRESTAMOS.CPRSTSM
    '// Creación : (nov./22/2007)
    '// Modificación : 
    '/**************************************************************************************************
    Public Property Producto As String
        Get
            Return gsProducto
        End Get
        Set(value As String)
            gsProducto = value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre :
    '/* Creación :
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property NDocFondeador() As String
        Get
            Return gsNDocFondeador
        End Get
        Set(ByVal Value As String)
            gsNDocFondeador = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property TDocFondeador() As String
        Get
            Return gsTDocFondeador
        End Get
        Set(ByVal Value As String)
            gsTDocFondeador = Value
        End Set
    End Property


    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre :
    '/* Creación :
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property NDocPagaduria() As String
        Get
            Return gsNDocPagaduria
        End Get
        Set(ByVal Value As String)
            gsNDocPagaduria = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property TDocPagaduria() As String
        Get
            Return gsTDocPagaduria
        End Get
        Set(ByVal Value As String)
            gsTDocPagaduria = Value
        End Set
    End Property


    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property PRSTMSSALDOS() As CPrestamosSdos
        Get
            ' Same object as goPSaldos. TraerPlanXML reads balances through both this property and
            ' the field.
            Return goPSaldos
        End Get
        Set(ByVal Value As CPrestamosSdos)
            goPSaldos = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property IdPrestamo() As String
        Get
            Return gsIdPrestamo
        End Get
        Set(ByVal Value As String)
            gsIdPrestamo = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property NoPrestamo() As String
        Get
            Return gsNoPrestamo
        End Get
        Set(ByVal Value As String)
            gsNoPrestamo = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property Nombre() As String
        Get
            Return gsNombre
        End Get
        Set(ByVal Value As String)
            gsNombre = Value
        End Set
    End Property
    '***************************************************************************************************
    '/* <summary>
    '/* PROPIEDAD
    '/* </summary>
    '/* <remarks>Crea objetos PRESTAMOS.CPRSTSM
    '/* </remarks>
    '/* Nombre : 
    '/* Creación : 
    '/* Modificación : 
    '/* <returns></returns>
    '/***************************************************************************************************
    Public Property XMLPrestamo() As String

        Get
            Return gsXMLPrestamo
        End Get
        Set(ByVal Value As String)
            gsXMLPrestamo = Value
        End Set
    End Property


    '?METODO: Propiedad Adicionales
    '   DESCRIPCION: Metodo para manipulacion de la propiedad Adicionales del nodo adicionales en el xml de prestamos
    '   PARAMETROS:
    '       AdicionalesXML = XmlDocument ,Propiedad Adicionales  
    '       Value=String Adicionales
    '   MODIFICACION: (Jun./15/2010)

    Public Property Adicionales() As XmlDocument
        Get
            ' Returns the live document, not a copy, so a caller that edits it changes what
            ' TraerPlanXML later writes in ADICIONALESGRUPO.
            Return gxAdicionales
        End Get
        Set(ByVal Value As XmlDocument)
            gxAdicionales = Value
        End Set
    End Property


    '   DESCRIPCION: Transforma el objeto en xml
    '   MODIFICACION: (Jun./16/2010) Adicion de campo Nombre del Xml Adicionales Grupo principal

    Public Function TraerPlanXML() As XmlDocument
        ' Builds the full PRESTAMO document as one string, in order: an ENCABEZADO with stored
        ' fields, person blocks from the facade and balances, then sections taken from the
        ' folder's spreadsheet template. The string is parsed only at the end. Each call makes
        ' several facade lookups, and any text breaking the markup surfaces as an XmlException
        ' from that final parse.
        Dim sXMLFondeador As String
        Dim oPlanPagos As New XmlDocument
        Dim sXMLCopiaCuota As String = ""
        Dim sStringEntrada As String = ""
        Dim sStringSalida As New StringBuilder
        Dim iCtaAdicional As Integer = 0
        Dim sXMLAdicionales As String = ""
        Dim sXMLCuotas As String = ""

        ' The listed loan types leave sXMLCuotas empty. Any other type, including Nothing, gets a
        ' single-quota string.
        Select Case IdTipoPrestamo
            Case "PFIJA", "Cuota Fija", "CFIJA", "FIJA"

            Case "PAVAL", "PFIJASEG", "PCVTFIM", "CCVTFIM", "CVTFIM", "PCVTFIV", "CCVTFIV", "CVTFIV", "PCVTFIA", "CCVTFIA", "CVTFIA"

            Case Else
                sXMLCuotas = "<CUOTAS><Cuota Numero=""1"" Fecha=""2009/01/01"" Capital= ""0"" Interes= ""0"" Saldo= ""0"" P=""OK""/></CUOTAS>"
        End Select


        sStringSalida.Append("<PRESTAMO><ENCABEZADO>")
        sStringSalida.Append("<Site></Site>")
        ' Carpeta is written from the folder identifier set by the constructor, not from Empresa.
        sStringSalida.Append("<Carpeta>" & gsIdLorrinix & "</Carpeta>")
        sStringSalida.Append("<PIncorporacion>" & PIncorporacion & "</PIncorporacion>")
        ' FREP is the local time at build, so two calls on the same object produce different
        ' documents.
        sStringSalida.Append("<FREP>" & Format(Now, "yyyy/MM/dd HH:mmm:ss") & "</FREP>")
        sStringSalida.Append("<Producto>" & Producto & "</Producto>")
        sStringSalida.Append("<Ctivo>" & Ctivo & "</Ctivo>")
        sStringSalida.Append("<IdPrestamo>" & IdPrestamo & "</IdPrestamo>")
        sStringSalida.Append("<IdEstado>" & IdEstado & "</IdEstado>")
        sStringSalida.Append("<Empresa>" & gsEmpresa & "</Empresa>")
        sStringSalida.Append("<Nombre>" & Nombre & "</Nombre>")
        sStringSalida.Append("<Asociado1>" & Asociado1 & "</Asociado1>")
        sStringSalida.Append("<Asociado2>" & Asociado2 & "</Asociado2>")
        sStringSalida.Append("<Asociado3>" & Asociado3 & "</Asociado3>")
        sStringSalida.Append("<TDocPagaduria>" & TDocPagaduria & "</TDocPagaduria>")
        sStringSalida.Append("<NDocPagaduria>" & NDocPagaduria & "</NDocPagaduria>")
        sStringSalida.Append("<TDocFondeador>" & TDocFondeador & "</TDocFondeador>")
        ' The tag is spelled NDocForndedador, and readers of this document must match that exact
        ' name. CompletarDatos reads the funder number from FONDEADOR/EMPRESA/NDoc instead.
        sStringSalida.Append("<NDocForndedador>" & NDocFondeador & "</NDocForndedador>")
        sStringSalida.Append("<Solicitud>" & Solicitud & "</Solicitud>")
        sStringSalida.Append("<SubEstado>" & SubEstado & "</SubEstado>")
        sStringSalida.Append("<PGCodigo>" & PGCodigo & "</PGCodigo>")
        sStringSalida.Append("<OFCodigo>" & OFCodigo & "</OFCodigo>")
        sStringSalida.Append("<KAsociada>" & gsKAsociada & "</KAsociada>")
        sStringSalida.Append("<Comercial>" & Comercial & "</Comercial>")
        sStringSalida.Append("<IdProductoRetoma>" & IdProductoRetoma & "</IdProductoRetoma>")
        sStringSalida.Append("<Parametros>" & Parametros & "</Parametros>")
        ' Dates equal to Date.MinValue are treated as unset and left out. Other dates use VB's
        ' default Date-to-String conversion, which depends on the current culture.
        If Not FechaCreacion.Equals(Date.MinValue) Then
            sStringSalida.Append("<FechaCreacion>" & FechaCreacion & "</FechaCreacion>")
        End If
        If Not FechaInicial.Equals(Date.MinValue) Then
            sStringSalida.Append("<FechaInicial>" & FechaInicial & "</FechaInicial>")
        End If
        If Not FechaDesembolso.Equals(Date.MinValue) Then
            sStringSalida.Append("<FechaDesembolso>" & FechaDesembolso & "</FechaDesembolso>")
        End If
        sStringSalida.Append("<CapitalSolicitado>" & CapitalSolicitado & "</CapitalSolicitado>")
        sStringSalida.Append("<Descripcion>" & gsDescripcion & "</Descripcion>")
        sStringSalida.Append("<IdProyectoVenta>" & gdIdProyectoVenta & "</IdProyectoVenta>")

        Try
            ' There is no DEUDOR block when TDoc is Nothing. If anything after the opening tag
            ' throws, for example NDoc being Nothing, the catch appends the closing tag so the
            ' element stays balanced.
            If Not TDoc Is Nothing Then
                sStringSalida.Append("<DEUDOR>")
                If TDoc.Equals("1") Then
                    sStringSalida.Append(InnerDatosBasicosXML(lofachadaWeb.empresa_getPersonaNGeneral((TDoc.Trim + "-" + NDoc.Trim), gsIdLorrinix, True)))
                Else
                    sStringSalida.Append(InnerDatosBasicosXML(lofachadaWeb.empresa_getPersonaJGeneral((TDoc.Trim + "-" + NDoc.Trim), gsIdLorrinix, False)))
                End If

                sStringSalida.Append("</DEUDOR>")
            End If
        Catch ex As Exception
            sStringSalida.Append("</DEUDOR>")
        End Try


        sStringSalida.Append("<Tipo>" & IdTipoPrestamo & "</Tipo>")
        sStringSalida.Append("<Plazo>" & Plazo & "</Plazo>")

        ' The interest rate is rounded to four decimals as Decimal: 1.234567 becomes 1.2346.
        sStringSalida.Append("<Intereses>" & Math.Round(CDec(Interes), 4) & "</Intereses>")
        ' Unlike FechaInicial above, this formatted date is written even when the date is unset.
        sStringSalida.Append("<Fecha>" & Format(FechaInicial, "yyyy/MM/dd") & "</Fecha>")
        sStringSalida.Append("<Valor>" & CapitalInicial & "</Valor>")
        sStringSalida.Append("<SALDOS>")

        ' With no balances object SALDOS is written empty. After CompletarDatos this object always
        ' exists.
        If Not PRSTMSSALDOS Is Nothing Then
            sStringSalida.Append("<SCAA>" & PRSTMSSALDOS.SCAA & "</SCAA>")
            sStringSalida.Append("<SCAI>" & PRSTMSSALDOS.SCAI & "</SCAI>")
            sStringSalida.Append("<SCAK>" & PRSTMSSALDOS.SCAK & "</SCAK>")
            sStringSalida.Append("<SCAS>" & PRSTMSSALDOS.SCAS & "</SCAS>")

            sStringSalida.Append("<IMTOTAL>" & PRSTMSSALDOS.IMTOTAL & "</IMTOTAL>")

            sStringSalida.Append("<ISTOTAL>" & PRSTMSSALDOS.ISTOTAL & "</ISTOTAL>")

            sStringSalida.Append("<KPAGADO>" & PRSTMSSALDOS.KPAGADO & "</KPAGADO>")

            sStringSalida.Append("<IPAGADO>" & PRSTMSSALDOS.IPAGADO & "</IPAGADO>")

            sStringSalida.Append("<SPAGADO>" & PRSTMSSALDOS.SPAGADO & "</SPAGADO>")

            sStringSalida.Append("<APAGADO>" & PRSTMSSALDOS.APAGADO & "</APAGADO>")

            sStringSalida.Append("<SCActual>" & PRSTMSSALDOS.SCActual & "</SCActual>")


            ' goPSaldos and PRSTMSSALDOS are the same object, so this inner test matches the outer
            ' one. FechaUltimoPago is left out when it equals Date.MinValue.
            If Not goPSaldos Is Nothing Then
                sStringSalida.Append("<SaldoAFavor>" & goPSaldos.SaldoAFavor & "</SaldoAFavor>")
                If Not goPSaldos.FechaUltimoPago.Equals(Date.MinValue) Then sStringSalida.Append("<FechaUltimoPago>" & goPSaldos.FechaUltimoPago & "</FechaUltimoPago>")
                sStringSalida.Append("<SaldoCapital>" & goPSaldos.SaldoCapital & "</SaldoCapital>")
                sStringSalida.Append("<Cvencidas>" & goPSaldos.Cvencidas & "</Cvencidas>")
                sStringSalida.Append("<Cpagadas>" & goPSaldos.Cpagadas & "</Cpagadas>")
                sStringSalida.Append("<Ccausadas>" & goPSaldos.Ccausadas & "</Ccausadas>")
                ' This CActual inside SALDOS carries the SaldoCapital number.
                sStringSalida.Append("<CActual>" & PRSTMSSALDOS.SaldoCapital & "</CActual>")
            End If
        End If


        sStringSalida.Append("</SALDOS>")

        sStringSalida.Append("<TInt>")
        If Not PRSTMSSALDOS Is Nothing Then
            ' TInt holds InteresesCapital, or stays empty when there is no balances object.
            sStringSalida.Append(CStr(PRSTMSSALDOS.InteresesCapital))
        End If
        sStringSalida.Append("</TInt>")

        ' Cuatro is CapitalInicial times 0.004 as a Double: 1000000 gives 4000.
        sStringSalida.Append("<Cuatro>" & CapitalInicial * 0.004 & "</Cuatro>")
        ' This top-level CActual always contains the fixed text CapitalActual. The numeric value
        ' is the CActual inside SALDOS.
        sStringSalida.Append("<CActual>CapitalActual</CActual>")
        sStringSalida.Append("<DiasIncorporacion>" & DiasIncorporacion & "</DiasIncorporacion>")
        sStringSalida.Append("<MetodoIncorporacion>" & MetodoIncorporacion & "</MetodoIncorporacion>")

        sStringSalida.Append("<VCuotaCorriente>")
        sStringSalida.Append(CStr(ValorCuotaCorriente))
        sStringSalida.Append("</VCuotaCorriente>")

        sStringSalida.Append("<VCuotaTotal>")
        sStringSalida.Append(CStr(ValorCuotaTotal))
        sStringSalida.Append("</VCuotaTotal>")


        ' Uppercase TDOC and NDOC repeat the debtor's document as stored, whether or not the
        ' DEUDOR lookup succeeded.
        sStringSalida.Append("<TDOC>" & TDoc & "</TDOC>")
        sStringSalida.Append("<NDOC>" & NDoc & "</NDOC>")
        sStringSalida.Append("<OFCodigo>" & OFCodigo & "</OFCodigo>")


        sStringSalida.Append("<ORIGEN>")
        Dim oXMLConfig As New XmlDocument
        Dim sIUAEmpresa As String = ""
        ' The folder configuration is fetched on every call. oUACar is kept for the observation
        ' rows at the end. Without the lorrinix node, sIUAEmpresa stays empty and the lookup key
        ' becomes 3- alone.
        oXMLConfig = lofachadaWeb.empresa_Configuracion(gsIdLorrinix)
        Dim oUACar As XmlNode = oXMLConfig.SelectSingleNode("/RESPUESTA/lorrinix")
        If Not oUACar Is Nothing Then
            ' When the lorrinix node exists it must carry IUEmpresa. A missing attribute comes
            ' back as Nothing, .Value then throws, and nothing here catches it.
            sIUAEmpresa = oUACar.Attributes("IUEmpresa").Value
        End If

        sStringSalida.Append("<Empresa>")
        sStringSalida.Append(InnerDatosBasicosXML(lofachadaWeb.empresa_getPersonaJGeneral(("3-" + sIUAEmpresa.Trim), gsIdLorrinix, False)))
        sStringSalida.Append("</Empresa>")

        sStringSalida.Append("<Representante>")
        ' The representative lookup uses the fixed key 1-, with no document number.
        sStringSalida.Append(InnerDatosBasicosXML(lofachadaWeb.empresa_getPersonaNGeneral(("1-"), gsIdLorrinix, False)))
        sStringSalida.Append("</Representante>")
        sStringSalida.Append("</ORIGEN>")


        ' VB string comparison treats Nothing as an empty string, so an object never loaded from
        ' XML skips SOLIDARIOS, COMERCIAL and FONDEADOR entirely. After CompletarDatos the value
        ' is at least the empty SOLIDARIOS pair, so this block runs.
        If Solidarios <> "" Then
            ' oPlanPagos is used here only to parse the co-signer list. The final LoadXml replaces
            ' its content with the whole document.
            oPlanPagos.LoadXml(Solidarios)
            If Not oPlanPagos Is Nothing Then
                Dim oNodos As XmlNodeList = oPlanPagos.SelectNodes("/SOLIDARIOS/Row")
                sStringSalida.Append("<SOLIDARIOS>")
                For Each oNodo As XmlNode In oNodos
                    sStringSalida.Append("<Row>")

                    ' Each row's person data is fetched again from the facade using TipoDoc and
                    ' Documento. The stored Nombre and IdUsuario are not copied. There is no Try
                    ' here, so a failing lookup propagates out of TraerPlanXML.
                    If oNodo.SelectSingleNode("TipoDoc") IsNot Nothing AndAlso oNodo.SelectSingleNode("Documento") IsNot Nothing Then
                        If oNodo.SelectSingleNode("TipoDoc").InnerText.Equals("1") Then
                            sStringSalida.Append(InnerDatosBasicosXML(lofachadaWeb.empresa_getPersonaNGeneral((oNodo.SelectSingleNode("TipoDoc").InnerText.Trim + "-" + oNodo.SelectSingleNode("Documento").InnerText.Trim), gsIdLorrinix, True)))
                        Else
                            sStringSalida.Append(InnerDatosBasicosXML(lofachadaWeb.empresa_getPersonaJGeneral((oNodo.SelectSingleNode("TipoDoc").InnerText.Trim + "-" + oNodo.SelectSingleNode("Documento").InnerText.Trim), gsIdLorrinix, False)))
                        End If
                    End If

                    If oNodo.SelectSingleNode("Tipo") IsNot Nothing Then sStringSalida.Append("<Tipo>" & oNodo.SelectSingleNode("Tipo").InnerText & "</Tipo>")
                    If oNodo.SelectSingleNode("CiuDocumento") IsNot Nothing Then sStringSalida.Append("<CiuDocumento>" & oNodo.SelectSingleNode("CiuDocumento").InnerText & "</CiuDocumento>")
                    If oNodo.SelectSingleNode("Edad") IsNot Nothing Then sStringSalida.Append("<Edad>" & oNodo.SelectSingleNode("Edad").InnerText & "</Edad>")
                    sStringSalida.Append("</Row>")
                Next

                sStringSalida.Append("</SOLIDARIOS>")
            End If
            sStringSalida.Append("<COMERCIAL>")

            ' 1-456 passes and uses the natural-person lookup because its first part is 1. A value
            ' such as 1-2-3 or 1- is skipped, leaving COMERCIAL empty.
            If Comercial <> "" AndAlso Comercial.Split("-").Count = 2 AndAlso _
                Comercial.Split("-").GetValue(0) <> "" AndAlso Comercial.Split("-").GetValue(1) <> "" Then
                If Comercial.Split("-").GetValue(0).Equals("1") Then
                    sStringSalida.Append(InnerDatosBasicosXML(lofachadaWeb.empresa_getPersonaNGeneral(Comercial.Trim, gsIdLorrinix, False)))
                Else
                    sStringSalida.Append(InnerDatosBasicosXML(lofachadaWeb.empresa_getPersonaJGeneral(Comercial.Trim, gsIdLorrinix, False)))
                End If
            End If

            sStringSalida.Append("</COMERCIAL>")

            sStringSalida.Append("<FONDEADOR>")
            sStringSalida.Append("<EMPRESA>")
            Dim oTPNatural As New XmlDocument
            ' The natural-person branch appends directly and leaves sXMLFondeador unset. Only a
            ' legal-person funder keeps its fragment for the representative step below.
            If gsTDocFondeador <> "" And gsNDocFondeador <> "" Then
                If gsTDocFondeador.Equals("1") Then
                    sStringSalida.Append(InnerDatosBasicosXML(lofachadaWeb.empresa_getPersonaNGeneral((gsTDocFondeador.Trim + "-" + gsNDocFondeador.Trim), gsIdLorrinix, False)))
                Else
                    sXMLFondeador = InnerDatosBasicosXML(lofachadaWeb.empresa_getPersonaJGeneral((gsTDocFondeador.Trim + "-" + gsNDocFondeador.Trim), gsIdLorrinix, False))
                    sStringSalida.Append(sXMLFondeador)
                End If

            End If
            sStringSalida.Append("</EMPRESA>")


            ' An unset sXMLFondeador is Nothing, which VB equality treats as String.Empty, so
            ' natural-person funders skip this step. Wrapping the fragment in PNatural gives it a
            ' single root so LoadXml accepts it. A non-blank TDocRL also needs an NDocRL node.
            If Not sXMLFondeador = String.Empty Then
                oTPNatural.LoadXml("<PNatural>" & sXMLFondeador & "</PNatural>")
                If Not oTPNatural.DocumentElement.SelectSingleNode("TDocRL") Is Nothing AndAlso Not oTPNatural.DocumentElement.SelectSingleNode("TDocRL").InnerText.Trim() = String.Empty Then
                    sStringSalida.Append("<REPRESENTANTE>")

                    sStringSalida.Append(InnerDatosBasicosXML(lofachadaWeb.empresa_getPersonaNGeneral((oTPNatural.DocumentElement.SelectSingleNode("TDocRL").InnerText.Trim + "-" + oTPNatural.DocumentElement.SelectSingleNode("NDocRL").InnerText.Trim), gsIdLorrinix, True)))
                    sStringSalida.Append("</REPRESENTANTE>")
                End If


            End If
            sStringSalida.Append("</FONDEADOR>")

        End If

        ' Everything after this point is written as siblings of ENCABEZADO under PRESTAMO.
        sStringSalida.Append("</ENCABEZADO>")


        Dim sNombreArchivo As String = String.Empty
        Dim oDoc As New XmlDocument
        ' For folder ABC and description Plan, the path is Notas\ABC\Plan.Xml.
        Dim sRutaArchivo As String = "Notas\" & gsIdLorrinix & "\" & gsDescripcion & ".Xml"
        ' A description containing a slash or backslash, or with no matching file, falls back to
        ' the shared file Notas\ABC\.Xml. A Nothing description produces that same shared name
        ' directly.
        If (gsDescripcion IsNot Nothing AndAlso gsDescripcion.IndexOfAny(New Char() {"\"c, "/"c}) >= 0) OrElse _
            aoStorage.existe(sRutaArchivo, sNombreArchivo) = False Then
            sRutaArchivo = "Notas\" & gsIdLorrinix & "\.Xml"
        End If

        ' Without a template, only PRESENTACION with the configuration observations is written,
        ' and ADICIONALES, ADICIONALESGRUPO, CALCULOS and TITULOS are left out.
        If aoStorage.existe(sRutaArchivo, sNombreArchivo) = True Then
            oDoc = aoStorage.getXML(sRutaArchivo, sNombreArchivo)
            If oDoc Is Nothing = False Then

                ' The template is read as SpreadsheetML, and each section comes from the worksheet
                ' whose ss:Name matches.
                Dim mgr As XmlNamespaceManager = New XmlNamespaceManager(oDoc.NameTable)
                mgr.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")
                Dim ons As XmlNodeList = oDoc.SelectNodes("/ss:Workbook/ss:Worksheet[@ss:Name='Adicionales']/ss:Table/ss:Row", mgr)
                Dim onsValor As String
                Dim onsCampo As String
                Dim onsRow As XmlNode
                sStringSalida.Append("<ADICIONALES>")
                ' Rows whose first cell is CAMPO or empty open a new numbered group, and other
                ' rows become Descripcion and Valor pairs. For example, rows CAMPO, Edad 30, Sexo
                ' F, an empty row and Ciudad X give group 1 with two rows and group 2 with one.
                ' Values are placed in attributes unescaped.
                For Each onsRow In ons
                    onsCampo = ""
                    onsValor = ""
                    ' Indexing an XmlNodeList past its end returns Nothing. A cell with no inner
                    ' Data node throws NullReferenceException here, which the catch swallows,
                    ' leaving that value as the empty string.
                    Try
                        If Not onsRow.ChildNodes(0) Is Nothing Then onsCampo = onsRow.ChildNodes(0).ChildNodes(0).InnerText
                        If Not onsRow.ChildNodes(1) Is Nothing Then onsValor = onsRow.ChildNodes(1).ChildNodes(0).InnerText
                    Catch ex As Exception
                    End Try

                    If onsCampo = "CAMPO" Or onsCampo = "" Then
                        If iCtaAdicional > 0 Then sStringSalida.Append("</ADICIONAL>")
                        iCtaAdicional += 1
                        sStringSalida.Append("<ADICIONAL Indice=""" & iCtaAdicional & """>")
                    Else
                        sStringSalida.Append("<row Descripcion=""" & onsCampo & """ Valor=""" & onsValor & """ />")
                    End If
                Next
                ' Closes the last group only if at least one group was opened. Rows before the
                ' first header row stay outside any ADICIONAL.
                If ons.Count > 0 And iCtaAdicional > 0 Then sStringSalida.Append("</ADICIONAL>")
                sStringSalida.Append("</ADICIONALES>")

                Dim iIndiceP As Integer = 0

                ' An empty document writes a placeholder. A root already named ADICIONALESGRUPO,
                ' the shape CompletarDatos stores, is written as is. Any other root gets wrapped
                ' in ADICIONALESGRUPO.
                If Adicionales.OuterXml = "" Then
                    sStringSalida.Append("<ADICIONALESGRUPO><ADICIONALES/></ADICIONALESGRUPO>")
                Else
                    If Adicionales.DocumentElement.Name.ToUpper.Equals("ADICIONALESGRUPO") Then
                        sStringSalida.Append(Adicionales.OuterXml)
                    Else
                        sStringSalida.Append("<ADICIONALESGRUPO>" & Adicionales.OuterXml & "</ADICIONALESGRUPO>")
                    End If
                End If


                ' Each Calculos row becomes a Row element with attributes C1, C2 and so on,
                ' numbered by the cell's position among the row's children. ss:Index is not
                ' applied here, and a row that fails is dropped.
                ons = oDoc.SelectNodes("/ss:Workbook/ss:Worksheet[@ss:Name='Calculos']/ss:Table/ss:Row", mgr)
                If ons.Count > 0 Then
                    sStringSalida.Append("<CALCULOS>")
                    For Each onsRow In ons
                        Try
                            onsCampo = "<Row "

                            Dim iValor As Integer = 0
                            For iValor = 0 To onsRow.ChildNodes.Count - 1
                                If Not onsRow.ChildNodes(iValor).ChildNodes(0) Is Nothing Then
                                    onsCampo &= " C" + (iValor + 1).ToString + "=""" + onsRow.ChildNodes(iValor).ChildNodes(0).InnerText + """ "
                                Else
                                    onsCampo &= " C" + (iValor + 1).ToString + "=""""" + " "
                                End If
                            Next
                            onsCampo += " />"
                            sStringSalida.Append(onsCampo)
                        Catch ex As Exception
                        End Try

                    Next

                    sStringSalida.Append("</CALCULOS>")
                End If

                ons = oDoc.SelectNodes("/ss:Workbook/ss:Worksheet[@ss:Name='Titulos']/ss:Table/ss:Row", mgr)
                If ons.Count > 0 Then
                    Dim iMaxCeldas As Integer = 0
                    Dim iCont As Integer = 0
                    Dim iCelda As Integer = 0
                    sStringSalida.Append("<TITULOS>")
                    ' The column count comes from the first row's child nodes. Later rows are
                    ' padded up to that count but never trimmed.
                    iMaxCeldas = ons(0).ChildNodes.Count
                    For Each onsRow In ons
                        Try
                            onsCampo = "<Row "
                            iCont = 0
                            For iValor As Integer = 0 To onsRow.ChildNodes.Count - 1
                                ' ss:Index is the 1-based column where the cell sits. For cells A
                                ' and then B with Index 4: A becomes C1, the loop fills C2 and C3
                                ' with empty values, and B becomes C4.
                                If Not onsRow.ChildNodes(iValor).Attributes.GetNamedItem("ss:Index") Is Nothing Then
                                    Dim iFinInd As Integer = onsRow.ChildNodes(iValor).Attributes.GetNamedItem("ss:Index").Value - 2
                                    For iCelda = iCont To iFinInd
                                        onsCampo &= " C" + (iCont + 1).ToString + "=""""" + " "
                                        iCont += 1
                                    Next
                                    If Not onsRow.ChildNodes(iValor).ChildNodes(0) Is Nothing Then
                                        onsCampo &= " C" + (iCont + 1).ToString + "=""" & onsRow.ChildNodes(iValor).ChildNodes(0).InnerText & """ "
                                    Else
                                        onsCampo &= " C" + (iCont + 1).ToString + "=""""" + " "
                                    End If
                                Else
                                    If Not onsRow.ChildNodes(iValor).ChildNodes(0) Is Nothing Then
                                        onsCampo &= " C" + (iCont + 1).ToString + "=""" & onsRow.ChildNodes(iValor).ChildNodes(0).InnerText & """ "
                                    Else
                                        onsCampo &= " C" + (iCont + 1).ToString + "=""""" + " "
                                    End If
                                End If
                                iCont += 1
                            Next
                            ' Pads short rows with empty attributes: a row ending at C2 when the
                            ' first row has 5 cells gets C3, C4 and C5.
                            For iCelda = iCont To iMaxCeldas - 1
                                onsCampo &= " C" + (iCelda + 1).ToString + "=""""" + " "
                            Next
                            onsCampo += " />"
                            sStringSalida.Append(onsCampo)
                        Catch ex As Exception
                        End Try
                    Next
                    sStringSalida.Append("</TITULOS>")
                End If

                ' Same pair reading as Adicionales, but header and empty rows are simply skipped,
                ' so all rows sit directly under PRESENTACION.
                ons = oDoc.SelectNodes("/ss:Workbook/ss:Worksheet[@ss:Name='Presentacion']/ss:Table/ss:Row", mgr)
                sStringSalida.Append("<PRESENTACION>")
                For Each onsRow In ons
                    onsCampo = ""
                    onsValor = ""
                    Try
                        If Not onsRow.ChildNodes(0) Is Nothing Then onsCampo = onsRow.ChildNodes(0).ChildNodes(0).InnerText
                        If Not onsRow.ChildNodes(1) Is Nothing Then onsValor = onsRow.ChildNodes(1).ChildNodes(0).InnerText
                    Catch ex As Exception
                    End Try

                    If onsCampo = "CAMPO" Or onsCampo = "" Then
                    Else
                        sStringSalida.Append("<row Descripcion=""" & onsCampo & """ Valor=""" & onsValor & """ />")
                    End If
                Next

                ' Observ1 and Observ2 from the folder configuration are added, trimmed, as the
                ' PObservacion1 and PObservacion2 rows.
                If Not oUACar Is Nothing Then
                    If Not oUACar.Attributes("Observ1") Is Nothing Then sStringSalida.Append("<row Descripcion=""PObservacion1"" Valor=""" & Trim(oUACar.Attributes("Observ1").InnerText) & """ />")
                    If Not oUACar.Attributes("Observ2") Is Nothing Then sStringSalida.Append("<row Descripcion=""PObservacion2"" Valor=""" & Trim(oUACar.Attributes("Observ2").InnerText) & """ />")
                End If
                sStringSalida.Append("</PRESENTACION>")
            End If
        Else
            sStringSalida.Append("<PRESENTACION>")
            If Not oUACar Is Nothing Then
                If Not oUACar.Attributes("Observ1") Is Nothing Then sStringSalida.Append("<row Descripcion=""PObservacion1"" Valor=""" & Trim(oUACar.Attributes("Observ1").InnerText) & """ />")
                If Not oUACar.Attributes("Observ2") Is Nothing Then sStringSalida.Append("<row Descripcion=""PObservacion2"" Valor=""" & Trim(oUACar.Attributes("Observ2").InnerText) & """ />")
            End If
            sStringSalida.Append("</PRESENTACION>")
        End If

        sStringSalida.Append("</PRESTAMO>")


        sXMLCopiaCuota = sStringSalida.ToString
        ' The whole string is parsed only here, so unescaped values anywhere above show up as an
        ' XmlException thrown to the caller.
        oPlanPagos.LoadXml(sXMLCopiaCuota)

        Return oPlanPagos
    End Function

    '(******************************************************************************************************************)
    '  *METODO: InnerDatosBasicosXML
    '  *   DESCRIPCION: regreso los datos basicos de una persona bajo la forma de <Descripcion>Valor</Descripcion>
    '                 adicional para persona deudora, comercial,fondeador, pagaduria
    '  *   PARAMETROS:
    '       oPersona = Persona cuyos datos se devuelven
    '  *   CREACION: (Jun./17/2010)
    '(*******************************************************************************************************************)

    Public Function InnerDatosBasicosXML(oPersona As Persona) As String
        ' Returns only a fragment of sibling elements without a wrapper, and callers supply the
        ' enclosing tag. A Nothing person gives an empty string, so the enclosing element stays
        ' empty.
        Dim sStringSalida As String = ""
        If oPersona Is Nothing Then
            Return ""
        Else
            sStringSalida = ""
            sStringSalida = sStringSalida + "<TDoc>" + oPersona.TipoDoc + "</TDoc>"
            sStringSalida = sStringSalida + "<NDoc>" + oPersona.NoDoc + "</NDoc>"
            ' Only the name and address lines are escaped. Document, type, city and phone values
            ' go in raw.
            sStringSalida = sStringSalida + "<Nombre>" + System.Security.SecurityElement.Escape(oPersona.Nombre) + "</Nombre>"
            sStringSalida = sStringSalida + "<Documento>" + oPersona.NoDoc + "</Documento>"
            sStringSalida = sStringSalida + "<DocTipo>" + oPersona.TipoDoc + "</DocTipo>"
            sStringSalida = sStringSalida + "<DocCiudad>" + oPersona.DDocDane + "</DocCiudad>"
            Try
                ' Address elements come from the first address when at least one exists. Any
                ' exception while reading addresses, for example a Nothing list, is swallowed and
                ' the address elements are left out.
                If oPersona.Direcciones.Count > 0 Then
                    sStringSalida = sStringSalida + "<DIRLINEA1>" + System.Security.SecurityElement.Escape(oPersona.Direcciones(0).Linea1) + "</DIRLINEA1>"
                    sStringSalida = sStringSalida + "<DIRLINEA2>" + System.Security.SecurityElement.Escape(oPersona.Direcciones(0).Linea2) + "</DIRLINEA2>"
                    sStringSalida = sStringSalida + "<DIRCIUDAD>" + oPersona.Direcciones(0).CodCiudad + "</DIRCIUDAD>"
                ElseIf oPersona.Direcciones.Count > 1 Then
                    sStringSalida = sStringSalida + "<DIRLINEA1>" + System.Security.SecurityElement.Escape(oPersona.Direcciones(1).Linea1) + "</DIRLINEA1>"
                    sStringSalida = sStringSalida + "<DIRLINEA2>" + System.Security.SecurityElement.Escape(oPersona.Direcciones(1).Linea2) + "</DIRLINEA2>"
                    sStringSalida = sStringSalida + "<DIRCIUDAD>" + oPersona.Direcciones(1).CodCiudad + "</DIRCIUDAD>"
                End If
            Catch ex As Exception

            End Try

            ' CELULAR is written for every person, with the phone text inserted as is.
            sStringSalida = sStringSalida + "<CELULAR>" + oPersona.Celular + "</CELULAR>"

            Return sStringSalida
        End If
    End Function

End Class
