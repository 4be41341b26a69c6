' Holds one shared object of settings and working values, plus two serializable records, Asociados
' and AsociadosxFondo. Most members of Parametros are a private field with a pass-through
' property. Many of those fields hold raw XML text, and a matching ax* function parses that text
' into a new XmlDocument on each call, while Data1 to Data4 and DataUsuarios read the text into a
' DataSet. Because of that, the string property must be set before its parser is called, and edits
' made to a parsed document never flow back into the string. The only derived values are Procesos
' (built from UsuarioSistema), getIPCliente (a DNS lookup), PerdioSession (checks Carpeta) and the
' default indexer AtributoCuenta (reads the Cuentas XML).
Imports System.Xml
Imports System.IO
Imports System.Data
Imports System.Net
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

Public Class Parametros
    ''' <summary>
    ''' gsCarpeta is the single field that PerdioSession checks, so whether the object counts as
    ''' lost depends only on this value.
    ''' </summary>
    Private gsCarpeta As String
    Private gsIdUser As String
    Private gsURLBase As String
    Private gsURLStorage As String
    Private gsLocalStorage As String
    Private gsResolucion As String
    Private asPersonas As String
    Private gsAnoTrabajo As String
    Private gsServerPath As String
    Private gsNegCuentas As String
    Private gsEmpresa As String
    Private gsIPOrigen As String
    Private gsAplicacion As String
    ''' <summary>
    ''' gsLorrinixFin and gsLorrinixTec each back two public properties (LorrinixFin/KatiosFin and
    ''' LorrinixTec/KatiosTec), so writing through either name replaces the object seen through the
    ''' other.
    ''' </summary>
    Private gsLorrinixFin As LorrinixFin
    Private gsLorrinixTec As LorrinixTecnicos
    ''' <summary>
    ''' oUsuarioSistema is created with the instance, so the Procesos getter can read
    ''' UsuarioSistema.XMLPROCESOS right away. It can only hit Nothing if a caller assigns Nothing
    ''' through the UsuarioSistema setter.
    ''' </summary>
    Private oUsuarioSistema As New UsuarioSistema
    ''' <summary>
    ''' Starts False, so IncluirCtasCerradas reads False until a caller sets it.
    ''' </summary>
    Private abCuentasCerradas As Boolean = False
    Private adCtivo As Decimal
    Private adCtivoPrd As Decimal
    Private asCRCurso As String
    Private asPCurso As String
    Private asIdTrxPCuota As String
    Private asFLiqParcial As String
    Private asCtaERecibidos As String
    Private asCtaEPagados As String
    Private aiAproximacion As Integer
    Private asEProductosxFondo As String
    Private asETransacciones As String
    Private asETransaccionesxFondo As String
    ''' <summary>
    ''' asEExtractoMov is the storage for both ExtratoMov and EExtractoMov, and axExtractoMov parses
    ''' it, so all three always see the same text.
    ''' </summary>
    Private asEExtractoMov As String
    Private asEMovimientos As String
    Private asTransaccionMenu As String
    Private asIdTrxActual As String
    ''' <summary>
    ''' Raw XML behind Cuentas; both axCuentas and the default indexer AtributoCuenta parse this
    ''' field, so it must hold a well-formed document before either is used.
    ''' </summary>
    Private asListaCuentas As String
    Private asListaTRX As String
    Private asCtivosxFondo As String
    Private aspredefinidaLista As String
    Private asGrupos As String
    Private asPrestamos As String
    Private asPrestamoaPagar As String
    Private asIdCuentaActual As String
    Private aiPrestamoActual As Integer
    Private asCuotaActual As String
    Private asSuperUsuario As String
    Private alWResolucion As Integer
    ''' <summary>
    ''' Not created here: Fondeadores and DetallePuente return Nothing until a caller assigns a
    ''' list, so callers must create the list before adding items.
    ''' </summary>
    Private loFondeadores As List(Of Fondeador)
    ''' <summary>
    ''' Unlike the XML fields kept as strings, this one holds a live XmlDocument, so the same
    ''' instance is shared by reference with every caller of CapturasDinamicas.
    ''' </summary>
    Private empCapturasDinamicas As XmlDocument
    Private isTDocUsuarioActivo As String
    Private bguardaSolicitud As Boolean
    Private ostreamReader As String
    Private oProyecto As pProyecto
    Private sProcesos As String
    Private sXMLCarpetas As String
    Private sXMLPreguntas As String
    Private sXMLDocLocal As String
    Private sXMLConfigPagos As String
    Private sXMLBotonesCredito As String
    Private sXMLControlTiempo As String
    Private sXMLMascaraDir As String
    Private sModeloVenta As String
    Private bContratoXTercero As Boolean
    Private sUnidadTiempo As String
    Private bVAmortizacion As Boolean
    Private bDIVIDENA As Boolean
    Private bDIVDIRECCION As Boolean
    Private bAlertas As Boolean
    Private bObsLocal As Boolean
    Private sMenu As String
    Private gsLectorCodigo As String
    Private gsReplicaContratos As String
    Private gsReasignaUsuario As String
    Private gsBloqueaDBasicos As String
    Private goDetallePuente As List(Of DetallePuente)
    Private gsMemoPuente As String
    Private gsCuentasVenta As String
    Private gsCuentasNovedad As String
    Private gbBuscadorP As Boolean
    Private gdDecimales As Integer
    Private gsIconoTBLProyecto As Boolean
    ''' <summary>
    ''' ResolucionW and ResolucionH are Long and kept apart from alWResolucion (Integer, behind
    ''' WResolucion); setting one pair does not update the other.
    ''' </summary>
    Private gsResolucionW As Long
    Private gsResolucionH As Long
    Private gsbModPrestamo As String
    Private gsCodPais As String
    Private asEConexiones As String
    Private abCotizacion As Boolean = False
    Private abSyncForzada As Boolean = False
    ''' <summary>
    ''' Eight general string slots with no parsing or checks; the class gives them no fixed meaning,
    ''' so the meaning is set by whoever writes them.
    ''' </summary>
    Private asBufferGeneral1 As String
    Private asBufferGeneral2 As String
    Private asBufferGeneral3 As String
    Private asBufferGeneral4 As String
    Private asBufferGeneral5 As String
    Private asBufferGeneral6 As String
    Private asBufferGeneral7 As String
    Private asBufferGeneral8 As String
    Private asUsuarios As String
    Private asTercero As String
    Private asIdUsuarioCuentaActual As String
    Private asPerfilUsuario As String
    Private asPaginaHome As String
    Private asTipoUsuario As String
    Private asIUEmpresa As String
    Private asTDocIUEmpresa As String
    Private asIURepresentante As String
    Private asIUAdministrativo As String
    ''' <summary>
    ''' asData1 to asData4 start as empty strings, so Data1 to Data4 return Nothing until XML is
    ''' stored; asData5 and asData6 take Date.Now when the Parametros instance is built, not when
    ''' they are read.
    ''' </summary>
    Private asData1 As String = ""
    Private asData2 As String = ""
    Private asData3 As String = ""
    Private asData4 As String = ""
    Private asData5 As Date = Date.Now
    Private asData6 As Date = Date.Now
    Private asData7 As String = ""
    Private asData8 As String = ""
    ''' <summary>
    ''' No initializer, so asDataUsuarios is Nothing until sDataUsuarios is set, which matters for
    ''' DataUsuarios, the one DataSet reader without an empty-string branch.
    ''' </summary>
    Private asDataUsuarios As String
    Private asDataActivos As String = ""
    Private asDataPasivos As String = ""
    Private asDataGastos As String = ""

    ''' <summary>
    ''' The Procesos getter reads XMLPROCESOS through this property, so replacing the UsuarioSistema
    ''' object changes what Procesos returns on its next read.
    ''' </summary>
    Public Property UsuarioSistema As UsuarioSistema
        Get
            Return oUsuarioSistema
        End Get
        Set(ByVal value As UsuarioSistema)
            oUsuarioSistema = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the stored document itself, not a parse of a string, so changes made through one
    ''' reference are visible to every other holder of this object.
    ''' </summary>
    Public Property CapturasDinamicas As XmlDocument
        Get
            Return empCapturasDinamicas
        End Get
        Set(ByVal value As XmlDocument)
            empCapturasDinamicas = value
        End Set
    End Property

    Public Property TipoDocUsuarioActivo As String
        Get
            Return isTDocUsuarioActivo
        End Get
        Set(ByVal value As String)
            isTDocUsuarioActivo = value
        End Set
    End Property

    Public Property CodPais As String
        Get
            Return gsCodPais
        End Get
        Set(ByVal value As String)
            gsCodPais = value
        End Set
    End Property

    Public Property ResolucionW As Long
        Get
            Return gsResolucionW
        End Get
        Set(ByVal value As Long)
            gsResolucionW = value
        End Set
    End Property

    Public Property ResolucionH As Long
        Get
            Return gsResolucionH
        End Get
        Set(ByVal value As Long)
            gsResolucionH = value
        End Set
    End Property


    Public Property IconoTBLProyecto As Boolean
        Get
            Return gsIconoTBLProyecto
        End Get
        Set(ByVal value As Boolean)
            gsIconoTBLProyecto = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given; nothing in this class checks the range or applies the value to any
    ''' rounding.
    ''' </summary>
    Public Property Decimales As Integer
        Get
            Return gdDecimales
        End Get
        Set(ByVal value As Integer)
            gdDecimales = value
        End Set
    End Property

    Public Property BuscadorP As Boolean
        Get
            Return gbBuscadorP
        End Get
        Set(ByVal value As Boolean)
            gbBuscadorP = value
        End Set
    End Property

    ''' <summary>
    ''' Same field as KatiosFin; assigning here also changes what KatiosFin returns.
    ''' </summary>
    Public Property LorrinixFin As LorrinixFin
        Get
            Return gsLorrinixFin
        End Get
        Set(ByVal value As LorrinixFin)
            gsLorrinixFin = value
        End Set
    End Property

    ''' <summary>
    ''' Same field as KatiosTec; assigning here also changes what KatiosTec returns.
    ''' </summary>
    Public Property LorrinixTec As LorrinixTecnicos
        Get
            Return gsLorrinixTec
        End Get
        Set(ByVal value As LorrinixTecnicos)
            gsLorrinixTec = value
        End Set
    End Property

    Public Property CuentasVenta As String
        Get
            Return gsCuentasVenta
        End Get
        Set(ByVal value As String)
            gsCuentasVenta = value
        End Set
    End Property

    Public Property CuentasNovedad As String
        Set(ByVal value As String)
            gsCuentasNovedad = value
        End Set
        Get
            Return gsCuentasNovedad
        End Get
    End Property

    Public Property MemoPuente As String
        Get
            Return gsMemoPuente
        End Get
        Set(ByVal value As String)
            gsMemoPuente = value
        End Set
    End Property

    ''' <summary>
    ''' Getter and setter pass the list reference through, so items a caller adds or removes are
    ''' seen by every other reader of DetallePuente.
    ''' </summary>
    Public Property DetallePuente As List(Of DetallePuente)
        Get
            Return goDetallePuente
        End Get
        Set(ByVal value As List(Of DetallePuente))
            goDetallePuente = value
        End Set
    End Property

    Public Property UnidadTiempo As String
        Get
            Return sUnidadTiempo
        End Get
        Set(ByVal value As String)
            sUnidadTiempo = value
        End Set
    End Property
    Public Property BloqueaDBasicos As String
        Get
            Return gsBloqueaDBasicos
        End Get
        Set(ByVal value As String)
            gsBloqueaDBasicos = value
        End Set
    End Property
    Public Property ReasignaUsuario As String
        Get
            Return gsReasignaUsuario
        End Get
        Set(ByVal value As String)
            gsReasignaUsuario = value
        End Set
    End Property
    Public Property ReplicaContratos As String
        Get
            Return gsReplicaContratos
        End Get
        Set(ByVal value As String)
            gsReplicaContratos = value
        End Set
    End Property
    Public Property LectorCodigo As String
        Get
            Return gsLectorCodigo
        End Get
        Set(ByVal value As String)
            gsLectorCodigo = value
        End Set
    End Property
    Public Property Menu As String
        Get
            Return sMenu
        End Get
        Set(value As String)
            sMenu = value
        End Set
    End Property
    Public Property ContratoXTercero As Boolean
        Get
            Return bContratoXTercero
        End Get
        Set(value As Boolean)
            bContratoXTercero = value
        End Set
    End Property
    Public Property DIVDIRECCION As Boolean
        Get
            Return bDIVDIRECCION
        End Get
        Set(value As Boolean)
            bDIVDIRECCION = value
        End Set
    End Property
    Public Property ObsLocal As Boolean
        Get
            Return bObsLocal
        End Get
        Set(value As Boolean)
            bObsLocal = value
        End Set
    End Property
    Public Property DIVIDENA As Boolean
        Get
            Return bDIVIDENA
        End Get
        Set(value As Boolean)
            bDIVIDENA = value
        End Set
    End Property
    Public Property VAmortizacion As Boolean
        Get
            Return bVAmortizacion
        End Get
        Set(value As Boolean)
            bVAmortizacion = value
        End Set
    End Property

    Public Property Alertas As Boolean
        Get
            Return bAlertas
        End Get
        Set(value As Boolean)
            bAlertas = value
        End Set
    End Property

    Public Property ModeloVenta As String
        Get
            Return sModeloVenta
        End Get
        Set(value As String)
            sModeloVenta = value
        End Set
    End Property


    Public Property XMLCarpetas As String
        Get
            Return sXMLCarpetas
        End Get
        Set(value As String)
            sXMLCarpetas = value
        End Set
    End Property

    Public Property XMLBotonesCredito As String
        Get
            Return sXMLBotonesCredito
        End Get
        Set(value As String)
            sXMLBotonesCredito = value
        End Set
    End Property

    Public Property XMLConfigPagos As String
        Get
            Return sXMLConfigPagos
        End Get
        Set(value As String)
            sXMLConfigPagos = value
        End Set
    End Property

    Public Property XMLDocLocal As String
        Get
            Return sXMLDocLocal
        End Get
        Set(value As String)
            sXMLDocLocal = value
        End Set
    End Property

    Public Property XMLPreguntas As String
        Get
            Return sXMLPreguntas
        End Get
        Set(value As String)
            sXMLPreguntas = value
        End Set
    End Property
    Public Property XMLMascaraDir As String
        Get
            Return sXMLMascaraDir
        End Get
        Set(value As String)
            sXMLMascaraDir = value
        End Set
    End Property

    Public Property XMLControlTiempo As String
        Get
            Return sXMLControlTiempo
        End Get
        Set(value As String)
            sXMLControlTiempo = value
        End Set
    End Property

    ''' <summary>
    ''' Recomputed on every read by a DNS lookup of the host name of the machine running this code,
    ''' so it describes that machine and no remote peer. The result is formatted as "Nombre PC:
    ''' &lt;host&gt; / IP: &lt;address&gt;". A DNS failure raises a SocketException from the Dns
    ''' calls, with nothing here to catch it.
    ''' </summary>
    Public ReadOnly Property getIPCliente As String
        Get
            Dim myIp As String = String.Empty
            Dim myHostName As String = String.Empty

            Dim ips() As IPAddress

            myHostName = Dns.GetHostName()
            ips = Dns.GetHostAddresses(myHostName)

            ' Each pass overwrites myIp, so only the last address is kept. For example, addresses
            ' A, B and C give "IP: C".
            ' With no address the loop never runs and an empty string is returned.
            For i As Integer = 0 To ips.Length - 1
                myIp = "Nombre PC: " & myHostName & " / " & "IP: " & ips(i).ToString()
            Next i
            Return myIp
        End Get
    End Property

    ''' <summary>
    ''' The getter ignores sProcesos and rebuilds its value on each read from
    ''' UsuarioSistema.XMLPROCESOS. It returns a comma-joined list of the SubEstadoOri attribute of
    ''' every PROCESOS/PRO/ESTADO/SUBESTADO node, or an empty string when XMLPROCESOS is blank.
    ''' </summary>
    Public Property Procesos As String
        Get
            Dim cSubEstados As String = ""
            Dim oEstados As New XmlDocument
            ' VB string "=" treats Nothing and "" as equal, so both an unset and an empty
            ' XMLPROCESOS skip parsing and return "". Any other text must be well-formed XML, or
            ' LoadXml throws XmlException.
            If Not Me.UsuarioSistema.XMLPROCESOS = "" Then
                oEstados.LoadXml(Me.UsuarioSistema.XMLPROCESOS)
                Dim oSubEstado As XmlNode
                ' The path is relative to the document, so it only matches when the root element
                ' is PROCESOS; a different root gives no nodes and a result of "".
                For Each oSubEstado In oEstados.SelectNodes("PROCESOS/PRO/ESTADO/SUBESTADO")
                    ' Each matched SUBESTADO must carry a SubEstadoOri attribute: the attribute
                    ' indexer returns Nothing for a missing one, and reading .Value then throws.
                    ' Empty values are skipped rather than adding an empty entry.
                    If Not oSubEstado.Attributes("SubEstadoOri").Value = "" Then
                        cSubEstados = cSubEstados + oSubEstado.Attributes("SubEstadoOri").Value + ","
                    End If
                Next
                ' Each kept value is appended with a trailing comma, so the last one is stripped
                ' here. For example, values "A", "" and "B" build "A,B," and return "A,B". With no
                ' kept values the result stays "".
                cSubEstados = cSubEstados.TrimEnd(",")
            End If
            Return cSubEstados
        End Get
        Set(value As String)
            sProcesos = value
        End Set
    End Property

    Public Property DataProyecto As pProyecto
        Get
            Return oProyecto
        End Get
        Set(value As pProyecto)
            oProyecto = value
        End Set
    End Property

    Public Property streamReader As String
        Get
            Return ostreamReader
        End Get
        Set(value As String)
            ostreamReader = value
        End Set
    End Property
    Public Property guardaSolicitud As Boolean
        Get
            Return bguardaSolicitud
        End Get
        Set(value As Boolean)
            bguardaSolicitud = value
        End Set
    End Property

    ''' <summary>
    ''' Passes the list reference through; the list is Nothing until assigned, and changes made
    ''' through the returned list are shared.
    ''' </summary>
    Public Property Fondeadores As List(Of Fondeador)
        Get
            Return loFondeadores
        End Get
        Set(value As List(Of Fondeador))
            loFondeadores = value
        End Set
    End Property

    ''' <summary>
    ''' Integer setting separate from ResolucionW/ResolucionH; nothing in this class keeps them
    ''' consistent.
    ''' </summary>
    Public Property WResolucion As Integer
        Get
            Return alWResolucion
        End Get
        Set(value As Integer)
            alWResolucion = value
        End Set
    End Property

    Public Property IdTrxActual As String
        Get
            Return asIdTrxActual
        End Get
        Set(value As String)
            asIdTrxActual = value
        End Set
    End Property

    Public Property SuperUsuario As String
        Get
            Return asSuperUsuario
        End Get
        Set(value As String)
            asSuperUsuario = value
        End Set
    End Property

    Public Property Aplicacion As String
        Get
            Return gsAplicacion
        End Get
        Set(value As String)
            gsAplicacion = value
        End Set
    End Property

    Public Property IPOrigen As String
        Get
            Return gsIPOrigen
        End Get
        Set(value As String)
            gsIPOrigen = value
        End Set
    End Property

    Public Property TransaccionMenu As String
        Get
            Return asTransaccionMenu
        End Get
        Set(value As String)
            asTransaccionMenu = value
        End Set
    End Property

    Public Property IdCuentaActual As String
        Get
            Return asIdCuentaActual
        End Get
        Set(value As String)
            asIdCuentaActual = value
        End Set
    End Property
    Public Property EConexiones As String
        Get
            Return asEConexiones
        End Get
        Set(value As String)
            asEConexiones = value
        End Set
    End Property
    ''' <summary>
    ''' Parses EConexiones into a new XmlDocument on each call. The text must already hold
    ''' well-formed XML: an empty string makes LoadXml throw XmlException. Edits to the returned
    ''' document are not written back to asEConexiones.
    ''' </summary>
    Public Function axConexiones() As XmlDocument
        Dim empConexiones As New XmlDocument
        empConexiones.LoadXml(asEConexiones)
        Return empConexiones
    End Function
    ''' <summary>
    ''' Returns True exactly when Carpeta is empty, and False for any non-empty value. No other
    ''' field takes part, so clearing Carpeta is enough to make this report True.
    ''' </summary>
    Function PerdioSession() As Boolean

        ' VB "=" on strings treats Nothing as "", so a Carpeta that was never set also returns
        ' True.
        If Me.Carpeta = "" Then
            Return True
        Else
            Return False
        End If

    End Function
    Public Property Cotizacion As Boolean
        Get
            Return abCotizacion
        End Get
        Set(value As Boolean)
            abCotizacion = value
        End Set
    End Property
    Public Property Syncforzada As Boolean
        Get
            Return abSyncForzada
        End Get
        Set(value As Boolean)
            abSyncForzada = value
        End Set
    End Property
    Public Property BufferGeneral8 As String
        Get
            Return asBufferGeneral8
        End Get
        Set(value As String)
            asBufferGeneral8 = value
        End Set
    End Property
    Public Property BufferGeneral7 As String
        Get
            Return asBufferGeneral7
        End Get
        Set(value As String)
            asBufferGeneral7 = value
        End Set
    End Property

    Public Property BufferGeneral1 As String
        Get
            Return asBufferGeneral1
        End Get
        Set(value As String)
            asBufferGeneral1 = value
        End Set
    End Property

    Public Property BufferGeneral2 As String
        Get
            Return asBufferGeneral2
        End Get
        Set(value As String)
            asBufferGeneral2 = value
        End Set
    End Property

    Public Property BufferGeneral3 As String
        Get
            Return asBufferGeneral3
        End Get
        Set(value As String)
            asBufferGeneral3 = value
        End Set
    End Property
    Public Property BufferGeneral4 As String
        Get
            Return asBufferGeneral4
        End Get
        Set(value As String)
            asBufferGeneral4 = value
        End Set
    End Property
    Public Property BufferGeneral5 As String
        Get
            Return asBufferGeneral5
        End Get
        Set(value As String)
            asBufferGeneral5 = value
        End Set
    End Property
    Public Property BufferGeneral6 As String
        Get
            Return asBufferGeneral6
        End Get
        Set(value As String)
            asBufferGeneral6 = value
        End Set
    End Property


    Public Property UsuarioActivo As String
        Get
            Return gsIdUser
        End Get
        Set(value As String)
            gsIdUser = value
        End Set
    End Property

    Public Property IdUsuarioCuentaActual As String
        Get
            Return asIdUsuarioCuentaActual
        End Get
        Set(value As String)
            asIdUsuarioCuentaActual = value
        End Set
    End Property

    Public Property TipoUsuario As String
        Get
            Return asTipoUsuario
        End Get
        Set(value As String)
            asTipoUsuario = value
        End Set
    End Property
    Public Property PaginaHome As String
        Get
            Return asPaginaHome
        End Get
        Set(value As String)
            asPaginaHome = value
        End Set
    End Property

    Public Property PerfilUsuario As String
        Get
            Return asPerfilUsuario
        End Get
        Set(value As String)
            asPerfilUsuario = value
        End Set
    End Property

    Public Property Tercero As String
        Get
            Return asTercero
        End Get
        Set(value As String)
            asTercero = value
        End Set
    End Property

    ''' <summary>
    ''' The only parser here that catches its own errors. When Tercero is empty or not well-formed,
    ''' the Catch block falls through to the end of the function, which returns Nothing, so callers
    ''' must test the result for Nothing rather than catch an exception.
    ''' </summary>
    Public Function axTercero() As XmlDocument
        Try
            Dim xmlTercero As New XmlDocument
            xmlTercero.LoadXml(Me.Tercero)
            Return xmlTercero
        Catch ex As Exception

        End Try
    End Function

    Public Property Personas As String
        Get
            Return asPersonas
        End Get
        Set(value As String)
            asPersonas = value
        End Set
    End Property

    ''' <summary>
    ''' Has no Try block, unlike axTercero, so an empty or malformed Personas string raises the
    ''' XmlException from LoadXml to the caller.
    ''' </summary>
    Public Function axPersonas() As XmlDocument
        Dim empPersonas As New XmlDocument
        empPersonas.LoadXml(Me.Personas)
        Return empPersonas
    End Function

    Public Property IUEmpresa As String
        Get
            Return asIUEmpresa
        End Get
        Set(value As String)
            asIUEmpresa = value
        End Set
    End Property

    Public Property TDocIUEmpresa As String
        Get
            Return asTDocIUEmpresa
        End Get
        Set(value As String)
            asTDocIUEmpresa = value
        End Set
    End Property

    Public Property IURepresentante As String
        Get
            Return asIURepresentante
        End Get
        Set(value As String)
            asIURepresentante = value
        End Set
    End Property

    Public Property IUAdministrativo As String
        Get
            Return asIUAdministrativo
        End Get
        Set(value As String)
            asIUAdministrativo = value
        End Set
    End Property

    Public Property sDataGastos As String
        Get
            Return asDataGastos
        End Get
        Set(value As String)
            asDataGastos = value
        End Set
    End Property
    Public Property sDataPasivos As String
        Get
            Return asDataPasivos
        End Get
        Set(value As String)
            asDataPasivos = value
        End Set
    End Property
    Public Property sDataActivos As String
        Get
            Return asDataActivos
        End Get
        Set(value As String)
            asDataActivos = value
        End Set
    End Property

    Public Property sDataUsuarios As String
        Get
            Return asDataUsuarios
        End Get
        Set(value As String)
            asDataUsuarios = value
        End Set
    End Property
    ''' <summary>
    ''' Reads sDataUsuarios into a new DataSet, whose tables and columns ReadXml infers from the XML
    ''' structure. There is no empty-string branch as in Data1 to Data4, so sDataUsuarios must hold
    ''' XML before this is called.
    ''' </summary>
    Function DataUsuarios() As DataSet
        Dim empDataSet As New DataSet
        Dim empXmlReader As XmlReader
        'Carga DataUsuarios desde una cadena temporal XML 
        empXmlReader = New XmlTextReader(New System.IO.StringReader(Me.asDataUsuarios))
        empDataSet.ReadXml(empXmlReader)
        Return empDataSet
    End Function

    Public Property sData1 As String
        Get
            Return Me.asData1
        End Get
        Set(value As String)
            Me.asData1 = value
        End Set
    End Property

    Public Property sData2 As String
        Get
            Return Me.asData2
        End Get
        Set(value As String)
            Me.asData2 = value
        End Set
    End Property

    Public Property sData3 As String
        Get
            Return Me.asData3
        End Get
        Set(value As String)
            Me.asData3 = value
        End Set
    End Property

    Public Property sData4 As String
        Get
            Return Me.asData4
        End Get
        Set(value As String)
            Me.asData4 = value
        End Set
    End Property

    Public Property sData5 As Date
        Get
            Return Me.asData5
        End Get
        Set(value As Date)
            Me.asData5 = value
        End Set
    End Property

    Public Property sData6 As Date
        Get
            Return Me.asData6
        End Get
        Set(value As Date)
            Me.asData6 = value
        End Set
    End Property

    Public Property sData7 As String
        Get
            Return Me.asData7
        End Get
        Set(value As String)
            Me.asData7 = value
        End Set
    End Property

    Public Property sData8 As String
        Get
            Return Me.asData8
        End Get
        Set(value As String)
            Me.asData8 = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing, not an empty DataSet, when asData1 is "" (the initial value). Otherwise it
    ''' fills a new DataSet from the XML, so callers must check for Nothing first.
    ''' </summary>
    Function Data1() As DataSet
        Dim empDataSet As New DataSet
        Dim empXmlReader As XmlReader
        'Carga Data1 desde una cadena temporal XML 
        empXmlReader = New XmlTextReader(New System.IO.StringReader(Me.asData1))
        If Me.asData1 = "" Then
            empDataSet = Nothing
        Else
            empDataSet.ReadXml(empXmlReader)
        End If
        Return empDataSet
    End Function
    ''' <summary>
    ''' Same contract as Data1, for asData2: Nothing when empty, otherwise a DataSet inferred from
    ''' the XML.
    ''' </summary>
    Function Data2() As DataSet
        Dim empDataSet As New DataSet
        Dim empXmlReader As XmlReader
        'Carga Data2 desde una cadena temporal XML 
        empXmlReader = New XmlTextReader(New System.IO.StringReader(Me.asData2))
        If Me.asData2 = "" Then
            empDataSet = Nothing
        Else
            empDataSet.ReadXml(empXmlReader)
        End If
        Return empDataSet
    End Function
    ''' <summary>
    ''' Same contract as Data1, for asData3: Nothing when empty, otherwise a DataSet inferred from
    ''' the XML.
    ''' </summary>
    Function Data3() As DataSet
        Dim empDataSet As New DataSet
        Dim empXmlReader As XmlReader
        'Carga Data3 desde una cadena temporal XML 
        empXmlReader = New XmlTextReader(New System.IO.StringReader(Me.asData3))
        If Me.asData3 = "" Then
            empDataSet = Nothing
        Else
            empDataSet.ReadXml(empXmlReader)
        End If
        Return empDataSet
    End Function
    ''' <summary>
    ''' Same contract as Data1, for asData4: Nothing when empty, otherwise a DataSet inferred from
    ''' the XML.
    ''' </summary>
    Function Data4() As DataSet
        Dim empDataSet As New DataSet
        Dim empXmlReader As XmlReader
        'Carga Data4 desde una cadena temporal XML 
        empXmlReader = New XmlTextReader(New System.IO.StringReader(Me.asData4))
        If Me.asData4 = "" Then
            empDataSet = Nothing
        Else
            empDataSet.ReadXml(empXmlReader)
        End If
        Return empDataSet
    End Function

    Public Property sCuotaActual As String
        Get
            Return asCuotaActual
        End Get
        Set(value As String)
            asCuotaActual = value
        End Set
    End Property
    Public Property sPrestamosaPagar As String
        Get
            Return asPrestamoaPagar
        End Get
        Set(value As String)
            asPrestamoaPagar = value
        End Set
    End Property

    Public Property PrestamoActual As Integer
        Get
            Return aiPrestamoActual
        End Get
        Set(value As Integer)
            aiPrestamoActual = value
        End Set
    End Property

    Public Property Prestamos As String
        Get
            Return asPrestamos
        End Get
        Set(value As String)
            asPrestamos = value
        End Set
    End Property

    ''' <summary>
    ''' Shares asEExtractoMov with EExtractoMov; a write through either name is read back through
    ''' both.
    ''' </summary>
    Public Property ExtratoMov As String
        Get
            Return asEExtractoMov
        End Get
        Set(value As String)
            asEExtractoMov = value
        End Set
    End Property

    Public Property Movimientos As String
        Get
            Return asEMovimientos
        End Get
        Set(value As String)
            asEMovimientos = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other ax* parsers, each call parses asCuotaActual again into a new document, so an
    ''' empty or malformed value throws XmlException and edits are not saved back.
    ''' </summary>
    Function axCuotaActual() As XmlDocument
        Dim empCuotaActual As New XmlDocument
        empCuotaActual.LoadXml(asCuotaActual)
        Return empCuotaActual
    End Function
    Function axPrestamosaPagar() As XmlDocument
        Dim empPrestamosaPagar As New XmlDocument
        empPrestamosaPagar.LoadXml(asPrestamoaPagar)
        Return empPrestamosaPagar
    End Function
    ''' <summary>
    ''' The one parser that supplies a default: an empty Prestamos is replaced by an empty RESPUESTA
    ''' root, so the call returns a document with no child nodes instead of throwing.
    ''' </summary>
    Function axPrestamos() As XmlDocument
        Dim empPrestamos As New XmlDocument
        ' The default is written back through the Prestamos setter, so after the first call on an
        ' empty value, Prestamos itself reads "<RESPUESTA/>". VB "=" also treats Nothing as
        ' String.Empty here.
        If Me.Prestamos = String.Empty Then
            Me.Prestamos = "<RESPUESTA/>"
        End If
        empPrestamos.LoadXml(Me.Prestamos)
        Return empPrestamos
    End Function

    Function axExtractoMov() As XmlDocument
        Dim empExtractoMov As New XmlDocument
        empExtractoMov.LoadXml(asEExtractoMov)
        Return empExtractoMov
    End Function

    Function axMovimientos() As XmlDocument
        Dim empMovimientos As New XmlDocument
        empMovimientos.LoadXml(asEMovimientos)
        Return empMovimientos
    End Function
    Public Property Grupos As String
        Get
            Return asGrupos
        End Get
        Set(value As String)
            asGrupos = value
        End Set
    End Property

    Function axGrupos() As XmlDocument
        Dim empGrupos As New XmlDocument
        empGrupos.LoadXml(Me.Grupos)
        Return empGrupos
    End Function
    Public Property CtivosxFondo As String
        Get
            Return asCtivosxFondo
        End Get
        Set(value As String)
            asCtivosxFondo = value
        End Set
    End Property

    Public Property trxLista As String
        Get
            Return asListaTRX
        End Get
        Set(value As String)
            asListaTRX = value
        End Set
    End Property

    Public Property predefinidaLista As String
        Get
            Return aspredefinidaLista
        End Get
        Set(value As String)
            aspredefinidaLista = value
        End Set
    End Property

    Function axpredefinidaLista() As XmlDocument
        Dim empLista As New XmlDocument
        empLista.LoadXml(Me.predefinidaLista)
        Return empLista
    End Function

    ''' <summary>
    ''' Default indexer, so a Parametros instance p can be read as p(xpath, attributeName). It
    ''' parses Cuentas again on every call, takes the first node matched by xpath, and returns the
    ''' InnerText of the named attribute on that node.
    ''' </summary>
    Default Public ReadOnly Property AtributoCuenta(ByVal xpath As String, ByVal Atributo As String) As Object
        Get
            Try
                ' Each lookup runs axCuentas, so n indexer reads parse the whole Cuentas XML n
                ' times; to read many attributes, parse once with axCuentas instead.
                Dim mNodo As XmlNode = Me.axCuentas.SelectSingleNode(xpath)
                Return mNodo.Attributes(Atributo).InnerText
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    Public Property Cuentas As String
        Get
            Return asListaCuentas
        End Get
        Set(value As String)
            asListaCuentas = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the field directly, so it sees the same text as the Cuentas property. An empty list
    ''' makes LoadXml throw XmlException here, while the same case in AtributoCuenta is turned into
    ''' "".
    ''' </summary>
    Function axCuentas() As XmlDocument
        Dim empLista As New XmlDocument
        empLista.LoadXml(asListaCuentas)
        Return empLista
    End Function

    ''' <summary>
    ''' Second name for asEExtractoMov; ExtratoMov and axExtractoMov use the same field.
    ''' </summary>
    Public Property EExtractoMov As String
        Get
            Return asEExtractoMov
        End Get
        Set(value As String)
            asEExtractoMov = value
        End Set
    End Property

    Public Property ETransaccionesxFondo As String
        Get
            Return asETransaccionesxFondo
        End Get
        Set(value As String)
            asETransaccionesxFondo = value
        End Set
    End Property

    ''' <summary>
    ''' Fresh parse of asETransaccionesxFondo on each call; it throws on empty or malformed text and
    ''' does not save edits back.
    ''' </summary>
    Function axETransaccionesxFondo() As XmlDocument
        Dim empETransacciones As New XmlDocument
        empETransacciones.LoadXml(asETransaccionesxFondo)
        Return empETransacciones
    End Function

    Public Property ETransacciones As String
        Get
            Return asETransacciones
        End Get
        Set(value As String)
            asETransacciones = value
        End Set
    End Property

    ''' <summary>
    ''' Reads through the ETransacciones property rather than the field, which gives the same text
    ''' because the getter only returns asETransacciones.
    ''' </summary>
    Function axETransacciones() As XmlDocument
        Dim empETransacciones As New XmlDocument
        empETransacciones.LoadXml(ETransacciones)
        Return empETransacciones
    End Function

    Public Property EProductosxFondo As String
        Get
            Return asEProductosxFondo
        End Get
        Set(value As String)
            asEProductosxFondo = value
        End Set
    End Property
    ''' <summary>
    ''' Fresh parse of EProductosxFondo on each call, with the same throw-on-empty behaviour as the
    ''' other ax* functions.
    ''' </summary>
    Function axEProductosxFondo() As XmlDocument
        Dim empEProductosxFondo As New XmlDocument
        empEProductosxFondo.LoadXml(EProductosxFondo)
        Return empEProductosxFondo
    End Function

    ''' <summary>
    ''' Backed by abCuentasCerradas, which starts False; the class only stores this flag and does
    ''' not apply it to any parsing.
    ''' </summary>
    Property IncluirCtasCerradas As Boolean
        Get
            Return abCuentasCerradas
        End Get
        Set(ByVal value As Boolean)
            abCuentasCerradas = value
        End Set
    End Property


    ''' <summary>
    ''' Decimal values stored unchanged; no rounding from Decimales or Aproximacion is applied
    ''' inside this class.
    ''' </summary>
    Property Ctivo As Decimal
        Get
            Return adCtivo
        End Get
        Set(ByVal value As Decimal)
            adCtivo = value
        End Set
    End Property

    Property CtivoPrd As Decimal
        Get
            Return adCtivoPrd
        End Get
        Set(ByVal value As Decimal)
            adCtivoPrd = value
        End Set
    End Property

    Public Property CtaCRCurso As String
        Get
            Return asCRCurso
        End Get
        Set(value As String)
            asCRCurso = value
        End Set
    End Property
    Public Property FLiqParcial As String
        Get
            Return asFLiqParcial
        End Get
        Set(value As String)
            asFLiqParcial = value
        End Set
    End Property
    Public Property IdTrxPCuota As String
        Get
            Return asIdTrxPCuota
        End Get
        Set(value As String)
            asIdTrxPCuota = value
        End Set
    End Property

    Public Property CtaPCurso As String
        Get
            Return asPCurso
        End Get
        Set(value As String)
            asPCurso = value
        End Set
    End Property
    Public Property CtaERecibidos As String
        Get
            Return asCtaERecibidos
        End Get
        Set(value As String)
            asCtaERecibidos = value
        End Set
    End Property
    Public Property CtaEPagados As String
        Get
            Return asCtaEPagados
        End Get
        Set(value As String)
            asCtaEPagados = value
        End Set
    End Property
    ''' <summary>
    ''' Integer stored as given; this class does not use it in any calculation.
    ''' </summary>
    Public Property Aproximacion As Integer
        Get
            Return aiAproximacion
        End Get
        Set(value As Integer)
            aiAproximacion = value
        End Set
    End Property

    Public Property Empresa As String
        Get
            Return gsEmpresa
        End Get
        Set(value As String)
            gsEmpresa = value
        End Set
    End Property

    ''' <summary>
    ''' Parses Empresa through its property on each call; an empty company string makes LoadXml
    ''' throw XmlException.
    ''' </summary>
    Function axEmpresa() As XmlDocument
        Dim empEmpresa As New XmlDocument
        empEmpresa.LoadXml(Empresa)
        Return empEmpresa
    End Function

    Public Property NegCuentas As String
        Get
            Return gsNegCuentas
        End Get
        Set(value As String)
            gsNegCuentas = value
        End Set
    End Property

    ''' <summary>
    ''' Parses NegCuentas on each call, with no fallback for empty text, unlike axPrestamos.
    ''' </summary>
    Function axNegCuentas() As XmlDocument
        Dim empNegCuentas As New XmlDocument
        empNegCuentas.LoadXml(NegCuentas)
        Return empNegCuentas
    End Function

    Public Property AnoTrabajo As String
        Get
            Return gsAnoTrabajo
        End Get
        Set(value As String)
            gsAnoTrabajo = value
        End Set
    End Property

    Public Property ServerPath As String
        Get
            Return gsServerPath
        End Get
        Set(value As String)
            gsServerPath = value
        End Set
    End Property

    Public Property LocalStorage As String
        Get
            Return gsLocalStorage
        End Get
        Set(value As String)
            gsLocalStorage = value
        End Set
    End Property

    Public Property URLStorage As String
        Get
            Return gsURLStorage
        End Get
        Set(value As String)
            gsURLStorage = value
        End Set
    End Property

    Public Property URLBase As String
        Get
            Return gsURLBase
        End Get
        Set(value As String)
            gsURLBase = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this to "" or Nothing is what makes PerdioSession return True.
    ''' </summary>
    Public Property Carpeta As String
        Get
            Return gsCarpeta
        End Get
        Set(value As String)
            gsCarpeta = value
        End Set
    End Property

    Public Property ModPrestamo As String
        Get
            Return gsbModPrestamo
        End Get
        Set(value As String)
            gsbModPrestamo = value
        End Set
    End Property
    ''' <summary>
    ''' Auto-implemented property, so it has no explicit backing field; it starts at 0 and carries
    ''' DataMember and XmlAttribute markings.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("AJCuota")> Public Property AJCuota As Integer
    ' KatiosFin and KatiosTec are LorrinixFin and LorrinixTec under the company's other name.
    <System.Xml.Serialization.XmlIgnore()> Public Property KatiosFin As LorrinixFin
        Get
            Return gsLorrinixFin
        End Get
        Set(value As LorrinixFin)
            gsLorrinixFin = value
        End Set
    End Property
    ''' <summary>
    ''' Also XmlIgnore, for the same reason as KatiosFin; it reads and writes gsLorrinixTec.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> Public Property KatiosTec As LorrinixTecnicos
        Get
            Return gsLorrinixTec
        End Get
        Set(value As LorrinixTecnicos)
            gsLorrinixTec = value
        End Set
    End Property
End Class
''' <summary>
''' Record built on Persona, serialized under the root ASOCIADOS, with five free string slots (DS1
''' to DS5) and five free decimal slots (DN1 to DN5) written as XML attributes of the same names.
''' </summary>
<Serializable()>
<XmlRoot("ASOCIADOS")>
<DataContract()>
Public Class Asociados
    Inherits Persona
    ''' <summary>
    ''' gsTipoAsociado is a String, but the TipoAsociado property exposes it as Decimal, so each get
    ''' and set converts between the two types under VB's implicit conversions.
    ''' </summary>
    Private gsTipoAsociado As String
    Private gsDS1 As String
    Private gsDS2 As String
    Private gsDS3 As String
    Private gsDS4 As String
    Private gsDS5 As String
    Private giDN1 As Decimal
    Private giDN2 As Decimal
    Private giDN3 As Decimal
    Private giDN4 As Decimal
    Private giDN5 As Decimal

    ''' <summary>
    ''' Serialized as the TipoAsociado attribute with a Decimal type here, while AsociadosxFondo
    ''' uses the same attribute name with a String type, so the two records do not share a value
    ''' type.
    ''' </summary>
    <DataMember()> <XmlAttribute("TipoAsociado")> Public Property TipoAsociado As Decimal
        Get
            Return gsTipoAsociado
        End Get
        Set(ByVal value As Decimal)
            gsTipoAsociado = value
        End Set
    End Property

    ''' <summary>
    ''' DS1 to DS5 are plain string slots with no checks; each becomes an attribute of the same name
    ''' on the ASOCIADOS element.
    ''' </summary>
    <DataMember()> <XmlAttribute("DS1")> Public Property DS1 As String
        Get
            Return gsDS1
        End Get
        Set(ByVal value As String)
            gsDS1 = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("DS2")> Public Property DS2 As String
        Get
            Return gsDS2
        End Get
        Set(ByVal value As String)
            gsDS2 = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("DS3")> Public Property DS3 As String
        Get
            Return gsDS3
        End Get
        Set(ByVal value As String)
            gsDS3 = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("DS4")> Public Property DS4 As String
        Get
            Return gsDS4
        End Get
        Set(ByVal value As String)
            gsDS4 = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("DS5")> Public Property DS5 As String
        Get
            Return gsDS5
        End Get
        Set(ByVal value As String)
            gsDS5 = value
        End Set
    End Property
    ''' <summary>
    ''' DN1 to DN5 are Decimal slots that start at 0; each becomes an attribute of the same name on
    ''' the ASOCIADOS element.
    ''' </summary>
    <DataMember()> <XmlAttribute("DN1")> Public Property DN1 As Decimal
        Get
            Return giDN1
        End Get
        Set(ByVal value As Decimal)
            giDN1 = value
        End Set
    End Property

    <DataMember()> <XmlAttribute("DN2")> Public Property DN2 As Decimal
        Get
            Return giDN2
        End Get
        Set(ByVal value As Decimal)
            giDN2 = value
        End Set
    End Property

    <DataMember()> <XmlAttribute("DN3")> Public Property DN3 As Decimal
        Get
            Return giDN3
        End Get
        Set(ByVal value As Decimal)
            giDN3 = value
        End Set
    End Property

    <DataMember()> <XmlAttribute("DN4")> Public Property DN4 As Decimal
        Get
            Return giDN4
        End Get
        Set(ByVal value As Decimal)
            giDN4 = value
        End Set
    End Property

    <DataMember()> <XmlAttribute("DN5")> Public Property DN5 As Decimal
        Get
            Return giDN5
        End Get
        Set(ByVal value As Decimal)
            giDN5 = value
        End Set
    End Property
End Class
''' <summary>
''' Record linking a member to a fund, serialized under the root AsociadosxFondo with the attributes
''' IdLorrinix, TipoAsociado and Nombre. Changing those attribute names changes the XML shape that
''' readers expect.
''' </summary>
<Serializable()>
<DataContract()>
<XmlRoot("AsociadosxFondo")>
Public Class AsociadosxFondo
    Private gsIdLorrinix As String
    Private gsTipoAsociado As String
    Private gsNombre As String
    <DataMember()> <XmlAttribute("IdLorrinix")> Public Property IdLorrinix As String
        Get
            Return gsIdLorrinix
        End Get
        Set(ByVal value As String)
            gsIdLorrinix = value
        End Set
    End Property
    ''' <summary>
    ''' String-typed here, so any text can be stored, unlike the Decimal TipoAsociado on Asociados.
    ''' </summary>
    <DataMember()> <XmlAttribute("TipoAsociado")> Public Property TipoAsociado As String
        Get
            Return gsTipoAsociado
        End Get
        Set(ByVal value As String)
            gsTipoAsociado = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("Nombre")> Public Property Nombre As String
        Get
            Return gsNombre
        End Get
        Set(ByVal value As String)
            gsNombre = value
        End Set
    End Property
End Class
