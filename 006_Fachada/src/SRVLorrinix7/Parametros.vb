Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization

Namespace SRVLorrinix7
    
    ''' <summary>
    ''' Parametros is the session settings contract exchanged with the service.
    ''' DataContractSerializer matches it by the Name and Namespace given here, not by the Visual
    ''' Basic class name or namespace. Renaming the class is harmless on the wire, but changing
    ''' either value stops both sides from recognising each other's messages. Every KnownType listed
    ''' here is a type the serializer is allowed to write or read where the declared member type is
    ''' broader, such as the Object() in CapturasDinamicas. Placing an instance of an unlisted type
    ''' there makes serialization fail with a SerializationException instead of being silently
    ''' dropped. Arrays are listed separately from their element types because an array of T counts
    ''' as its own type for this check. The order of these attributes does not matter. Because the
    ''' class carries DataContract, DataContractSerializer ignores the Serializable, NonSerialized
    ''' and OptionalField markers. Those markers only affect formatters that work on fields.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="Parametros", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute(),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Fondeador)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(ProyPagos)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Object())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(System.IO.Stream)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(System.IO.MemoryStream)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(OInternacionales)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PCuentas())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PCuentas)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Festivos)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Festivos())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(UsuarioSistema)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(LorrinixTecnicos)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(LorrinixFin)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(DetallePuente)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(DetallePuente())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PDinamicasContrato)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PDinamicasContrato())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PContrato)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PContrato())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PJuridica)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PNatural)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(ItemEstructura())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Fondeador())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Totales)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(ProcesosEA)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PlantillaxAsociado)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PlantillaxAsociado())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(IReferencias)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(IReferencias())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(IOcupacion)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(IFinanciera)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Direccion)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Direccion())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(IArchivos)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(IArchivos())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Persona)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Asociados)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Asociados())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(ProyNovedadDetalle)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(ProyNovedadDetalle())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(ProyNovedadV2)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(ProyCompraDetalle)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(ProyCompraDetalle())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(ProyCompra)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(ProyPagosDetalle)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(ProyPagosDetalle())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(DPago)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(DPago())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Proyecto)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Solicitud)),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(DiarioTRX)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(VbusuariosSistema)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Respuesta)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Respuesta())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(DetalleItemEstructura)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(DetalleItemEstructura())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(ItemEstructura)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Estructura)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Pregunta)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Pregunta())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(VerificacionT)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(VerificacionT())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Credito)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Causales)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Causales())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(DetTRX())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Cuenta)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(ProyPagosF)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PProyecto)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(ProyVentasDetalle())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(DetTRX)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(ProyVentas)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(ProyVentasDetalle)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Ventas)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(DPrestamo)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(DPrestamo())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Prestamos)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Transacciones)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(System.MarshalByRefObject)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(CompositeType))>  _
    Public Class Parametros
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' NonSerialized keeps the unknown-member store out of field-based formatting. Unknown
        ''' members therefore survive only DataContractSerializer round trips.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        ''' <summary>
        ''' OptionalField lets a field-based formatter read a stream that lacks this field, leaving
        ''' the field at its default. Every field below carries it, so none of them is mandatory on
        ''' that path either.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AlertasField As Boolean

        ''' <summary>
        ''' Holds Nothing until it is set or read from a message. A Nothing value is still written
        ''' out, as an element marked nil rather than left out, because EmitDefaultValue keeps its
        ''' default of True.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AnoTrabajoField As String

        ''' <summary>
        ''' A nil element in the message sets this to Nothing, while an empty element sets it to an
        ''' empty string, so code reading it should treat both as possible after a round trip.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AplicacionField As String

        ''' <summary>
        ''' Travels as xs:int. Text outside -2147483648 to 2147483647, or text with a fractional
        ''' part such as 1.5, makes deserialization fail rather than being clipped or rounded.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AproximacionField As Integer

        ''' <summary>
        ''' Typed as String, so any text is accepted on the wire. Nothing in this class checks,
        ''' trims or converts its content before storing it.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BloqueaDBasicosField As String

        ''' <summary>
        ''' The eight BufferGeneral members differ only by a single-digit suffix, which keeps them
        ''' in numeric order on the wire. A two-digit suffix such as 10 would sort between 1 and 2,
        ''' because the comparison is character by character and '1' (0x31) precedes '2' (0x32).
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BufferGeneral1Field As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BufferGeneral2Field As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BufferGeneral3Field As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BufferGeneral4Field As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BufferGeneral5Field As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BufferGeneral6Field As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BufferGeneral7Field As String

        ''' <summary>
        ''' Each of the eight numbered slots is stored and notified on its own. Filling several of
        ''' them takes one setter call, and raises one PropertyChanged, for each slot.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BufferGeneral8Field As String

        ''' <summary>
        ''' A missing element leaves False, which reads the same as an explicit false sent by the
        ''' other side.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BuscadorPField As Boolean

        ''' <summary>
        ''' The elements are typed only as Object, so the KnownType list on the class decides which
        ''' values can actually travel in this array.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CapturasDinamicasField() As Object

        ''' <summary>
        ''' When Nothing, this is written as a nil element, so the receiving side sees the member
        ''' present but carrying no value, rather than absent.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CarpetaField As String

        ''' <summary>
        ''' Travels as xs:boolean. The serializer writes true or false, and on reading it also
        ''' accepts 1 and 0 as those values.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ContratoXTerceroField As Boolean

        ''' <summary>
        ''' Defaults to False both in a new instance and when the element is absent, since no
        ''' constructor or field initializer in this class sets it.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CotizacionField As Boolean

        ''' <summary>
        ''' The serializer creates instances without running constructors or field initializers. An
        ''' initializer added to any field here would apply to objects built with New, but not to
        ''' deserialized ones.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CtaCRCursoField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CtaEPagadosField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CtaERecibidosField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CtaPCursoField As String

        ''' <summary>
        ''' Travels as xs:decimal. A missing element leaves 0D, and text beyond Decimal's range of
        ''' about plus or minus 7.9E28 makes deserialization fail.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CtivoField As Decimal

        ''' <summary>
        ''' Holds its own value, independent of Ctivo. Neither setter reads or changes the other
        ''' field, so nothing keeps the two consistent.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CtivoPrdField As Decimal

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CtivosxFondoField As String

        ''' <summary>
        ''' Independent of CuentasNovedad and CuentasVenta. No setter here copies, combines or
        ''' derives one of these strings from another.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CuentasField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CuentasNovedadField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CuentasVentaField As String

        ''' <summary>
        ''' Defaults to False. Its setter leaves DIVIDENA alone, so the two flags can hold any of
        ''' the four combinations.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DIVDIRECCIONField As Boolean

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DIVIDENAField As Boolean

        ''' <summary>
        ''' Nothing until it is assigned or read. When Nothing, it is written as a nil element and
        ''' read back as Nothing, not as an empty PProyecto.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DataProyectoField As PProyecto

        ''' <summary>
        ''' An empty array and Nothing travel differently. An empty array comes back as an array of
        ''' length 0, while Nothing is written as nil and comes back as Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DetallePuenteField() As DetallePuente

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EConexionesField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EExtractoMovField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EProductosxFondoField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ETransaccionesField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ETransaccionesxFondoField As String

        ''' <summary>
        ''' Stored next to IUEmpresa and TDocIUEmpresa with no link between them. Assigning Empresa
        ''' leaves both of the others unchanged.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EmpresaField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ExtratoMovField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FLiqParcialField As String

        ''' <summary>
        ''' Each element is written under the Fondeador contract. A Nothing entry inside the array
        ''' is written as nil and read back as Nothing in the same position, so the length is kept.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FondeadoresField() As Fondeador

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private GruposField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IPOrigenField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IUAdministrativoField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IUEmpresaField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IURepresentanteField As String

        ''' <summary>
        ''' Kept as text, not as a number. A value such as 007 therefore survives the round trip as
        ''' 007, with its leading zeros.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdCuentaActualField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdTrxActualField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdTrxPCuotaField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdUsuarioCuentaActualField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IncluirCtasCerradasField As Boolean

        ''' <summary>
        ''' Held by reference. The object assigned is the one stored, so later edits made to it
        ''' through another reference show up here without any event.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LorrinixFinField As LorrinixFin

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LorrinixTecField As LorrinixTecnicos

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LectorCodigoField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LocalStorageField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MemoPuenteField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MenuField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ModeloVentaField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MovimientosField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NegCuentasField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ObsLocalField As Boolean

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PaginaHomeField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PerfilUsuarioField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PersonasField As String

        ''' <summary>
        ''' Numeric, unlike the Prestamos and sPrestamosaPagar members, which are text. No setter
        ''' converts between them or keeps them in step.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PrestamoActualField As Integer

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PrestamosField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ProcesosField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReasignaUsuarioField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReplicaContratosField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ServerPathField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SuperUsuarioField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SyncforzadaField As Boolean

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TDocIUEmpresaField As String

        ''' <summary>
        ''' Not connected in code to the Boolean ContratoXTercero. Setting one never changes the
        ''' other.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TerceroField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoDocUsuarioActivoField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoUsuarioField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TransaccionMenuField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private URLBaseField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private URLStorageField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private UnidadTiempoField As String

        ''' <summary>
        ''' A String, separate from the UsuarioSistema object held below. This class keeps no link
        ''' between the two, so each must be set on its own.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private UsuarioActivoField As String

        ''' <summary>
        ''' Holds the assigned instance directly. A nil element in the message sets it to Nothing,
        ''' and so does an absent one, since the field starts as Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private UsuarioSistemaField As UsuarioSistema

        ''' <summary>
        ''' Written even when False, because a value-type default is emitted rather than omitted
        ''' while EmitDefaultValue stays True.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VAmortizacionField As Boolean

        ''' <summary>
        ''' Negative values and zero are accepted. Nothing here narrows the range below the full
        ''' Integer range.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private WResolucionField As Integer

        ''' <summary>
        ''' The value travels as ordinary string content. Angle brackets inside it are escaped on
        ''' the wire rather than sent as nested elements, and the text comes back unchanged.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private XMLBotonesCreditoField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private XMLCarpetasField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private XMLConfigPagosField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private XMLControlTiempoField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private XMLDocLocalField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private XMLMascaraDirField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private XMLPreguntasField As String

        ''' <summary>
        ''' Defaults to False. A message that omits it cannot be told apart from one that sends
        ''' false.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private guardaSolicitudField As Boolean

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private predefinidaListaField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private sCuotaActualField As String

        ''' <summary>
        ''' sData1 to sData4, sData7 and sData8 are Strings, while sData5 and sData6 are Dates, so
        ''' the numbered slots are not interchangeable.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private sData1Field As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private sData2Field As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private sData3Field As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private sData4Field As String

        ''' <summary>
        ''' When the element is missing from the message, this stays at Date.MinValue. Callers
        ''' cannot distinguish that from an explicit Date.MinValue.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private sData5Field As Date

        ''' <summary>
        ''' A Date with Unspecified Kind is written with no zone marker and read back as
        ''' Unspecified. Its clock value arrives unchanged whatever zone the receiver is in.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private sData6Field As Date

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private sData7Field As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private sData8Field As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private sDataActivosField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private sDataGastosField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private sDataPasivosField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private sDataUsuariosField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private sPrestamosaPagarField As String

        ''' <summary>
        ''' Typed as String, so it carries text only. It holds no open stream and nothing in this
        ''' class needs to close or dispose it.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private streamReaderField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private trxListaField As String

        ''' <summary>
        ''' Elements that this contract does not recognise, such as members added on the other side
        ''' later, are stored in this object during deserialization. They are written back out when
        ''' the instance is serialized again, so they survive a round trip. Replacing or clearing
        ''' the object discards them.
        ''' </summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                ' Nothing on a newly constructed instance, since only this property's setter
                ' writes the field.
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' DataMember is on the property, not the backing field, so the element name on the wire is
        ''' the property name. Renaming a property changes the contract. The serializer needs both a
        ''' getter and a setter on each member; removing either one makes the contract invalid. No
        ''' Order is set, so members are written in ordinal name order regardless of declaration
        ''' order. For example, DIVDIRECCION and DIVIDENA come before DataProyecto because 'I' sorts
        ''' before 'a', and lowercase names such as guardaSolicitud and sData1 come after every
        ''' uppercase name. IsRequired is left at its default of False, so an element missing from
        ''' the message leaves its field at the type default without raising an error.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Alertas() As Boolean
            Get
                ' The class is marked DebuggerStepThrough, so stepping into this accessor from a
                ' caller passes straight over it. A PropertyChanged handler is one place to watch
                ' setter activity while stepping.
                Return Me.AlertasField
            End Get
            Set
                ' Value-type setters compare with Equals, so assigning the value the field already
                ' holds neither stores nor notifies. Every Boolean, Integer, Decimal and Date
                ' property below follows this rule.
                If (Me.AlertasField.Equals(value) <> true) Then
                    Me.AlertasField = value
                    ' The field is already updated when this call is made. If a handler throws,
                    ' the exception leaves the setter, but the new value stays stored.
                    Me.RaisePropertyChanged("Alertas")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Alertas, AnoTrabajo, Aplicacion and Aproximacion go out in that order. 'l' (0x6C) sorts
        ''' before 'n' (0x6E), which sorts before 'p' (0x70), and 'Apl' precedes 'Apr'.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property AnoTrabajo() As String
            Get
                Return Me.AnoTrabajoField
            End Get
            Set
                ' Reference-type setters compare identity, not content. Assigning a different
                ' String instance with the same text still stores it and raises PropertyChanged.
                ' Assigning Nothing when the field is already Nothing raises nothing, because
                ' ReferenceEquals(Nothing, Nothing) is True. Every String, array and object
                ' property below follows this rule.
                If (Object.ReferenceEquals(Me.AnoTrabajoField, value) <> true) Then
                    Me.AnoTrabajoField = value
                    Me.RaisePropertyChanged("AnoTrabajo")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Aplicacion() As String
            Get
                Return Me.AplicacionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AplicacionField, value) <> true) Then
                    Me.AplicacionField = value
                    Me.RaisePropertyChanged("Aplicacion")
                End If
            End Set
        End Property

        ''' <summary>
        ''' A missing element leaves 0, which cannot be distinguished from an explicit 0.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Aproximacion() As Integer
            Get
                Return Me.AproximacionField
            End Get
            Set
                If (Me.AproximacionField.Equals(value) <> true) Then
                    Me.AproximacionField = value
                    Me.RaisePropertyChanged("Aproximacion")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Written after every name beginning with A and before BufferGeneral1, since 'l' (0x6C)
        ''' sorts before 'u' (0x75) at the second character.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BloqueaDBasicos() As String
            Get
                Return Me.BloqueaDBasicosField
            End Get
            Set
                If (Object.ReferenceEquals(Me.BloqueaDBasicosField, value) <> true) Then
                    Me.BloqueaDBasicosField = value
                    Me.RaisePropertyChanged("BloqueaDBasicos")
                End If
            End Set
        End Property

        ''' <summary>
        ''' BufferGeneral1 through BufferGeneral8 go out in numeric order, followed by BuscadorP,
        ''' because at the third character 'f' (0x66) sorts before 's' (0x73).
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BufferGeneral1() As String
            Get
                Return Me.BufferGeneral1Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.BufferGeneral1Field, value) <> true) Then
                    Me.BufferGeneral1Field = value
                    Me.RaisePropertyChanged("BufferGeneral1")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BufferGeneral2() As String
            Get
                Return Me.BufferGeneral2Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.BufferGeneral2Field, value) <> true) Then
                    Me.BufferGeneral2Field = value
                    Me.RaisePropertyChanged("BufferGeneral2")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BufferGeneral3() As String
            Get
                Return Me.BufferGeneral3Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.BufferGeneral3Field, value) <> true) Then
                    Me.BufferGeneral3Field = value
                    Me.RaisePropertyChanged("BufferGeneral3")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BufferGeneral4() As String
            Get
                Return Me.BufferGeneral4Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.BufferGeneral4Field, value) <> true) Then
                    Me.BufferGeneral4Field = value
                    Me.RaisePropertyChanged("BufferGeneral4")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BufferGeneral5() As String
            Get
                Return Me.BufferGeneral5Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.BufferGeneral5Field, value) <> true) Then
                    Me.BufferGeneral5Field = value
                    Me.RaisePropertyChanged("BufferGeneral5")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BufferGeneral6() As String
            Get
                Return Me.BufferGeneral6Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.BufferGeneral6Field, value) <> true) Then
                    Me.BufferGeneral6Field = value
                    Me.RaisePropertyChanged("BufferGeneral6")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BufferGeneral7() As String
            Get
                Return Me.BufferGeneral7Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.BufferGeneral7Field, value) <> true) Then
                    Me.BufferGeneral7Field = value
                    Me.RaisePropertyChanged("BufferGeneral7")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BufferGeneral8() As String
            Get
                Return Me.BufferGeneral8Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.BufferGeneral8Field, value) <> true) Then
                    Me.BufferGeneral8Field = value
                    Me.RaisePropertyChanged("BufferGeneral8")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BuscadorP() As Boolean
            Get
                Return Me.BuscadorPField
            End Get
            Set
                If (Me.BuscadorPField.Equals(value) <> true) Then
                    Me.BuscadorPField = value
                    Me.RaisePropertyChanged("BuscadorP")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The setter fires only when a different array instance is assigned. Changing, adding or
        ''' removing entries inside the current array raises no PropertyChanged, so listeners see
        ''' element changes only when a new array is assigned. Each element must be of a type listed
        ''' in the KnownType attributes on the class, or serialization fails.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CapturasDinamicas() As Object()
            Get
                ' The caller gets the stored array, not a copy. An element of an unlisted type
                ' placed through it is accepted here, and it fails only later, when the object is
                ' serialized.
                Return Me.CapturasDinamicasField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CapturasDinamicasField, value) <> true) Then
                    Me.CapturasDinamicasField = value
                    Me.RaisePropertyChanged("CapturasDinamicas")
                End If
            End Set
        End Property

        ''' <summary>
        ''' CapturasDinamicas precedes Carpeta because 'p' (0x70) sorts before 'r' (0x72) at the
        ''' third character. Both come before ContratoXTercero, where 'a' meets 'o'.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Carpeta() As String
            Get
                Return Me.CarpetaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CarpetaField, value) <> true) Then
                    Me.CarpetaField = value
                    Me.RaisePropertyChanged("Carpeta")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ContratoXTercero() As Boolean
            Get
                Return Me.ContratoXTerceroField
            End Get
            Set
                If (Me.ContratoXTerceroField.Equals(value) <> true) Then
                    Me.ContratoXTerceroField = value
                    Me.RaisePropertyChanged("ContratoXTercero")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ContratoXTercero goes out before Cotizacion. The names share 'Co', and then 'n' (0x6E)
        ''' sorts before 't' (0x74).
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Cotizacion() As Boolean
            Get
                Return Me.CotizacionField
            End Get
            Set
                If (Me.CotizacionField.Equals(value) <> true) Then
                    Me.CotizacionField = value
                    Me.RaisePropertyChanged("Cotizacion")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The four Cta members sort by their fourth character: C, E, E, P. CtaEPagados precedes
        ''' CtaERecibidos because 'P' (0x50) sorts before 'R' (0x52). All four come before Ctivo,
        ''' since 'a' precedes 'i'.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CtaCRCurso() As String
            Get
                Return Me.CtaCRCursoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CtaCRCursoField, value) <> true) Then
                    Me.CtaCRCursoField = value
                    Me.RaisePropertyChanged("CtaCRCurso")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CtaEPagados() As String
            Get
                Return Me.CtaEPagadosField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CtaEPagadosField, value) <> true) Then
                    Me.CtaEPagadosField = value
                    Me.RaisePropertyChanged("CtaEPagados")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CtaERecibidos() As String
            Get
                Return Me.CtaERecibidosField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CtaERecibidosField, value) <> true) Then
                    Me.CtaERecibidosField = value
                    Me.RaisePropertyChanged("CtaERecibidos")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CtaPCurso() As String
            Get
                Return Me.CtaPCursoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CtaPCursoField, value) <> true) Then
                    Me.CtaPCursoField = value
                    Me.RaisePropertyChanged("CtaPCurso")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Ctivo() As Decimal
            Get
                Return Me.CtivoField
            End Get
            Set
                ' Decimal.Equals ignores scale, so 1.0D and 1.00D count as equal. Assigning 1.00D
                ' over 1.0D keeps the stored value with one decimal place, and raises no event.
                If (Me.CtivoField.Equals(value) <> true) Then
                    Me.CtivoField = value
                    Me.RaisePropertyChanged("Ctivo")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CtivoPrd() As Decimal
            Get
                Return Me.CtivoPrdField
            End Get
            Set
                ' The same scale rule applies here: a value that differs only in trailing zeros is
                ' not stored.
                If (Me.CtivoPrdField.Equals(value) <> true) Then
                    Me.CtivoPrdField = value
                    Me.RaisePropertyChanged("CtivoPrd")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Ctivo, CtivoPrd, CtivosxFondo is the wire order. The bare prefix comes first, then 'P'
        ''' (0x50) before 's' (0x73) at the sixth character.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CtivosxFondo() As String
            Get
                Return Me.CtivosxFondoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CtivosxFondoField, value) <> true) Then
                    Me.CtivosxFondoField = value
                    Me.RaisePropertyChanged("CtivosxFondo")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Cuentas, CuentasNovedad and CuentasVenta follow every Ct name, because 't' (0x74)
        ''' precedes 'u' (0x75). The bare Cuentas comes first as the shortest shared prefix.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Cuentas() As String
            Get
                Return Me.CuentasField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CuentasField, value) <> true) Then
                    Me.CuentasField = value
                    Me.RaisePropertyChanged("Cuentas")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CuentasNovedad() As String
            Get
                Return Me.CuentasNovedadField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CuentasNovedadField, value) <> true) Then
                    Me.CuentasNovedadField = value
                    Me.RaisePropertyChanged("CuentasNovedad")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CuentasVenta() As String
            Get
                Return Me.CuentasVentaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CuentasVentaField, value) <> true) Then
                    Me.CuentasVentaField = value
                    Me.RaisePropertyChanged("CuentasVenta")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DIVDIRECCION() As Boolean
            Get
                Return Me.DIVDIRECCIONField
            End Get
            Set
                If (Me.DIVDIRECCIONField.Equals(value) <> true) Then
                    Me.DIVDIRECCIONField = value
                    Me.RaisePropertyChanged("DIVDIRECCION")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DIVIDENA() As Boolean
            Get
                Return Me.DIVIDENAField
            End Get
            Set
                If (Me.DIVIDENAField.Equals(value) <> true) Then
                    Me.DIVIDENAField = value
                    Me.RaisePropertyChanged("DIVIDENA")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Only assigning a different PProyecto instance raises PropertyChanged. Changes made to
        ''' properties of the current instance are not reported through this event.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DataProyecto() As PProyecto
            Get
                ' Returns the stored PProyecto itself, so callers can modify it in place. Such
                ' changes reach the wire on the next serialization even though no event marked
                ' them.
                Return Me.DataProyectoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DataProyectoField, value) <> true) Then
                    Me.DataProyectoField = value
                    Me.RaisePropertyChanged("DataProyecto")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Like the other array members, this raises PropertyChanged only when a new array is
        ''' assigned. Edits to elements inside the existing array go unnoticed.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DetallePuente() As DetallePuente()
            Get
                ' Returns the array this object holds. Writing an element through the result
                ' changes this object's state directly.
                Return Me.DetallePuenteField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DetallePuenteField, value) <> true) Then
                    Me.DetallePuenteField = value
                    Me.RaisePropertyChanged("DetallePuente")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Within E the order is EConexiones, EExtractoMov, EProductosxFondo, ETransacciones,
        ''' ETransaccionesxFondo, Empresa, ExtratoMov. Uppercase second letters (0x41 to 0x5A) sort
        ''' before lowercase ones, and a name that is a prefix of another comes first.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EConexiones() As String
            Get
                Return Me.EConexionesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EConexionesField, value) <> true) Then
                    Me.EConexionesField = value
                    Me.RaisePropertyChanged("EConexiones")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EExtractoMov() As String
            Get
                Return Me.EExtractoMovField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EExtractoMovField, value) <> true) Then
                    Me.EExtractoMovField = value
                    Me.RaisePropertyChanged("EExtractoMov")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EProductosxFondo() As String
            Get
                Return Me.EProductosxFondoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EProductosxFondoField, value) <> true) Then
                    Me.EProductosxFondoField = value
                    Me.RaisePropertyChanged("EProductosxFondo")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ETransacciones() As String
            Get
                Return Me.ETransaccionesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ETransaccionesField, value) <> true) Then
                    Me.ETransaccionesField = value
                    Me.RaisePropertyChanged("ETransacciones")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ETransaccionesxFondo() As String
            Get
                Return Me.ETransaccionesxFondoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ETransaccionesxFondoField, value) <> true) Then
                    Me.ETransaccionesxFondoField = value
                    Me.RaisePropertyChanged("ETransaccionesxFondo")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Empresa() As String
            Get
                Return Me.EmpresaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EmpresaField, value) <> true) Then
                    Me.EmpresaField = value
                    Me.RaisePropertyChanged("Empresa")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ExtratoMov() As String
            Get
                Return Me.ExtratoMovField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ExtratoMovField, value) <> true) Then
                    Me.ExtratoMovField = value
                    Me.RaisePropertyChanged("ExtratoMov")
                End If
            End Set
        End Property

        ''' <summary>
        ''' FLiqParcial is written before Fondeadores, because 'L' (0x4C) sorts before 'o' (0x6F).
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FLiqParcial() As String
            Get
                Return Me.FLiqParcialField
            End Get
            Set
                If (Object.ReferenceEquals(Me.FLiqParcialField, value) <> true) Then
                    Me.FLiqParcialField = value
                    Me.RaisePropertyChanged("FLiqParcial")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Replacing an individual Fondeador inside this array raises no event. Only assigning a
        ''' new array does.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Fondeadores() As Fondeador()
            Get
                ' The array handed out is the one stored, so an element replaced through it is
                ' also replaced here and goes out on the next serialization.
                Return Me.FondeadoresField
            End Get
            Set
                If (Object.ReferenceEquals(Me.FondeadoresField, value) <> true) Then
                    ' Keeps the caller's array reference rather than a copy. The caller can still
                    ' change the elements this object holds after the assignment.
                    Me.FondeadoresField = value
                    Me.RaisePropertyChanged("Fondeadores")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Grupos() As String
            Get
                Return Me.GruposField
            End Get
            Set
                If (Object.ReferenceEquals(Me.GruposField, value) <> true) Then
                    Me.GruposField = value
                    Me.RaisePropertyChanged("Grupos")
                End If
            End Set
        End Property

        ''' <summary>
        ''' IPOrigen and the three IU names precede every Id name and IncluirCtasCerradas, because
        ''' 'P' (0x50) and 'U' (0x55) sort before 'd' (0x64) and 'n' (0x6E).
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IPOrigen() As String
            Get
                Return Me.IPOrigenField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IPOrigenField, value) <> true) Then
                    Me.IPOrigenField = value
                    Me.RaisePropertyChanged("IPOrigen")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IUAdministrativo() As String
            Get
                Return Me.IUAdministrativoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IUAdministrativoField, value) <> true) Then
                    Me.IUAdministrativoField = value
                    Me.RaisePropertyChanged("IUAdministrativo")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IUEmpresa() As String
            Get
                Return Me.IUEmpresaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IUEmpresaField, value) <> true) Then
                    Me.IUEmpresaField = value
                    Me.RaisePropertyChanged("IUEmpresa")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IURepresentante() As String
            Get
                Return Me.IURepresentanteField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IURepresentanteField, value) <> true) Then
                    Me.IURepresentanteField = value
                    Me.RaisePropertyChanged("IURepresentante")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdCuentaActual() As String
            Get
                Return Me.IdCuentaActualField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IdCuentaActualField, value) <> true) Then
                    Me.IdCuentaActualField = value
                    Me.RaisePropertyChanged("IdCuentaActual")
                End If
            End Set
        End Property

        ''' <summary>
        ''' IdTrxActual precedes IdTrxPCuota, since 'A' sorts before 'P'. Both follow IdCuentaActual
        ''' ('C' before 'T') and precede IdUsuarioCuentaActual ('T' before 'U').
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdTrxActual() As String
            Get
                Return Me.IdTrxActualField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IdTrxActualField, value) <> true) Then
                    Me.IdTrxActualField = value
                    Me.RaisePropertyChanged("IdTrxActual")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdTrxPCuota() As String
            Get
                Return Me.IdTrxPCuotaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IdTrxPCuotaField, value) <> true) Then
                    Me.IdTrxPCuotaField = value
                    Me.RaisePropertyChanged("IdTrxPCuota")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdUsuarioCuentaActual() As String
            Get
                Return Me.IdUsuarioCuentaActualField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IdUsuarioCuentaActualField, value) <> true) Then
                    Me.IdUsuarioCuentaActualField = value
                    Me.RaisePropertyChanged("IdUsuarioCuentaActual")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IncluirCtasCerradas() As Boolean
            Get
                Return Me.IncluirCtasCerradasField
            End Get
            Set
                If (Me.IncluirCtasCerradasField.Equals(value) <> true) Then
                    Me.IncluirCtasCerradasField = value
                    Me.RaisePropertyChanged("IncluirCtasCerradas")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The declaration position of this member has no effect on the wire. Without an Order, it
        ''' is written in ordinal name order, after LectorCodigo-style names only if its name sorts
        ''' there.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LorrinixFin() As LorrinixFin
            Get
                ' Nothing until it is assigned or deserialized, so callers that read members of
                ' the result need to check for Nothing first.
                Return Me.LorrinixFinField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LorrinixFinField, value) <> true) Then
                    Me.LorrinixFinField = value
                    Me.RaisePropertyChanged("LorrinixFin")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The element is named LorrinixTec after the property, not LorrinixTecnicos after the
        ''' type, and the same literal goes to RaisePropertyChanged. It follows LorrinixFin because
        ''' 'F' (0x46) sorts before 'T' (0x54).
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LorrinixTec() As LorrinixTecnicos
            Get
                Return Me.LorrinixTecField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LorrinixTecField, value) <> true) Then
                    Me.LorrinixTecField = value
                    Me.RaisePropertyChanged("LorrinixTec")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Written before LorrinixFin and LorrinixTec although declared after them. Comparing 'Le'
        ''' with 'Lo' is decided by 'e' (0x65) sorting before 'o' (0x6F).
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LectorCodigo() As String
            Get
                Return Me.LectorCodigoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LectorCodigoField, value) <> true) Then
                    Me.LectorCodigoField = value
                    Me.RaisePropertyChanged("LectorCodigo")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Also written before LorrinixFin: 'Loc' against 'Lor' gives 'c' (0x63) before 'r' (0x72).
        ''' The resulting order is LectorCodigo, LocalStorage, LorrinixFin, LorrinixTec.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LocalStorage() As String
            Get
                Return Me.LocalStorageField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LocalStorageField, value) <> true) Then
                    Me.LocalStorageField = value
                    Me.RaisePropertyChanged("LocalStorage")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MemoPuente() As String
            Get
                Return Me.MemoPuenteField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MemoPuenteField, value) <> true) Then
                    Me.MemoPuenteField = value
                    Me.RaisePropertyChanged("MemoPuente")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Written after MemoPuente, because 'm' (0x6D) sorts before 'n' (0x6E) at the third
        ''' character, and before ModeloVenta and Movimientos.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Menu() As String
            Get
                Return Me.MenuField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MenuField, value) <> true) Then
                    Me.MenuField = value
                    Me.RaisePropertyChanged("Menu")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ModeloVenta() As String
            Get
                Return Me.ModeloVentaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ModeloVentaField, value) <> true) Then
                    Me.ModeloVentaField = value
                    Me.RaisePropertyChanged("ModeloVenta")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ModeloVenta precedes Movimientos, because 'd' (0x64) sorts before 'v' (0x76) at the
        ''' third character.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Movimientos() As String
            Get
                Return Me.MovimientosField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MovimientosField, value) <> true) Then
                    Me.MovimientosField = value
                    Me.RaisePropertyChanged("Movimientos")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NegCuentas() As String
            Get
                Return Me.NegCuentasField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NegCuentasField, value) <> true) Then
                    Me.NegCuentasField = value
                    Me.RaisePropertyChanged("NegCuentas")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ObsLocal() As Boolean
            Get
                Return Me.ObsLocalField
            End Get
            Set
                If (Me.ObsLocalField.Equals(value) <> true) Then
                    Me.ObsLocalField = value
                    Me.RaisePropertyChanged("ObsLocal")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PaginaHome() As String
            Get
                Return Me.PaginaHomeField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PaginaHomeField, value) <> true) Then
                    Me.PaginaHomeField = value
                    Me.RaisePropertyChanged("PaginaHome")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PerfilUsuario() As String
            Get
                Return Me.PerfilUsuarioField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PerfilUsuarioField, value) <> true) Then
                    Me.PerfilUsuarioField = value
                    Me.RaisePropertyChanged("PerfilUsuario")
                End If
            End Set
        End Property

        ''' <summary>
        ''' PerfilUsuario precedes Personas, because 'f' (0x66) sorts before 's' (0x73) at the
        ''' fourth character. Both follow PaginaHome, where 'a' meets 'e'.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Personas() As String
            Get
                Return Me.PersonasField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PersonasField, value) <> true) Then
                    Me.PersonasField = value
                    Me.RaisePropertyChanged("Personas")
                End If
            End Set
        End Property

        ''' <summary>
        ''' A missing element leaves 0 here as well, indistinguishable from an explicit 0.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PrestamoActual() As Integer
            Get
                Return Me.PrestamoActualField
            End Get
            Set
                If (Me.PrestamoActualField.Equals(value) <> true) Then
                    Me.PrestamoActualField = value
                    ' A handler that sets PrestamoActual again re-enters this setter. Setting the
                    ' value just stored, say 5 over 5, returns without an event. Setting 6 stores
                    ' it and raises a second event before the first handler returns.
                    Me.RaisePropertyChanged("PrestamoActual")
                End If
            End Set
        End Property

        ''' <summary>
        ''' PrestamoActual goes out before Prestamos: after the shared 'Prestamo', 'A' (0x41) sorts
        ''' before 's' (0x73). Procesos follows both, as 'e' precedes 'o' at the third character.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Prestamos() As String
            Get
                Return Me.PrestamosField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PrestamosField, value) <> true) Then
                    Me.PrestamosField = value
                    Me.RaisePropertyChanged("Prestamos")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Procesos() As String
            Get
                Return Me.ProcesosField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ProcesosField, value) <> true) Then
                    Me.ProcesosField = value
                    Me.RaisePropertyChanged("Procesos")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReasignaUsuario() As String
            Get
                Return Me.ReasignaUsuarioField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ReasignaUsuarioField, value) <> true) Then
                    Me.ReasignaUsuarioField = value
                    Me.RaisePropertyChanged("ReasignaUsuario")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ReasignaUsuario precedes ReplicaContratos, because 'a' sorts before 'p' at the third
        ''' character.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReplicaContratos() As String
            Get
                Return Me.ReplicaContratosField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ReplicaContratosField, value) <> true) Then
                    Me.ReplicaContratosField = value
                    Me.RaisePropertyChanged("ReplicaContratos")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ServerPath() As String
            Get
                Return Me.ServerPathField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ServerPathField, value) <> true) Then
                    Me.ServerPathField = value
                    Me.RaisePropertyChanged("ServerPath")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property SuperUsuario() As String
            Get
                Return Me.SuperUsuarioField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SuperUsuarioField, value) <> true) Then
                    Me.SuperUsuarioField = value
                    Me.RaisePropertyChanged("SuperUsuario")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ServerPath, SuperUsuario, Syncforzada is the wire order. The second characters 'e', 'u'
        ''' and 'y' decide it.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Syncforzada() As Boolean
            Get
                Return Me.SyncforzadaField
            End Get
            Set
                If (Me.SyncforzadaField.Equals(value) <> true) Then
                    Me.SyncforzadaField = value
                    Me.RaisePropertyChanged("Syncforzada")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TDocIUEmpresa() As String
            Get
                Return Me.TDocIUEmpresaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TDocIUEmpresaField, value) <> true) Then
                    Me.TDocIUEmpresaField = value
                    Me.RaisePropertyChanged("TDocIUEmpresa")
                End If
            End Set
        End Property

        ''' <summary>
        ''' TDocIUEmpresa comes before Tercero, because uppercase 'D' (0x44) sorts before lowercase
        ''' 'e' (0x65).
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Tercero() As String
            Get
                Return Me.TerceroField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TerceroField, value) <> true) Then
                    Me.TerceroField = value
                    Me.RaisePropertyChanged("Tercero")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoDocUsuarioActivo() As String
            Get
                Return Me.TipoDocUsuarioActivoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TipoDocUsuarioActivoField, value) <> true) Then
                    Me.TipoDocUsuarioActivoField = value
                    Me.RaisePropertyChanged("TipoDocUsuarioActivo")
                End If
            End Set
        End Property

        ''' <summary>
        ''' TipoDocUsuarioActivo precedes TipoUsuario, since 'D' sorts before 'U'. TransaccionMenu
        ''' follows both, since 'i' sorts before 'r'.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoUsuario() As String
            Get
                Return Me.TipoUsuarioField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TipoUsuarioField, value) <> true) Then
                    Me.TipoUsuarioField = value
                    Me.RaisePropertyChanged("TipoUsuario")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TransaccionMenu() As String
            Get
                Return Me.TransaccionMenuField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TransaccionMenuField, value) <> true) Then
                    Me.TransaccionMenuField = value
                    Me.RaisePropertyChanged("TransaccionMenu")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property URLBase() As String
            Get
                Return Me.URLBaseField
            End Get
            Set
                If (Object.ReferenceEquals(Me.URLBaseField, value) <> true) Then
                    Me.URLBaseField = value
                    Me.RaisePropertyChanged("URLBase")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property URLStorage() As String
            Get
                Return Me.URLStorageField
            End Get
            Set
                If (Object.ReferenceEquals(Me.URLStorageField, value) <> true) Then
                    Me.URLStorageField = value
                    Me.RaisePropertyChanged("URLStorage")
                End If
            End Set
        End Property

        ''' <summary>
        ''' URLBase and URLStorage come before UnidadTiempo, because 'R' (0x52) sorts before 'n'
        ''' (0x6E). The two Usuario names follow, with UsuarioActivo first ('A' before 'S').
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property UnidadTiempo() As String
            Get
                Return Me.UnidadTiempoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.UnidadTiempoField, value) <> true) Then
                    Me.UnidadTiempoField = value
                    Me.RaisePropertyChanged("UnidadTiempo")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property UsuarioActivo() As String
            Get
                Return Me.UsuarioActivoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.UsuarioActivoField, value) <> true) Then
                    Me.UsuarioActivoField = value
                    Me.RaisePropertyChanged("UsuarioActivo")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Only assigning a different UsuarioSistema instance raises PropertyChanged here. Edits to
        ''' the instance already held are not reported.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property UsuarioSistema() As UsuarioSistema
            Get
                ' May return Nothing: no constructor fills the field, and a nil or missing element
                ' leaves it empty.
                Return Me.UsuarioSistemaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.UsuarioSistemaField, value) <> true) Then
                    Me.UsuarioSistemaField = value
                    Me.RaisePropertyChanged("UsuarioSistema")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property VAmortizacion() As Boolean
            Get
                Return Me.VAmortizacionField
            End Get
            Set
                If (Me.VAmortizacionField.Equals(value) <> true) Then
                    Me.VAmortizacionField = value
                    Me.RaisePropertyChanged("VAmortizacion")
                End If
            End Set
        End Property

        ''' <summary>
        ''' A missing element leaves 0, which cannot be distinguished from an explicit 0.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property WResolucion() As Integer
            Get
                Return Me.WResolucionField
            End Get
            Set
                If (Me.WResolucionField.Equals(value) <> true) Then
                    Me.WResolucionField = value
                    Me.RaisePropertyChanged("WResolucion")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property XMLBotonesCredito() As String
            Get
                Return Me.XMLBotonesCreditoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.XMLBotonesCreditoField, value) <> true) Then
                    Me.XMLBotonesCreditoField = value
                    Me.RaisePropertyChanged("XMLBotonesCredito")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The seven XML members are written by the letters after the prefix: Botones, then
        ''' Carpetas, ConfigPagos and ControlTiempo ('a' before 'o', then 'f' before 't'), then Doc,
        ''' Mascara and Preguntas.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property XMLCarpetas() As String
            Get
                Return Me.XMLCarpetasField
            End Get
            Set
                If (Object.ReferenceEquals(Me.XMLCarpetasField, value) <> true) Then
                    Me.XMLCarpetasField = value
                    Me.RaisePropertyChanged("XMLCarpetas")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property XMLConfigPagos() As String
            Get
                Return Me.XMLConfigPagosField
            End Get
            Set
                If (Object.ReferenceEquals(Me.XMLConfigPagosField, value) <> true) Then
                    Me.XMLConfigPagosField = value
                    Me.RaisePropertyChanged("XMLConfigPagos")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property XMLControlTiempo() As String
            Get
                Return Me.XMLControlTiempoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.XMLControlTiempoField, value) <> true) Then
                    Me.XMLControlTiempoField = value
                    Me.RaisePropertyChanged("XMLControlTiempo")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property XMLDocLocal() As String
            Get
                Return Me.XMLDocLocalField
            End Get
            Set
                If (Object.ReferenceEquals(Me.XMLDocLocalField, value) <> true) Then
                    Me.XMLDocLocalField = value
                    Me.RaisePropertyChanged("XMLDocLocal")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property XMLMascaraDir() As String
            Get
                Return Me.XMLMascaraDirField
            End Get
            Set
                If (Object.ReferenceEquals(Me.XMLMascaraDirField, value) <> true) Then
                    Me.XMLMascaraDirField = value
                    Me.RaisePropertyChanged("XMLMascaraDir")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property XMLPreguntas() As String
            Get
                Return Me.XMLPreguntasField
            End Get
            Set
                If (Object.ReferenceEquals(Me.XMLPreguntasField, value) <> true) Then
                    Me.XMLPreguntasField = value
                    Me.RaisePropertyChanged("XMLPreguntas")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Because the name starts in lowercase, this member is written after every member whose
        ''' name starts with an uppercase letter, including XMLPreguntas. Renaming it with an
        ''' uppercase first letter changes both its element name and its position.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property guardaSolicitud() As Boolean
            Get
                Return Me.guardaSolicitudField
            End Get
            Set
                If (Me.guardaSolicitudField.Equals(value) <> true) Then
                    Me.guardaSolicitudField = value
                    Me.RaisePropertyChanged("guardaSolicitud")
                End If
            End Set
        End Property

        ''' <summary>
        ''' guardaSolicitud, predefinidaLista and the names beginning with s follow in lowercase
        ''' order: g, p, s.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property predefinidaLista() As String
            Get
                Return Me.predefinidaListaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.predefinidaListaField, value) <> true) Then
                    Me.predefinidaListaField = value
                    Me.RaisePropertyChanged("predefinidaLista")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Written before every sData name, since 'C' (0x43) sorts before 'D' (0x44).
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property sCuotaActual() As String
            Get
                Return Me.sCuotaActualField
            End Get
            Set
                If (Object.ReferenceEquals(Me.sCuotaActualField, value) <> true) Then
                    Me.sCuotaActualField = value
                    Me.RaisePropertyChanged("sCuotaActual")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property sData1() As String
            Get
                Return Me.sData1Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.sData1Field, value) <> true) Then
                    Me.sData1Field = value
                    Me.RaisePropertyChanged("sData1")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property sData2() As String
            Get
                Return Me.sData2Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.sData2Field, value) <> true) Then
                    Me.sData2Field = value
                    Me.RaisePropertyChanged("sData2")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property sData3() As String
            Get
                Return Me.sData3Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.sData3Field, value) <> true) Then
                    Me.sData3Field = value
                    Me.RaisePropertyChanged("sData3")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property sData4() As String
            Get
                Return Me.sData4Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.sData4Field, value) <> true) Then
                    Me.sData4Field = value
                    Me.RaisePropertyChanged("sData4")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Written as xs:dateTime. A Utc value is sent with a Z. A Local value is sent with the
        ''' sender's offset and read back as Local time in the receiver's zone, so the clock reading
        ''' can differ across machines.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property sData5() As Date
            Get
                Return Me.sData5Field
            End Get
            Set
                ' Date.Equals compares ticks only and ignores Kind. Assigning the same instant
                ' marked Utc over one marked Local or Unspecified keeps the old Kind and raises no
                ' event.
                If (Me.sData5Field.Equals(value) <> true) Then
                    Me.sData5Field = value
                    Me.RaisePropertyChanged("sData5")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property sData6() As Date
            Get
                Return Me.sData6Field
            End Get
            Set
                ' The same ticks-only comparison applies here, so a change in Kind alone is not
                ' stored.
                If (Me.sData6Field.Equals(value) <> true) Then
                    Me.sData6Field = value
                    Me.RaisePropertyChanged("sData6")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property sData7() As String
            Get
                Return Me.sData7Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.sData7Field, value) <> true) Then
                    Me.sData7Field = value
                    Me.RaisePropertyChanged("sData7")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property sData8() As String
            Get
                Return Me.sData8Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.sData8Field, value) <> true) Then
                    Me.sData8Field = value
                    Me.RaisePropertyChanged("sData8")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Comes after sData8 rather than among the numbered ones, because the digit '8' (0x38)
        ''' sorts before 'A' (0x41).
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property sDataActivos() As String
            Get
                Return Me.sDataActivosField
            End Get
            Set
                If (Object.ReferenceEquals(Me.sDataActivosField, value) <> true) Then
                    Me.sDataActivosField = value
                    Me.RaisePropertyChanged("sDataActivos")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property sDataGastos() As String
            Get
                Return Me.sDataGastosField
            End Get
            Set
                If (Object.ReferenceEquals(Me.sDataGastosField, value) <> true) Then
                    Me.sDataGastosField = value
                    Me.RaisePropertyChanged("sDataGastos")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property sDataPasivos() As String
            Get
                Return Me.sDataPasivosField
            End Get
            Set
                If (Object.ReferenceEquals(Me.sDataPasivosField, value) <> true) Then
                    Me.sDataPasivosField = value
                    Me.RaisePropertyChanged("sDataPasivos")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property sDataUsuarios() As String
            Get
                Return Me.sDataUsuariosField
            End Get
            Set
                If (Object.ReferenceEquals(Me.sDataUsuariosField, value) <> true) Then
                    Me.sDataUsuariosField = value
                    Me.RaisePropertyChanged("sDataUsuarios")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Written after every sData name, since 'D' (0x44) sorts before 'P' (0x50). It comes
        ''' before streamReader, where uppercase 'P' meets lowercase 't'.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property sPrestamosaPagar() As String
            Get
                Return Me.sPrestamosaPagarField
            End Get
            Set
                If (Object.ReferenceEquals(Me.sPrestamosaPagarField, value) <> true) Then
                    Me.sPrestamosaPagarField = value
                    Me.RaisePropertyChanged("sPrestamosaPagar")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property streamReader() As String
            Get
                Return Me.streamReaderField
            End Get
            Set
                If (Object.ReferenceEquals(Me.streamReaderField, value) <> true) Then
                    Me.streamReaderField = value
                    Me.RaisePropertyChanged("streamReader")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The last member on the wire: streamReader's 's' (0x73) sorts before 't' (0x74), and no
        ''' other name starts with a later character.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property trxLista() As String
            Get
                Return Me.trxListaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.trxListaField, value) <> true) Then
                    Me.trxListaField = value
                    Me.RaisePropertyChanged("trxLista")
                End If
            End Set
        End Property

        ''' <summary>
        ''' This event is raised only from RaisePropertyChanged, which the setters call after the
        ''' field has changed. It is never raised for ExtensionData.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Every setter funnels through here after storing the new value, so listeners always read
        ''' the updated value when the event arrives. RaiseEvent does nothing when there are no
        ''' subscribers, so a freshly deserialized object raises no visible events while its members
        ''' are being filled in. The event runs synchronously on the thread of whoever called the
        ''' setter.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The name passed in is the literal text each setter supplies. It must stay identical
            ' to the property name, because bindings that listen for a specific name ignore any
            ' other string. When a property is renamed, its string has to be renamed by hand as
            ' well.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
