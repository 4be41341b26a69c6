' Defines a request record that carries amounts, rates, terms, a date, status and document
' strings, and nested arrays of other contract types between the two ends of a service, through
' DataContractSerializer. Each public property wraps one private backing field. Each setter stores
' the value and calls RaisePropertyChanged only when it judges the value changed, and that call
' fires PropertyChanged so bound listeners can refresh. Strings, arrays, single objects and the
' XElement are compared by reference, while Integer, Double and Date members are compared with
' Equals, so the two groups decide "changed" differently. ExtensionData keeps incoming elements
' the contract does not define, so they survive a read-modify-write round trip.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.ComponentModel

Namespace SRVLorrinix7
''' <summary>
''' The KnownType list tells DataContractSerializer which concrete types it may meet where a member
''' is declared loosely. Personas is typed Object(), so an element such as a Persona, PJuridica or
''' PNatural deserializes only because that type is listed here. An unlisted runtime type makes
''' serialization throw. Arrays are listed apart from their element types because the serializer
''' treats T and T() as separate contracts. DebuggerStepThrough makes the debugger step over these
''' accessors, so a breakpoint must be set inside one to stop there.
''' </summary>
<Serializable()>
<KnownType(GetType(Totales))>
<KnownType(GetType(IFinanciera))>
<KnownType(GetType(ProyPagosDetalle))>
<KnownType(GetType(ProyPagosDetalle()))>
<DebuggerStepThrough()>
<KnownType(GetType(Object()))>
<KnownType(GetType(Stream))>
<KnownType(GetType(MemoryStream))>
<KnownType(GetType(OInternacionales))>
<KnownType(GetType(PCuentas()))>
<KnownType(GetType(PCuentas))>
<KnownType(GetType(Festivos))>
<KnownType(GetType(Festivos()))>
<KnownType(GetType(UsuarioSistema))>
<KnownType(GetType(LorrinixTecnicos))>
<KnownType(GetType(LorrinixFin))>
<KnownType(GetType(DetallePuente))>
<KnownType(GetType(DetallePuente()))>
<KnownType(GetType(Parametros))>
<KnownType(GetType(PDinamicasContrato))>
<KnownType(GetType(PDinamicasContrato()))>
<KnownType(GetType(PContrato))>
<KnownType(GetType(PContrato()))>
<KnownType(GetType(PJuridica))>
<KnownType(GetType(PNatural))>
<KnownType(GetType(Fondeador))>
<KnownType(GetType(Fondeador()))>
<KnownType(GetType(ProcesosEA))>
<KnownType(GetType(PlantillaxAsociado))>
<KnownType(GetType(PlantillaxAsociado()))>
<KnownType(GetType(IReferencias))>
<KnownType(GetType(IReferencias()))>
<KnownType(GetType(IOcupacion))>
<KnownType(GetType(Direccion))>
<KnownType(GetType(Direccion()))>
<KnownType(GetType(IArchivos))>
<KnownType(GetType(IArchivos()))>
<KnownType(GetType(Persona))>
<KnownType(GetType(Asociados))>
<KnownType(GetType(Asociados()))>
<KnownType(GetType(ProyNovedadDetalle))>
<KnownType(GetType(ProyNovedadDetalle()))>
<KnownType(GetType(ProyNovedadV2))>
<KnownType(GetType(ProyCompraDetalle))>
<KnownType(GetType(ProyCompraDetalle()))>
<KnownType(GetType(ProyCompra))>
<KnownType(GetType(DPago))>
<KnownType(GetType(DPago()))>
<KnownType(GetType(ProyPagos))>
<KnownType(GetType(DetTRX))>
<KnownType(GetType(DetTRX()))>
<KnownType(GetType(DiarioTRX))>
<KnownType(GetType(VbusuariosSistema))>
<KnownType(GetType(Respuesta))>
<KnownType(GetType(Respuesta()))>
<KnownType(GetType(DetalleItemEstructura))>
<KnownType(GetType(DetalleItemEstructura()))>
<KnownType(GetType(ItemEstructura))>
<KnownType(GetType(ItemEstructura()))>
<KnownType(GetType(Estructura))>
<KnownType(GetType(Pregunta))>
<KnownType(GetType(Pregunta()))>
<KnownType(GetType(VerificacionT))>
<KnownType(GetType(VerificacionT()))>
<KnownType(GetType(Credito))>
<KnownType(GetType(Causales))>
<KnownType(GetType(Causales()))>
<KnownType(GetType(Cuenta))>
<KnownType(GetType(ProyPagosF))>
<KnownType(GetType(PProyecto))>
<KnownType(GetType(ProyVentasDetalle()))>
<KnownType(GetType(Proyecto))>
<KnownType(GetType(ProyVentas))>
<KnownType(GetType(ProyVentasDetalle))>
<KnownType(GetType(Ventas))>
<KnownType(GetType(DPrestamo))>
<KnownType(GetType(DPrestamo()))>
<KnownType(GetType(Prestamos))>
<KnownType(GetType(Transacciones))>
<KnownType(GetType(MarshalByRefObject))>
<KnownType(GetType(CompositeType))>
<DataContract(Name:="Solicitud", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex")>
<System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
Public Class Solicitud
    Implements IExtensibleDataObject, INotifyPropertyChanged

    ''' <summary>
    ''' DataContractSerializer fills this field on read with members it cannot map to a DataMember,
    ''' and writes them back on write, so data from a wider contract is not dropped. NonSerialized
    ''' affects only the runtime formatters such as BinaryFormatter, not the data-contract path.
    ''' </summary>
    <NonSerialized()>
    Private extensionDataField As ExtensionDataObject

    ''' <summary>
    ''' OptionalField lets the runtime formatters read older payloads that lack this field. The
    ''' field is then left at its default: Nothing for references, 0 for DiasField, ValorField and
    ''' the other numbers, and Date.MinValue for FechaField. The same attribute is repeated on every
    ''' backing field below.
    ''' </summary>
    <OptionalField()>
    Private AdicionalesField As String
    <OptionalField()>
    Private CausalesField As Global.Fachada.SRVLorrinix7.Causales()
    <OptionalField()>
    Private CausalesTempField As Global.Fachada.SRVLorrinix7.Causales()
    <OptionalField()>
    Private ComercialField As String
    <OptionalField()>
    Private CreditoField As Global.Fachada.SRVLorrinix7.Credito
    <OptionalField()>
    Private CuentaDesembolsoField As String
    <OptionalField()>
    Private DescripcionField As String
    <OptionalField()>
    Private DiasField As Integer
    <OptionalField()>
    Private EstadoField As String
    <OptionalField()>
    Private EstadoAField As String
    <OptionalField()>
    Private EstadoGeneralField As String
    <OptionalField()>
    Private EstadoPField As String
    <OptionalField()>
    Private EstadoPAField As String
    <OptionalField()>
    Private EstadoPrestamoField As String
    <OptionalField()>
    Private FechaField As Date
    <OptionalField()>
    Private IdLorrinixField As String
    <OptionalField()>
    Private IdPrestamoField As String
    <OptionalField()>
    Private IdSolicitudField As String
    <OptionalField()>
    Private InteresField As Double
    <OptionalField()>
    Private KAsociadaField As String
    <OptionalField()>
    Private NDocField As String
    <OptionalField()>
    Private NDocFuncionarioField As String
    <OptionalField()>
    Private NDocFuncionarioAField As String
    <OptionalField()>
    Private OFCodigoField As String
    <OptionalField()>
    Private ObservacionField As String
    <OptionalField()>
    Private PGCodigoField As String
    <OptionalField()>
    Private PValorAdminField As Double
    <OptionalField()>
    Private PersonasField As Object()
    <OptionalField()>
    Private PlazoField As Integer
    <OptionalField()>
    Private PlazoInicialField As Integer
    <OptionalField()>
    Private PrioridadField As String
    <OptionalField()>
    Private ProductoField As String
    <OptionalField()>
    Private SEGFactorField As Double
    <OptionalField()>
    Private SolidariosField As String
    <OptionalField()>
    Private TDocField As String
    <OptionalField()>
    Private TDocFuncionarioField As String
    <OptionalField()>
    Private TDocFuncionarioAField As String
    <OptionalField()>
    Private TasaInicialField As Double
    <OptionalField()>
    Private TipoDesembolsoField As String
    <OptionalField()>
    Private ValorField As Double
    <OptionalField()>
    Private ValorAporteField As Double
    <OptionalField()>
    Private ValorCuotaField As Double
    <OptionalField()>
    Private ValorInicialField As Double
    <OptionalField()>
    Private ValorSeguroField As Double
    <OptionalField()>
    Private ValoradminField As Double
    <OptionalField()>
    Private VerificacionTField As Global.Fachada.SRVLorrinix7.VerificacionT()
    <OptionalField()>
    Private VerificacionTTempField As Global.Fachada.SRVLorrinix7.VerificacionT()
    <OptionalField()>
    Private XMLSolidariosField As XElement

    ''' <summary>
    ''' This property is not a DataMember, and its setter raises no PropertyChanged, unlike every
    ''' other setter in the class. The serializer reaches it through IExtensibleDataObject rather
    ''' than as a named element.
    ''' </summary>
    Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
        Get
            Return extensionDataField
        End Get
        Set(ByVal value As ExtensionDataObject)
            extensionDataField = value
        End Set
    End Property

    ''' <summary>
    ''' With no Name given, the XML element name is the property name verbatim, so renaming a
    ''' property breaks the match with the peer. With no Order given, the serializer writes members
    ''' in ordinal name order. The declarations follow that order, with uppercase before lowercase,
    ''' so PValorAdmin comes before Personas and Valoradmin comes after ValorSeguro.
    ''' </summary>
    <DataMember()>
    Public Property Adicionales() As String
        Get
            Return AdicionalesField
        End Get
        Set(ByVal value As String)
            ' Strings are compared by reference, not by text. Assigning a "ABC" built at run time
            ' over a stored literal "ABC" counts as a change and raises the event. Reassigning the
            ' same instance, or Nothing over Nothing, raises nothing.
            If Not Object.ReferenceEquals(AdicionalesField, value) Then
                AdicionalesField = value
                ' The field is written before the event fires, so a handler that reads Adicionales
                ' sees the new value.
                RaisePropertyChanged("Adicionales")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The property shares its name with its element type, so the type is written with the full
    ''' Global path; a bare Causales inside the class would resolve to the property.
    ''' </summary>
    <DataMember()>
    Public Property Causales() As Global.Fachada.SRVLorrinix7.Causales()
        Get
            Return CausalesField
        End Get
        Set(ByVal value As Global.Fachada.SRVLorrinix7.Causales())
            ' Reference comparison means that editing elements and then assigning the same array
            ' instance back raises nothing. A new array must be assigned to notify listeners.
            If Not Object.ReferenceEquals(CausalesField, value) Then
                CausalesField = value
                RaisePropertyChanged("Causales")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property CausalesTemp() As Global.Fachada.SRVLorrinix7.Causales()
        Get
            Return CausalesTempField
        End Get
        Set(ByVal value As Global.Fachada.SRVLorrinix7.Causales())
            If Not Object.ReferenceEquals(CausalesTempField, value) Then
                CausalesTempField = value
                RaisePropertyChanged("CausalesTemp")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Comercial() As String
        Get
            Return ComercialField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(ComercialField, value) Then
                ComercialField = value
                RaisePropertyChanged("Comercial")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Credito is a single nested object compared by reference. Changes to its own members do not
    ''' surface as a Credito notification here.
    ''' </summary>
    <DataMember()>
    Public Property Credito() As Global.Fachada.SRVLorrinix7.Credito
        Get
            Return CreditoField
        End Get
        Set(ByVal value As Global.Fachada.SRVLorrinix7.Credito)
            ' Assigning a different Credito instance with identical contents still raises the
            ' event, because only identity is checked.
            If Not Object.ReferenceEquals(CreditoField, value) Then
                CreditoField = value
                RaisePropertyChanged("Credito")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property CuentaDesembolso() As String
        Get
            Return CuentaDesembolsoField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(CuentaDesembolsoField, value) Then
                CuentaDesembolsoField = value
                RaisePropertyChanged("CuentaDesembolso")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Descripcion() As String
        Get
            Return DescripcionField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(DescripcionField, value) Then
                DescripcionField = value
                RaisePropertyChanged("Descripcion")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Dias() As Integer
        Get
            Return DiasField
        End Get
        Set(ByVal value As Integer)
            ' Integer.Equals compares values, so setting Dias to 5 twice raises the event once.
            ' The first assignment over the default 0 does raise it.
            If Not DiasField.Equals(value) Then
                DiasField = value
                RaisePropertyChanged("Dias")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Estado() As String
        Get
            Return EstadoField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(EstadoField, value) Then
                EstadoField = value
                RaisePropertyChanged("Estado")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property EstadoA() As String
        Get
            Return EstadoAField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(EstadoAField, value) Then
                EstadoAField = value
                RaisePropertyChanged("EstadoA")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property EstadoGeneral() As String
        Get
            Return EstadoGeneralField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(EstadoGeneralField, value) Then
                EstadoGeneralField = value
                RaisePropertyChanged("EstadoGeneral")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property EstadoP() As String
        Get
            Return EstadoPField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(EstadoPField, value) Then
                EstadoPField = value
                RaisePropertyChanged("EstadoP")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property EstadoPA() As String
        Get
            Return EstadoPAField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(EstadoPAField, value) Then
                EstadoPAField = value
                RaisePropertyChanged("EstadoPA")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property EstadoPrestamo() As String
        Get
            Return EstadoPrestamoField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(EstadoPrestamoField, value) Then
                EstadoPrestamoField = value
                RaisePropertyChanged("EstadoPrestamo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fecha is the only Date member. Its default and comparison differ from the numeric members,
    ''' as the next two comments show.
    ''' </summary>
    <DataMember()>
    Public Property Fecha() As Date 'DateTime
        Get
            Return FechaField
        End Get
        Set(ByVal value As Date)
            ' Date.Equals compares ticks only and ignores Kind. A Utc value with the same ticks as
            ' a stored Local value counts as unchanged, so the stored value, Kind included, is
            ' kept.
            If Not FechaField.Equals(value) Then
                FechaField = value
                RaisePropertyChanged("Fecha")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property IdLorrinix() As String
        Get
            Return IdLorrinixField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(IdLorrinixField, value) Then
                IdLorrinixField = value
                RaisePropertyChanged("IdLorrinix")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property IdPrestamo() As String
        Get
            Return IdPrestamoField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(IdPrestamoField, value) Then
                IdPrestamoField = value
                RaisePropertyChanged("IdPrestamo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' IdSolicitud, IdPrestamo and IdLorrinix are plain strings with no format check. Any text,
    ''' empty or Nothing, is accepted.
    ''' </summary>
    <DataMember()>
    Public Property IdSolicitud() As String
        Get
            Return IdSolicitudField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(IdSolicitudField, value) Then
                IdSolicitudField = value
                RaisePropertyChanged("IdSolicitud")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Interes() As Double
        Get
            Return InteresField
        End Get
        Set(ByVal value As Double)
            ' Double.Equals treats NaN as equal to NaN, so assigning Double.NaN twice raises once.
            ' Values that differ only in the last bit, such as 0.1 + 0.2 versus 0.3, count as a
            ' change.
            If Not InteresField.Equals(value) Then
                InteresField = value
                RaisePropertyChanged("Interes")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property KAsociada() As String
        Get
            Return KAsociadaField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(KAsociadaField, value) Then
                KAsociadaField = value
                RaisePropertyChanged("KAsociada")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property NDoc() As String
        Get
            Return NDocField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(NDocField, value) Then
                NDocField = value
                RaisePropertyChanged("NDoc")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property NDocFuncionario() As String
        Get
            Return NDocFuncionarioField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(NDocFuncionarioField, value) Then
                NDocFuncionarioField = value
                RaisePropertyChanged("NDocFuncionario")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property NDocFuncionarioA() As String
        Get
            Return NDocFuncionarioAField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(NDocFuncionarioAField, value) Then
                NDocFuncionarioAField = value
                RaisePropertyChanged("NDocFuncionarioA")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property OFCodigo() As String
        Get
            Return OFCodigoField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(OFCodigoField, value) Then
                OFCodigoField = value
                RaisePropertyChanged("OFCodigo")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Observacion() As String
        Get
            Return ObservacionField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(ObservacionField, value) Then
                ObservacionField = value
                RaisePropertyChanged("Observacion")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property PGCodigo() As String
        Get
            Return PGCodigoField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(PGCodigoField, value) Then
                PGCodigoField = value
                RaisePropertyChanged("PGCodigo")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property PValorAdmin() As Double
        Get
            Return PValorAdminField
        End Get
        Set(ByVal value As Double)
            If Not PValorAdminField.Equals(value) Then
                PValorAdminField = value
                RaisePropertyChanged("PValorAdmin")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter checks only the array's identity. Element types are checked only by the
    ''' serializer against the KnownType list, when the object is written or read.
    ''' </summary>
    <DataMember()>
    Public Property Personas() As Object()
        Get
            Return PersonasField
        End Get
        Set(ByVal value As Object())
            If Not Object.ReferenceEquals(PersonasField, value) Then
                PersonasField = value
                RaisePropertyChanged("Personas")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Plazo() As Integer
        Get
            Return PlazoField
        End Get
        Set(ByVal value As Integer)
            ' Setting Plazo leaves PlazoInicial untouched, and the reverse also holds. Callers
            ' that need both updated must set both.
            If Not PlazoField.Equals(value) Then
                PlazoField = value
                RaisePropertyChanged("Plazo")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property PlazoInicial() As Integer
        Get
            Return PlazoInicialField
        End Get
        Set(ByVal value As Integer)
            If Not PlazoInicialField.Equals(value) Then
                PlazoInicialField = value
                RaisePropertyChanged("PlazoInicial")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Prioridad() As String
        Get
            Return PrioridadField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(PrioridadField, value) Then
                PrioridadField = value
                RaisePropertyChanged("Prioridad")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Producto() As String
        Get
            Return ProductoField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(ProductoField, value) Then
                ProductoField = value
                RaisePropertyChanged("Producto")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property SEGFactor() As Double
        Get
            Return SEGFactorField
        End Get
        Set(ByVal value As Double)
            ' No range check is applied. A negative number, zero or NaN is stored and serialized
            ' as given.
            If Not SEGFactorField.Equals(value) Then
                SEGFactorField = value
                RaisePropertyChanged("SEGFactor")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Solidarios() As String
        Get
            Return SolidariosField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(SolidariosField, value) Then
                SolidariosField = value
                RaisePropertyChanged("Solidarios")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property TDoc() As String
        Get
            Return TDocField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(TDocField, value) Then
                TDocField = value
                RaisePropertyChanged("TDoc")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property TDocFuncionario() As String
        Get
            Return TDocFuncionarioField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(TDocFuncionarioField, value) Then
                TDocFuncionarioField = value
                RaisePropertyChanged("TDocFuncionario")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property TDocFuncionarioA() As String
        Get
            Return TDocFuncionarioAField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(TDocFuncionarioAField, value) Then
                TDocFuncionarioAField = value
                RaisePropertyChanged("TDocFuncionarioA")
            End If
        End Set
    End Property

    ''' <summary>
    ''' TasaInicial and Interes are separate Doubles. Changing one raises a notice only for that
    ''' property.
    ''' </summary>
    <DataMember()>
    Public Property TasaInicial() As Double
        Get
            Return TasaInicialField
        End Get
        Set(ByVal value As Double)
            If Not TasaInicialField.Equals(value) Then
                TasaInicialField = value
                RaisePropertyChanged("TasaInicial")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property TipoDesembolso() As String
        Get
            Return TipoDesembolsoField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(TipoDesembolsoField, value) Then
                TipoDesembolsoField = value
                RaisePropertyChanged("TipoDesembolso")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Valor() As Double
        Get
            Return ValorField
        End Get
        Set(ByVal value As Double)
            ' Setting Valor to 0 on a fresh instance raises no event, because the field already
            ' holds the default 0.
            If Not ValorField.Equals(value) Then
                ValorField = value
                RaisePropertyChanged("Valor")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property ValorAporte() As Double
        Get
            Return ValorAporteField
        End Get
        Set(ByVal value As Double)
            If Not ValorAporteField.Equals(value) Then
                ValorAporteField = value
                RaisePropertyChanged("ValorAporte")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property ValorCuota() As Double
        Get
            Return ValorCuotaField
        End Get
        Set(ByVal value As Double)
            If Not ValorCuotaField.Equals(value) Then
                ValorCuotaField = value
                RaisePropertyChanged("ValorCuota")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property ValorInicial() As Double
        Get
            Return ValorInicialField
        End Get
        Set(ByVal value As Double)
            If Not ValorInicialField.Equals(value) Then
                ValorInicialField = value
                RaisePropertyChanged("ValorInicial")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property ValorSeguro() As Double
        Get
            Return ValorSeguroField
        End Get
        Set(ByVal value As Double)
            If Not ValorSeguroField.Equals(value) Then
                ValorSeguroField = value
                RaisePropertyChanged("ValorSeguro")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The wire name is "Valoradmin" with a lowercase a, because DataMember takes the property name
    ''' verbatim and XML names are case-sensitive. Changing the casing would stop the element
    ''' matching the peer's element.
    ''' </summary>
    <DataMember()>
    Public Property Valoradmin() As Double
        Get
            Return ValoradminField
        End Get
        Set(ByVal value As Double)
            If Not ValoradminField.Equals(value) Then
                ValoradminField = value
                RaisePropertyChanged("Valoradmin")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The full Global path avoids the name clash between this property and its element type
    ''' VerificacionT, as with Causales and Credito.
    ''' </summary>
    <DataMember()>
    Public Property VerificacionT() As Global.Fachada.SRVLorrinix7.VerificacionT()
        Get
            Return VerificacionTField
        End Get
        Set(ByVal value As Global.Fachada.SRVLorrinix7.VerificacionT())
            If Not Object.ReferenceEquals(VerificacionTField, value) Then
                VerificacionTField = value
                RaisePropertyChanged("VerificacionT")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property VerificacionTTemp() As Global.Fachada.SRVLorrinix7.VerificacionT()
        Get
            Return VerificacionTTempField
        End Get
        Set(ByVal value As Global.Fachada.SRVLorrinix7.VerificacionT())
            ' VerificacionTTemp is compared and notified on its own. Assigning it never touches
            ' VerificacionT.
            If Not Object.ReferenceEquals(VerificacionTTempField, value) Then
                VerificacionTTempField = value
                RaisePropertyChanged("VerificacionTTemp")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The XElement is written into the message as embedded XML. A Nothing value is written as an
    ''' empty, nil-marked element.
    ''' </summary>
    <DataMember()>
    Public Property XMLSolidarios() As XElement
        Get
            Return XMLSolidariosField
        End Get
        Set(ByVal value As XElement)
            ' Two separately parsed elements with identical XML are still different references, so
            ' assigning one over the other raises the event.
            If Not Object.ReferenceEquals(XMLSolidariosField, value) Then
                XMLSolidariosField = value
                RaisePropertyChanged("XMLSolidarios")
            End If
        End Set
    End Property

    ''' <summary>
    ''' In VB, RaiseEvent does nothing when no handler is attached, so setters can fire it
    ''' unconditionally. Handlers run synchronously on the thread that set the property.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Protected so derived classes can raise notices for their own members. propertyName must
    ''' match the public property name exactly, because bindings match on that string; a misspelt
    ''' name leaves listeners stale without any error.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class

End Namespace
