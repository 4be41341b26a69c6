' Typed WCF client proxy for the ISRVLorrinix service contract. Each method forwards its
' arguments, unchanged and in the same order, to the matching operation on MyBase.Channel and
' returns whatever the service replies. Most replies are XElement, a few are String or Boolean,
' and some are the service's own data contract types. Operations come in pairs: a blocking form
' and an Async form returning a Task, both using the same channel. An instance is built with one
' of the constructors, called as often as needed, and then ended with Close, or with Abort once
' faulted, since Close and Dispose throw on a faulted channel.
Namespace SRVLorrinix7
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Partial Public Class SRVLorrinixClient
    Inherits System.ServiceModel.ClientBase(Of Fachada.SRVLorrinix7.ISRVLorrinix)
    Implements Fachada.SRVLorrinix7.ISRVLorrinix
    
    ''' <summary>
    ''' Every operation goes through MyBase.Channel, which ClientBase creates and opens on the first
    ''' call, not in the constructor. After a communication failure the channel is Faulted and every
    ''' later call on this instance throws CommunicationObjectFaultedException. Such a client has to
    ''' be aborted and replaced, not called again. This constructor reads the client endpoint for
    ''' ISRVLorrinix from the application configuration. It throws InvalidOperationException when
    ''' the configuration holds no endpoint for the contract, or more than one.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    ''' <summary>
    ''' Picks the endpoint element whose name attribute equals endpointConfigurationName, so it
    ''' still works when the configuration holds several endpoints for ISRVLorrinix. A name that
    ''' matches no endpoint for this contract makes ClientBase throw InvalidOperationException here,
    ''' before any call is made.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub
    
    ''' <summary>
    ''' Binding, behaviors and identity still come from the named configuration endpoint; only the
    ''' address is replaced. The string is turned into an EndpointAddress, so text that is not a
    ''' valid absolute URI throws at construction time rather than on the first call.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Same as the String overload, but the EndpointAddress object can carry an identity and
    ''' address headers as well as the URI, and those are used as given instead of anything in the
    ''' configuration.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Reads nothing from the application configuration: timeouts, message size limits and security
    ''' all come from the binding object passed in. Later changes to the configuration file
    ''' therefore do not affect a client built this way.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' oTrx is serialized into the request, so any change the service makes to its copy does not
    ''' reach the caller's object. The outcome comes back only in the returned XElement. The
    ''' blocking form waits until the reply arrives or the binding's SendTimeout runs out, which
    ''' raises TimeoutException.
    ''' </summary>
    Public Function empresa_AddTransaccion(ByVal idLorrinix As String, ByVal oTrx As Fachada.SRVLorrinix7.Transacciones) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddTransaccion
        Return MyBase.Channel.empresa_AddTransaccion(idLorrinix, oTrx)
    End Function
    
    ''' <summary>
    ''' Calls the same service operation as empresa_AddTransaccion. A caller uses one form per
    ''' request; calling both sends two requests and the transaction is added twice.
    ''' </summary>
    Public Function empresa_AddTransaccionAsync(ByVal idLorrinix As String, ByVal oTrx As Fachada.SRVLorrinix7.Transacciones) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddTransaccionAsync
        Return MyBase.Channel.empresa_AddTransaccionAsync(idLorrinix, oTrx)
    End Function
    
    ''' <summary>
    ''' Same parameter list as empresa_AddTransaccion, so mixing up the two names still compiles and
    ''' sends an update where an add was meant, or the reverse.
    ''' </summary>
    Public Function empresa_UpdTransaccion(ByVal idLorrinix As String, ByVal oTrx As Fachada.SRVLorrinix7.Transacciones) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_UpdTransaccion
        Return MyBase.Channel.empresa_UpdTransaccion(idLorrinix, oTrx)
    End Function
    
    Public Function empresa_UpdTransaccionAsync(ByVal idLorrinix As String, ByVal oTrx As Fachada.SRVLorrinix7.Transacciones) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_UpdTransaccionAsync
        Return MyBase.Channel.empresa_UpdTransaccionAsync(idLorrinix, oTrx)
    End Function
    
    ''' <summary>
    ''' sPreguntas travels as plain text and is not parsed or checked here; its layout is whatever
    ''' the service expects. Nothing passed in is sent as a null value rather than as an empty
    ''' string.
    ''' </summary>
    Public Function UPDPreguntasVT(ByVal idLorrinix As String, ByVal sPreguntas As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.UPDPreguntasVT
        Return MyBase.Channel.UPDPreguntasVT(idLorrinix, sPreguntas)
    End Function
    
    Public Function UPDPreguntasVTAsync(ByVal idLorrinix As String, ByVal sPreguntas As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.UPDPreguntasVTAsync
        Return MyBase.Channel.UPDPreguntasVTAsync(idLorrinix, sPreguntas)
    End Function
    
    ''' <summary>
    ''' sBusqueda is passed verbatim, so an empty string and Nothing reach the service as different
    ''' values, and the service decides how each is handled.
    ''' </summary>
    Public Function buscarNovedades(ByVal idLorrinix As String, ByVal sBusqueda As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.buscarNovedades
        Return MyBase.Channel.buscarNovedades(idLorrinix, sBusqueda)
    End Function
    
    Public Function buscarNovedadesAsync(ByVal idLorrinix As String, ByVal sBusqueda As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.buscarNovedadesAsync
        Return MyBase.Channel.buscarNovedadesAsync(idLorrinix, sBusqueda)
    End Function
    
    ''' <summary>
    ''' The sCtivo and sCodCtivo pair appears again in cargarProyectosNovedadesDetalle, and sCtivo
    ''' alone in validacionProYventa. All four parameters are String and positional, so their order
    ''' must match the contract exactly.
    ''' </summary>
    Public Function updateCompraGeneral(ByVal idLorrinix As String, ByVal sCtivo As String, ByVal sCodCtivo As String, ByVal sParametros As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.updateCompraGeneral
        Return MyBase.Channel.updateCompraGeneral(idLorrinix, sCtivo, sCodCtivo, sParametros)
    End Function
    
    Public Function updateCompraGeneralAsync(ByVal idLorrinix As String, ByVal sCtivo As String, ByVal sCodCtivo As String, ByVal sParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.updateCompraGeneralAsync
        Return MyBase.Channel.updateCompraGeneralAsync(idLorrinix, sCtivo, sCodCtivo, sParametros)
    End Function
    
    ''' <summary>
    ''' The four String parameters are positional. For example, passing the model where iiMarca is
    ''' expected compiles and sends the values in the wrong slots. The method name is spelled
    ''' differently from addFasecolda and updFasecolda and is used as it stands.
    ''' </summary>
    Public Function getFasecodal(ByVal idLorrinix As String, ByVal iiCiudad As String, ByVal iiMarca As String, ByVal iiModelo As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getFasecodal
        Return MyBase.Channel.getFasecodal(idLorrinix, iiCiudad, iiMarca, iiModelo)
    End Function
    
    Public Function getFasecodalAsync(ByVal idLorrinix As String, ByVal iiCiudad As String, ByVal iiMarca As String, ByVal iiModelo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getFasecodalAsync
        Return MyBase.Channel.getFasecodalAsync(idLorrinix, iiCiudad, iiMarca, iiModelo)
    End Function
    
    ''' <summary>
    ''' sFasecolda is a single text payload. addFasecolda and updFasecolda take identical
    ''' parameters, so only the method name decides between insert and update.
    ''' </summary>
    Public Function addFasecolda(ByVal idLorrinix As String, ByVal sFasecolda As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.addFasecolda
        Return MyBase.Channel.addFasecolda(idLorrinix, sFasecolda)
    End Function
    
    Public Function addFasecoldaAsync(ByVal idLorrinix As String, ByVal sFasecolda As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.addFasecoldaAsync
        Return MyBase.Channel.addFasecoldaAsync(idLorrinix, sFasecolda)
    End Function
    
    Public Function updFasecolda(ByVal idLorrinix As String, ByVal sFasecolda As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.updFasecolda
        Return MyBase.Channel.updFasecolda(idLorrinix, sFasecolda)
    End Function
    
    Public Function updFasecoldaAsync(ByVal idLorrinix As String, ByVal sFasecolda As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.updFasecoldaAsync
        Return MyBase.Channel.updFasecoldaAsync(idLorrinix, sFasecolda)
    End Function
    
    ''' <summary>
    ''' Three String arguments in the order lorrinix id, project, loan id; a swapped project and
    ''' loan id still compiles. A delete sent from the blocking form that times out on the client
    ''' may still have run on the service, because a timeout only means no reply arrived in time.
    ''' </summary>
    Public Function deleteProyCompraDetalleBatch(ByVal isIdLorrinix As String, ByVal isProyecto As String, ByVal isIdPrestamo As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.deleteProyCompraDetalleBatch
        Return MyBase.Channel.deleteProyCompraDetalleBatch(isIdLorrinix, isProyecto, isIdPrestamo)
    End Function
    
    Public Function deleteProyCompraDetalleBatchAsync(ByVal isIdLorrinix As String, ByVal isProyecto As String, ByVal isIdPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.deleteProyCompraDetalleBatchAsync
        Return MyBase.Channel.deleteProyCompraDetalleBatchAsync(isIdLorrinix, isProyecto, isIdPrestamo)
    End Function
    
    ''' <summary>
    ''' Takes the same isIdLorrinix and isProyecto pair that deleteProyCompraDetalleBatch takes
    ''' first.
    ''' </summary>
    Public Function auProyCompra(ByVal isIdLorrinix As String, ByVal isProyecto As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.auProyCompra
        Return MyBase.Channel.auProyCompra(isIdLorrinix, isProyecto)
    End Function
    
    Public Function auProyCompraAsync(ByVal isIdLorrinix As String, ByVal isProyecto As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.auProyCompraAsync
        Return MyBase.Channel.auProyCompraAsync(isIdLorrinix, isProyecto)
    End Function
    
    ''' <summary>
    ''' The returned ProyVentasDetalle is a new object deserialized from the reply, not the
    ''' iProyVentasDetalle instance passed in. Values the service computes are found only on the
    ''' returned object, and the caller's argument keeps its old state.
    ''' </summary>
    Public Function get_ProyVentasTVenta(ByVal isIdLorrinix As String, ByVal ioPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal oVentas As Fachada.SRVLorrinix7.Ventas, ByVal iProyVentasDetalle As Fachada.SRVLorrinix7.ProyVentasDetalle) As Fachada.SRVLorrinix7.ProyVentasDetalle Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProyVentasTVenta
        Return MyBase.Channel.get_ProyVentasTVenta(isIdLorrinix, ioPrestamo, oVentas, iProyVentasDetalle)
    End Function
    
    ''' <summary>
    ''' The Task yields the same new ProyVentasDetalle instance described for the blocking form; the
    ''' argument objects are not updated when it completes.
    ''' </summary>
    Public Function get_ProyVentasTVentaAsync(ByVal isIdLorrinix As String, ByVal ioPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal oVentas As Fachada.SRVLorrinix7.Ventas, ByVal iProyVentasDetalle As Fachada.SRVLorrinix7.ProyVentasDetalle) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyVentasDetalle) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProyVentasTVentaAsync
        Return MyBase.Channel.get_ProyVentasTVentaAsync(isIdLorrinix, ioPrestamo, oVentas, iProyVentasDetalle)
    End Function
    
    ''' <summary>
    ''' The user document number, sNDocUsuarioActivo, comes before the document type,
    ''' sTDocUsuarioActivo. This is the reverse of the caja_ operations, which take type before
    ''' number, and both are String, so a swap compiles.
    ''' </summary>
    Public Function registrar_CambioProYVentasDetalle(ByVal isIdLorrinix As String, ByVal oPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal iProyVentasDetalle As Fachada.SRVLorrinix7.ProyVentasDetalle, ByVal sNDocUsuarioActivo As String, ByVal sTDocUsuarioActivo As String) As Fachada.SRVLorrinix7.ProyVentasDetalle Implements Fachada.SRVLorrinix7.ISRVLorrinix.registrar_CambioProYVentasDetalle
        Return MyBase.Channel.registrar_CambioProYVentasDetalle(isIdLorrinix, oPrestamo, iProyVentasDetalle, sNDocUsuarioActivo, sTDocUsuarioActivo)
    End Function
    
    Public Function registrar_CambioProYVentasDetalleAsync(ByVal isIdLorrinix As String, ByVal oPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal iProyVentasDetalle As Fachada.SRVLorrinix7.ProyVentasDetalle, ByVal sNDocUsuarioActivo As String, ByVal sTDocUsuarioActivo As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyVentasDetalle) Implements Fachada.SRVLorrinix7.ISRVLorrinix.registrar_CambioProYVentasDetalleAsync
        Return MyBase.Channel.registrar_CambioProYVentasDetalleAsync(isIdLorrinix, oPrestamo, iProyVentasDetalle, sNDocUsuarioActivo, sTDocUsuarioActivo)
    End Function
    
    ''' <summary>
    ''' Like the detail version, the result is a fresh ProyVentas built from the reply; iProyVentas
    ''' is only sent and is not changed by the call.
    ''' </summary>
    Public Function registrar_CambioProYVentas(ByVal isIdLorrinix As String, ByVal oPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal iProyVentas As Fachada.SRVLorrinix7.ProyVentas) As Fachada.SRVLorrinix7.ProyVentas Implements Fachada.SRVLorrinix7.ISRVLorrinix.registrar_CambioProYVentas
        Return MyBase.Channel.registrar_CambioProYVentas(isIdLorrinix, oPrestamo, iProyVentas)
    End Function
    
    Public Function registrar_CambioProYVentasAsync(ByVal isIdLorrinix As String, ByVal oPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal iProyVentas As Fachada.SRVLorrinix7.ProyVentas) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyVentas) Implements Fachada.SRVLorrinix7.ISRVLorrinix.registrar_CambioProYVentasAsync
        Return MyBase.Channel.registrar_CambioProYVentasAsync(isIdLorrinix, oPrestamo, iProyVentas)
    End Function
    
    ''' <summary>
    ''' NDocUsuarioActivo comes before TDocUsuarioActivo, as in registrar_CambioProYVentasDetalle.
    ''' oDataProyecto is sent as a serialized copy, so its state on the caller's side is unchanged.
    ''' </summary>
    Public Function procesar_Venta(ByVal isIdLorrinix As String, ByVal idVenta As String, ByVal NDocUsuarioActivo As String, ByVal TDocUsuarioActivo As String, ByVal oDataProyecto As Fachada.SRVLorrinix7.PProyecto) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.procesar_Venta
        Return MyBase.Channel.procesar_Venta(isIdLorrinix, idVenta, NDocUsuarioActivo, TDocUsuarioActivo, oDataProyecto)
    End Function
    
    Public Function procesar_VentaAsync(ByVal isIdLorrinix As String, ByVal idVenta As String, ByVal NDocUsuarioActivo As String, ByVal TDocUsuarioActivo As String, ByVal oDataProyecto As Fachada.SRVLorrinix7.PProyecto) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.procesar_VentaAsync
        Return MyBase.Channel.procesar_VentaAsync(isIdLorrinix, idVenta, NDocUsuarioActivo, TDocUsuarioActivo, oDataProyecto)
    End Function
    
    ''' <summary>
    ''' Eighteen positional arguments: user type and number, origin IP, date, beneficiary type and
    ''' number, description, category, total, account, two data fields, rate, transaction id,
    ''' reference, the request object and the process flag. idTotal is Double while idTasa is
    ''' Decimal, so an amount held as Decimal is converted, and rounds to the nearest binary value:
    ''' 0.1D becomes 0.1000000000000000055…. The serialized idfecha carries its DateTimeKind, so a
    ''' Local and an Unspecified value with the same clock time can reach the service differently.
    ''' </summary>
    Public Function caja_AdministrativoProyVentas(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioSolicitud As Fachada.SRVLorrinix7.ProyVentas, ByVal ibAplicaProceso As Boolean) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_AdministrativoProyVentas
        Return MyBase.Channel.caja_AdministrativoProyVentas(isIdLorrinix, isTDocUsu, isNDocUsu, isIPOrigen, idfecha, isTDocBen, isNDocBen, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, ioSolicitud, ibAplicaProceso)
    End Function
    
    ''' <summary>
    ''' Same eighteen arguments and the same type rules as caja_AdministrativoProyVentas; only the
    ''' form of the reply differs.
    ''' </summary>
    Public Function caja_AdministrativoProyVentasAsync(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioSolicitud As Fachada.SRVLorrinix7.ProyVentas, ByVal ibAplicaProceso As Boolean) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_AdministrativoProyVentasAsync
        Return MyBase.Channel.caja_AdministrativoProyVentasAsync(isIdLorrinix, isTDocUsu, isNDocUsu, isIPOrigen, idfecha, isTDocBen, isNDocBen, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, ioSolicitud, ibAplicaProceso)
    End Function
    
    ''' <summary>
    ''' The first sixteen arguments match caja_AdministrativoProyVentas position for position. Only
    ''' ioSolicitud differs, a ProyPagosF instead of ProyVentas, and overload resolution does not
    ''' come into it because the method names differ.
    ''' </summary>
    Public Function caja_AdministrativoProyPagosF(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioSolicitud As Fachada.SRVLorrinix7.ProyPagosF, ByVal ibAplicaProceso As Boolean) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_AdministrativoProyPagosF
        Return MyBase.Channel.caja_AdministrativoProyPagosF(isIdLorrinix, isTDocUsu, isNDocUsu, isIPOrigen, idfecha, isTDocBen, isNDocBen, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, ioSolicitud, ibAplicaProceso)
    End Function
    
    ''' <summary>
    ''' The async form takes the same eighteen arguments, with idTotal as Double and idTasa as
    ''' Decimal.
    ''' </summary>
    Public Function caja_AdministrativoProyPagosFAsync(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioSolicitud As Fachada.SRVLorrinix7.ProyPagosF, ByVal ibAplicaProceso As Boolean) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_AdministrativoProyPagosFAsync
        Return MyBase.Channel.caja_AdministrativoProyPagosFAsync(isIdLorrinix, isTDocUsu, isNDocUsu, isIPOrigen, idfecha, isTDocBen, isNDocBen, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, ioSolicitud, ibAplicaProceso)
    End Function
    
    ''' <summary>
    ''' Nineteen arguments. Here the project, ioProyecto, is a String rather than a data contract
    ''' object, and sIdProceso is placed between it and ibAplicaProceso. Code adapted from the two
    ''' other caja_ operations has to add that argument and pass an identifier in place of the
    ''' object.
    ''' </summary>
    Public Function caja_AdministrativoProyectos(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioProyecto As String, ByVal sIdProceso As String, ByVal ibAplicaProceso As Boolean) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_AdministrativoProyectos
        Return MyBase.Channel.caja_AdministrativoProyectos(isIdLorrinix, isTDocUsu, isNDocUsu, isIPOrigen, idfecha, isTDocBen, isNDocBen, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, ioProyecto, sIdProceso, ibAplicaProceso)
    End Function
    
    ''' <summary>
    ''' Argument order and types are identical to caja_AdministrativoProyectos, including the String
    ''' ioProyecto and the sIdProceso before the Boolean flag.
    ''' </summary>
    Public Function caja_AdministrativoProyectosAsync(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioProyecto As String, ByVal sIdProceso As String, ByVal ibAplicaProceso As Boolean) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_AdministrativoProyectosAsync
        Return MyBase.Channel.caja_AdministrativoProyectosAsync(isIdLorrinix, isTDocUsu, isNDocUsu, isIPOrigen, idfecha, isTDocBen, isNDocBen, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, ioProyecto, sIdProceso, ibAplicaProceso)
    End Function
    
    ''' <summary>
    ''' sValorCombo and sTablero are forwarded as text. cargarProyectosNovedadesDetalle takes the
    ''' same sTablero after the sCtivo and sCodCtivo pair, so the two calls line up only when the
    ''' same sTablero value is passed to both.
    ''' </summary>
    Public Function cargarProyectosNovedades(ByVal isIdLorrinix As String, ByVal sValorCombo As String, ByVal sTablero As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.cargarProyectosNovedades
        Return MyBase.Channel.cargarProyectosNovedades(isIdLorrinix, sValorCombo, sTablero)
    End Function
    
    Public Function cargarProyectosNovedadesAsync(ByVal isIdLorrinix As String, ByVal sValorCombo As String, ByVal sTablero As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.cargarProyectosNovedadesAsync
        Return MyBase.Channel.cargarProyectosNovedadesAsync(isIdLorrinix, sValorCombo, sTablero)
    End Function
    
    ''' <summary>
    ''' Takes only the lorrinix id. getLogProcesosEA takes a process id as well, and in the opposite
    ''' position from most operations.
    ''' </summary>
    Public Function getLogProcesosAuto(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getLogProcesosAuto
        Return MyBase.Channel.getLogProcesosAuto(isIdLorrinix)
    End Function
    
    Public Function getLogProcesosAutoAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getLogProcesosAutoAsync
        Return MyBase.Channel.getLogProcesosAutoAsync(isIdLorrinix)
    End Function
    
    ''' <summary>
    ''' idLorrinix is the second argument here, after sCodigo. Most operations take it first, and
    ''' both are String.
    ''' </summary>
    Public Function getDatosTableroControl(ByVal sCodigo As String, ByVal isIdLorrinix As String, ByVal sParametros As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getDatosTableroControl
        Return MyBase.Channel.getDatosTableroControl(sCodigo, isIdLorrinix, sParametros)
    End Function
    
    ''' <summary>
    ''' The async form keeps sCodigo first and isIdLorrinix second.
    ''' </summary>
    Public Function getDatosTableroControlAsync(ByVal sCodigo As String, ByVal isIdLorrinix As String, ByVal sParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getDatosTableroControlAsync
        Return MyBase.Channel.getDatosTableroControlAsync(sCodigo, isIdLorrinix, sParametros)
    End Function
    
    ''' <summary>
    ''' sSubEstado comes first and Estado last, with the id second. fInicial and fFinal are Date
    ''' values, while tableroControl_ProcesosEA and ajustesVentas take their date range as String,
    ''' so the caller formats dates only for those two.
    ''' </summary>
    Public Function getVentaxFondoXSubEstado(ByVal sSubEstado As String, ByVal isIdLorrinix As String, ByVal fInicial As Date, ByVal fFinal As Date, ByVal Estado As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getVentaxFondoXSubEstado
        Return MyBase.Channel.getVentaxFondoXSubEstado(sSubEstado, isIdLorrinix, fInicial, fFinal, Estado)
    End Function
    
    Public Function getVentaxFondoXSubEstadoAsync(ByVal sSubEstado As String, ByVal isIdLorrinix As String, ByVal fInicial As Date, ByVal fFinal As Date, ByVal Estado As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getVentaxFondoXSubEstadoAsync
        Return MyBase.Channel.getVentaxFondoXSubEstadoAsync(sSubEstado, isIdLorrinix, fInicial, fFinal, Estado)
    End Function
    
    ''' <summary>
    ''' Adds sCtivo and sCodCtivo between the id and sTablero; these match the pair sent to
    ''' updateCompraGeneral.
    ''' </summary>
    Public Function cargarProyectosNovedadesDetalle(ByVal isIdLorrinix As String, ByVal sCtivo As String, ByVal sCodCtivo As String, ByVal sTablero As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.cargarProyectosNovedadesDetalle
        Return MyBase.Channel.cargarProyectosNovedadesDetalle(isIdLorrinix, sCtivo, sCodCtivo, sTablero)
    End Function
    
    Public Function cargarProyectosNovedadesDetalleAsync(ByVal isIdLorrinix As String, ByVal sCtivo As String, ByVal sCodCtivo As String, ByVal sTablero As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.cargarProyectosNovedadesDetalleAsync
        Return MyBase.Channel.cargarProyectosNovedadesDetalleAsync(isIdLorrinix, sCtivo, sCodCtivo, sTablero)
    End Function
    
    ''' <summary>
    ''' sParametros is a text payload with the same name as the one passed last to
    ''' getDatosTableroControl; its layout is defined by the service.
    ''' </summary>
    Public Function getTBLResumido(ByVal isIdLorrinix As String, ByVal sParametros As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getTBLResumido
        Return MyBase.Channel.getTBLResumido(isIdLorrinix, sParametros)
    End Function
    
    Public Function getTBLResumidoAsync(ByVal isIdLorrinix As String, ByVal sParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getTBLResumidoAsync
        Return MyBase.Channel.getTBLResumidoAsync(isIdLorrinix, sParametros)
    End Function
    
    ''' <summary>
    ''' sIdproceso and sNomPerfil are both String and positional, so swapping them compiles.
    ''' </summary>
    Public Function get_ExportarProceso(ByVal isIdLorrinix As String, ByVal sIdproceso As String, ByVal sNomPerfil As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ExportarProceso
        Return MyBase.Channel.get_ExportarProceso(isIdLorrinix, sIdproceso, sNomPerfil)
    End Function
    
    Public Function get_ExportarProcesoAsync(ByVal isIdLorrinix As String, ByVal sIdproceso As String, ByVal sNomPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ExportarProcesoAsync
        Return MyBase.Channel.get_ExportarProcesoAsync(isIdLorrinix, sIdproceso, sNomPerfil)
    End Function
    
    ''' <summary>
    ''' The upper-case IdLorrinix parameter name has no effect on positional calls, and VB matches
    ''' named arguments without regard to case, so callers using idLorrinix:= still bind.
    ''' </summary>
    Public Function updEstadoTRXSinC(ByVal IdLorrinix As String, ByVal isIdPrestamo As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.updEstadoTRXSinC
        Return MyBase.Channel.updEstadoTRXSinC(IdLorrinix, isIdPrestamo)
    End Function
    
    Public Function updEstadoTRXSinCAsync(ByVal IdLorrinix As String, ByVal isIdPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.updEstadoTRXSinCAsync
        Return MyBase.Channel.updEstadoTRXSinCAsync(IdLorrinix, isIdPrestamo)
    End Function
    
    ''' <summary>
    ''' sXMLPersonas is a String, so any XML in it is escaped as text inside the message rather than
    ''' sent as XML nodes, and the service parses it. noP is the only Integer argument.
    ''' </summary>
    Public Function personasMGR(ByVal IdLorrinix As String, ByVal sXMLPersonas As String, ByVal noP As Integer) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.personasMGR
        Return MyBase.Channel.personasMGR(IdLorrinix, sXMLPersonas, noP)
    End Function
    
    Public Function personasMGRAsync(ByVal IdLorrinix As String, ByVal sXMLPersonas As String, ByVal noP As Integer) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.personasMGRAsync
        Return MyBase.Channel.personasMGRAsync(IdLorrinix, sXMLPersonas, noP)
    End Function
    
    ''' <summary>
    ''' Returns a plain String rather than XElement; any structure in it must be parsed by the
    ''' caller. The first parameter is named isIdkatios and holds the same position as the lorrinix
    ''' id elsewhere.
    ''' </summary>
    Public Function getDatosDataCredito(ByVal isIdkatios As String, ByVal sDataCredito As String) As String Implements Fachada.SRVLorrinix7.ISRVLorrinix.getDatosDataCredito
        Return MyBase.Channel.getDatosDataCredito(isIdkatios, sDataCredito)
    End Function
    
    Public Function getDatosDataCreditoAsync(ByVal isIdkatios As String, ByVal sDataCredito As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getDatosDataCreditoAsync
        Return MyBase.Channel.getDatosDataCreditoAsync(isIdkatios, sDataCredito)
    End Function
    
    ''' <summary>
    ''' sFechaIni and sFechaFin are sent as text with no conversion here, so their format, for
    ''' example day before month or month before day, is whatever the caller produced and the
    ''' service must accept.
    ''' </summary>
    Public Function tableroControl_ProcesosEA(ByVal isIdkatios As String, ByVal sFechaIni As String, ByVal sFechaFin As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.tableroControl_ProcesosEA
        Return MyBase.Channel.tableroControl_ProcesosEA(isIdkatios, sFechaIni, sFechaFin)
    End Function
    
    Public Function tableroControl_ProcesosEAAsync(ByVal isIdkatios As String, ByVal sFechaIni As String, ByVal sFechaFin As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.tableroControl_ProcesosEAAsync
        Return MyBase.Channel.tableroControl_ProcesosEAAsync(isIdkatios, sFechaIni, sFechaFin)
    End Function
    
    ''' <summary>
    ''' The same three String parameters as tableroControl_ProcesosEA, so choosing the wrong one of
    ''' the two still compiles.
    ''' </summary>
    Public Function ajustesVentas(ByVal isIdkatios As String, ByVal sFechaIni As String, ByVal sFechaFin As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.ajustesVentas
        Return MyBase.Channel.ajustesVentas(isIdkatios, sFechaIni, sFechaFin)
    End Function
    
    Public Function ajustesVentasAsync(ByVal isIdkatios As String, ByVal sFechaIni As String, ByVal sFechaFin As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.ajustesVentasAsync
        Return MyBase.Channel.ajustesVentasAsync(isIdkatios, sFechaIni, sFechaFin)
    End Function
    
    ''' <summary>
    ''' The three levels are Integer here, but insertarProcesos takes nivel1 to nivel3 as String, so
    ''' a caller feeding one from the other converts them, e.g. 3 becomes "3".
    ''' </summary>
    Public Function clasificacionEmpresa(ByVal idLorrinix As String, ByVal nivel1 As Integer, ByVal nivel2 As Integer, ByVal nivel3 As Integer) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.clasificacionEmpresa
        Return MyBase.Channel.clasificacionEmpresa(idLorrinix, nivel1, nivel2, nivel3)
    End Function
    
    Public Function clasificacionEmpresaAsync(ByVal idLorrinix As String, ByVal nivel1 As Integer, ByVal nivel2 As Integer, ByVal nivel3 As Integer) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.clasificacionEmpresaAsync
        Return MyBase.Channel.clasificacionEmpresaAsync(idLorrinix, nivel1, nivel2, nivel3)
    End Function
    
    ''' <summary>
    ''' isTipoPerfil narrows the result of the same query that PerfilClaEmpresas runs with only the
    ''' id.
    ''' </summary>
    Public Function PerfilClaEmpresasTipoPerfil(ByVal idLorrinix As String, ByVal isTipoPerfil As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.PerfilClaEmpresasTipoPerfil
        Return MyBase.Channel.PerfilClaEmpresasTipoPerfil(idLorrinix, isTipoPerfil)
    End Function
    
    Public Function PerfilClaEmpresasTipoPerfilAsync(ByVal idLorrinix As String, ByVal isTipoPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.PerfilClaEmpresasTipoPerfilAsync
        Return MyBase.Channel.PerfilClaEmpresasTipoPerfilAsync(idLorrinix, isTipoPerfil)
    End Function
    
    Public Function PerfilClaEmpresas(ByVal idLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.PerfilClaEmpresas
        Return MyBase.Channel.PerfilClaEmpresas(idLorrinix)
    End Function
    
    Public Function PerfilClaEmpresasAsync(ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.PerfilClaEmpresasAsync
        Return MyBase.Channel.PerfilClaEmpresasAsync(idLorrinix)
    End Function
    
    ''' <summary>
    ''' Takes only the id; empresasClaEmpresa has the identical signature.
    ''' </summary>
    Public Function oficinasClaEmpresa(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.oficinasClaEmpresa
        Return MyBase.Channel.oficinasClaEmpresa(isIdLorrinix)
    End Function
    
    Public Function oficinasClaEmpresaAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.oficinasClaEmpresaAsync
        Return MyBase.Channel.oficinasClaEmpresaAsync(isIdLorrinix)
    End Function
    
    Public Function empresasClaEmpresa(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresasClaEmpresa
        Return MyBase.Channel.empresasClaEmpresa(isIdLorrinix)
    End Function
    
    Public Function empresasClaEmpresaAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresasClaEmpresaAsync
        Return MyBase.Channel.empresasClaEmpresaAsync(isIdLorrinix)
    End Function
    
    ''' <summary>
    ''' Nineteen arguments, all String except usuario, the eleventh, which is Boolean. Because
    ''' eighteen share one type, a shifted argument compiles silently; for example, putting empresa
    ''' in the oficina slot raises no error. xmlProcesos and sXMLOficinas are text payloads, escaped
    ''' in transit like sXMLPersonas.
    ''' </summary>
    Public Function insertarProcesos(ByVal sIdLorrinix As String, ByVal Tdoc As String, ByVal Ndoc As String, ByVal xmlProcesos As String, ByVal nivel1 As String, ByVal nivel2 As String, ByVal nivel3 As String, ByVal empresa As String, ByVal oficina As String, ByVal perfilaccion As String, ByVal usuario As Boolean, ByVal sPERMenu As String, ByVal sPERExportar As String, ByVal sPERImportar As String, ByVal sPERProcesos As String, ByVal sPERDocumentos As String, ByVal sParametros As String, ByVal sPERProcesosExp As String, ByVal sXMLOficinas As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.insertarProcesos
        Return MyBase.Channel.insertarProcesos(sIdLorrinix, Tdoc, Ndoc, xmlProcesos, nivel1, nivel2, nivel3, empresa, oficina, perfilaccion, usuario, sPERMenu, sPERExportar, sPERImportar, sPERProcesos, sPERDocumentos, sParametros, sPERProcesosExp, sXMLOficinas)
    End Function
    
    Public Function insertarProcesosAsync(ByVal sIdLorrinix As String, ByVal Tdoc As String, ByVal Ndoc As String, ByVal xmlProcesos As String, ByVal nivel1 As String, ByVal nivel2 As String, ByVal nivel3 As String, ByVal empresa As String, ByVal oficina As String, ByVal perfilaccion As String, ByVal usuario As Boolean, ByVal sPERMenu As String, ByVal sPERExportar As String, ByVal sPERImportar As String, ByVal sPERProcesos As String, ByVal sPERDocumentos As String, ByVal sParametros As String, ByVal sPERProcesosExp As String, ByVal sXMLOficinas As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.insertarProcesosAsync
        Return MyBase.Channel.insertarProcesosAsync(sIdLorrinix, Tdoc, Ndoc, xmlProcesos, nivel1, nivel2, nivel3, empresa, oficina, perfilaccion, usuario, sPERMenu, sPERExportar, sPERImportar, sPERProcesos, sPERDocumentos, sParametros, sPERProcesosExp, sXMLOficinas)
    End Function
    
    ''' <summary>
    ''' Only the document number nDoc is sent, with no document type, unlike TraerColumnaPersona,
    ''' which takes both.
    ''' </summary>
    Public Function get_PrestamoxPersona(ByVal idLorrinix As String, ByVal nDoc As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_PrestamoxPersona
        Return MyBase.Channel.get_PrestamoxPersona(idLorrinix, nDoc)
    End Function
    
    Public Function get_PrestamoxPersonaAsync(ByVal idLorrinix As String, ByVal nDoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_PrestamoxPersonaAsync
        Return MyBase.Channel.get_PrestamoxPersonaAsync(idLorrinix, nDoc)
    End Function
    
    ''' <summary>
    ''' idprestamo and idProceso are both String and positional; a swapped pair compiles.
    ''' </summary>
    Public Function get_TprocesosxPrestamo(ByVal idLorrinix As String, ByVal idprestamo As String, ByVal idProceso As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_TprocesosxPrestamo
        Return MyBase.Channel.get_TprocesosxPrestamo(idLorrinix, idprestamo, idProceso)
    End Function
    
    Public Function get_TprocesosxPrestamoAsync(ByVal idLorrinix As String, ByVal idprestamo As String, ByVal idProceso As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_TprocesosxPrestamoAsync
        Return MyBase.Channel.get_TprocesosxPrestamoAsync(idLorrinix, idprestamo, idProceso)
    End Function
    
    ''' <summary>
    ''' sProcesos is the same text argument that get_ProyectosxPrestamo and validacionProYventa take
    ''' third.
    ''' </summary>
    Public Function get_ProyVentaxPrestamo(ByVal idLorrinix As String, ByVal idprestamo As String, ByVal sProcesos As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProyVentaxPrestamo
        Return MyBase.Channel.get_ProyVentaxPrestamo(idLorrinix, idprestamo, sProcesos)
    End Function
    
    Public Function get_ProyVentaxPrestamoAsync(ByVal idLorrinix As String, ByVal idprestamo As String, ByVal sProcesos As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProyVentaxPrestamoAsync
        Return MyBase.Channel.get_ProyVentaxPrestamoAsync(idLorrinix, idprestamo, sProcesos)
    End Function
    
    ''' <summary>
    ''' Adds isIdProceso after sProcesos; the first three arguments line up with
    ''' get_ProyVentaxPrestamo.
    ''' </summary>
    Public Function get_ProyectosxPrestamo(ByVal idLorrinix As String, ByVal idprestamo As String, ByVal sProcesos As String, ByVal isIdProceso As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProyectosxPrestamo
        Return MyBase.Channel.get_ProyectosxPrestamo(idLorrinix, idprestamo, sProcesos, isIdProceso)
    End Function
    
    Public Function get_ProyectosxPrestamoAsync(ByVal idLorrinix As String, ByVal idprestamo As String, ByVal sProcesos As String, ByVal isIdProceso As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProyectosxPrestamoAsync
        Return MyBase.Channel.get_ProyectosxPrestamoAsync(idLorrinix, idprestamo, sProcesos, isIdProceso)
    End Function
    
    ''' <summary>
    ''' Returns a String, not XElement or Boolean, so callers test its text to learn the outcome.
    ''' </summary>
    Public Function validacionProYventa(ByVal idLorrinix As String, ByVal idPrestamo As String, ByVal sProcesos As String, ByVal sCtivo As String) As String Implements Fachada.SRVLorrinix7.ISRVLorrinix.validacionProYventa
        Return MyBase.Channel.validacionProYventa(idLorrinix, idPrestamo, sProcesos, sCtivo)
    End Function
    
    Public Function validacionProYventaAsync(ByVal idLorrinix As String, ByVal idPrestamo As String, ByVal sProcesos As String, ByVal sCtivo As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVLorrinix7.ISRVLorrinix.validacionProYventaAsync
        Return MyBase.Channel.validacionProYventaAsync(idLorrinix, idPrestamo, sProcesos, sCtivo)
    End Function
    
    ''' <summary>
    ''' isColumna names the value to fetch and is sent as text. It goes after the document type and
    ''' number, so all four String arguments must keep that order.
    ''' </summary>
    Public Function TraerColumnaPersona(ByVal idLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isColumna As String) As String Implements Fachada.SRVLorrinix7.ISRVLorrinix.TraerColumnaPersona
        Return MyBase.Channel.TraerColumnaPersona(idLorrinix, isTDoc, isNDoc, isColumna)
    End Function
    
    Public Function TraerColumnaPersonaAsync(ByVal idLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isColumna As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVLorrinix7.ISRVLorrinix.TraerColumnaPersonaAsync
        Return MyBase.Channel.TraerColumnaPersonaAsync(idLorrinix, isTDoc, isNDoc, isColumna)
    End Function
    
    ''' <summary>
    ''' The answer comes back as a String rather than a Boolean; callers compare its text, and the
    ''' comparison they use decides how values that differ only in case are read.
    ''' </summary>
    Public Function get_ValidarTienePrstms(ByVal idLorrinix As String, ByVal idSol As String) As String Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ValidarTienePrstms
        Return MyBase.Channel.get_ValidarTienePrstms(idLorrinix, idSol)
    End Function
    
    Public Function get_ValidarTienePrstmsAsync(ByVal idLorrinix As String, ByVal idSol As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ValidarTienePrstmsAsync
        Return MyBase.Channel.get_ValidarTienePrstmsAsync(idLorrinix, idSol)
    End Function
    
    ''' <summary>
    ''' sAdicionales comes first and idLorrinix second, both String, so the usual id-first order
    ''' compiles and sends them swapped.
    ''' </summary>
    Public Function updateVentaDetalle(ByVal sAdicionales As String, ByVal idLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.updateVentaDetalle
        Return MyBase.Channel.updateVentaDetalle(sAdicionales, idLorrinix)
    End Function
    
    Public Function updateVentaDetalleAsync(ByVal sAdicionales As String, ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.updateVentaDetalleAsync
        Return MyBase.Channel.updateVentaDetalleAsync(sAdicionales, idLorrinix)
    End Function
    
    ''' <summary>
    ''' IdPrestamo comes first and idLorrinix second. Both are String, so the usual order compiles
    ''' and sends them swapped.
    ''' </summary>
    Public Function updateDesembolsoAmort(ByVal IdPrestamo As String, ByVal idLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.updateDesembolsoAmort
        Return MyBase.Channel.updateDesembolsoAmort(IdPrestamo, idLorrinix)
    End Function
    
    ''' <summary>
    ''' The async form keeps the same IdPrestamo-first order.
    ''' </summary>
    Public Function updateDesembolsoAmortAsync(ByVal IdPrestamo As String, ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.updateDesembolsoAmortAsync
        Return MyBase.Channel.updateDesembolsoAmortAsync(IdPrestamo, idLorrinix)
    End Function
    
    ''' <summary>
    ''' IdPrestamo first, then idLorrinix, then sDatos.
    ''' </summary>
    Public Function getTitulosCompra(ByVal IdPrestamo As String, ByVal idLorrinix As String, ByVal sDatos As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getTitulosCompra
        Return MyBase.Channel.getTitulosCompra(IdPrestamo, idLorrinix, sDatos)
    End Function
    
    Public Function getTitulosCompraAsync(ByVal IdPrestamo As String, ByVal idLorrinix As String, ByVal sDatos As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getTitulosCompraAsync
        ' The async form keeps IdPrestamo, idLorrinix, sDatos in that order.
        Return MyBase.Channel.getTitulosCompraAsync(IdPrestamo, idLorrinix, sDatos)
    End Function
    
    ''' <summary>
    ''' Idproceso comes before idLorrinix.
    ''' </summary>
    Public Function getLogProcesosEA(ByVal Idproceso As String, ByVal idLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getLogProcesosEA
        Return MyBase.Channel.getLogProcesosEA(Idproceso, idLorrinix)
    End Function
    
    Public Function getLogProcesosEAAsync(ByVal Idproceso As String, ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getLogProcesosEAAsync
        ' The async form also takes Idproceso before idLorrinix.
        Return MyBase.Channel.getLogProcesosEAAsync(Idproceso, idLorrinix)
    End Function
    
    ''' <summary>
    ''' idLorrinix is last, after idEstadoDestino and idPrestamo, and all three are String. A False
    ''' result comes from the service. A failed call throws instead of returning False.
    ''' </summary>
    Public Function updateEstado(ByVal idEstadoDestino As String, ByVal idPrestamo As String, ByVal idLorrinix As String) As Boolean Implements Fachada.SRVLorrinix7.ISRVLorrinix.updateEstado
        Return MyBase.Channel.updateEstado(idEstadoDestino, idPrestamo, idLorrinix)
    End Function
    
    Public Function updateEstadoAsync(ByVal idEstadoDestino As String, ByVal idPrestamo As String, ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of Boolean) Implements Fachada.SRVLorrinix7.ISRVLorrinix.updateEstadoAsync
        ' A Task(Of Boolean): a False value is the service's answer, while a failed call surfaces
        ' as an exception, either from this call or when the Task is awaited.
        Return MyBase.Channel.updateEstadoAsync(idEstadoDestino, idPrestamo, idLorrinix)
    End Function
    
    ''' <summary>
    ''' Same two String arguments as getDetalleTRXArbol, but a separate service operation; the two
    ''' are chosen by name only, and each returns its own XElement reply.
    ''' </summary>
    Public Function getDetalleTRXArbolV3(ByVal idLorrinix As String, ByVal idDiario As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getDetalleTRXArbolV3
        Return MyBase.Channel.getDetalleTRXArbolV3(idLorrinix, idDiario)
    End Function
    
    Public Function getDetalleTRXArbolV3Async(ByVal idLorrinix As String, ByVal idDiario As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getDetalleTRXArbolV3Async
        Return MyBase.Channel.getDetalleTRXArbolV3Async(idLorrinix, idDiario)
    End Function
    
    Public Function getDetalleTRXArbol(ByVal idLorrinix As String, ByVal idDiario As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getDetalleTRXArbol
        Return MyBase.Channel.getDetalleTRXArbol(idLorrinix, idDiario)
    End Function
    
    Public Function getDetalleTRXArbolAsync(ByVal idLorrinix As String, ByVal idDiario As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getDetalleTRXArbolAsync
        Return MyBase.Channel.getDetalleTRXArbolAsync(idLorrinix, idDiario)
    End Function
    
    ''' <summary>
    ''' sBusqueda is forwarded verbatim, like the search text in buscarNovedades.
    ''' </summary>
    Public Function getDetalleCuenta(ByVal idLorrinix As String, ByVal sBusqueda As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getDetalleCuenta
        Return MyBase.Channel.getDetalleCuenta(idLorrinix, sBusqueda)
    End Function
    
    Public Function getDetalleCuentaAsync(ByVal idLorrinix As String, ByVal sBusqueda As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getDetalleCuentaAsync
        Return MyBase.Channel.getDetalleCuentaAsync(idLorrinix, sBusqueda)
    End Function
    
    ''' <summary>
    ''' Takes no arguments, so it can be called before any idLorrinix is known. Like any first call,
    ''' it opens the channel.
    ''' </summary>
    Public Function getStatusServicio() As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getStatusServicio
        Return MyBase.Channel.getStatusServicio
    End Function
    
    Public Function getStatusServicioAsync() As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getStatusServicioAsync
        Return MyBase.Channel.getStatusServicioAsync
    End Function
    
    ''' <summary>
    ''' Also takes no arguments, so it can run before any id is known, and as the first call on an
    ''' instance it opens the channel.
    ''' </summary>
    Public Function getProcesoEATablero() As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getProcesoEATablero
        Return MyBase.Channel.getProcesoEATablero
    End Function
    
    Public Function getProcesoEATableroAsync() As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getProcesoEATableroAsync
        Return MyBase.Channel.getProcesoEATableroAsync
    End Function
    
    ''' <summary>
    ''' Takes only sIdLorrinix and returns the whole reply as one XElement.
    ''' </summary>
    Public Function getDataVentas(ByVal sIdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getDataVentas
        Return MyBase.Channel.getDataVentas(sIdLorrinix)
    End Function
    
    Public Function getDataVentasAsync(ByVal sIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getDataVentasAsync
        Return MyBase.Channel.getDataVentasAsync(sIdLorrinix)
    End Function
    
    ''' <summary>
    ''' Takes only idPrestamo and no idLorrinix. The date comes back as a String, and callers parse
    ''' it themselves.
    ''' </summary>
    Public Function getFechaVenta(ByVal idPrestamo As String) As String Implements Fachada.SRVLorrinix7.ISRVLorrinix.getFechaVenta
        Return MyBase.Channel.getFechaVenta(idPrestamo)
    End Function
    
    Public Function getFechaVentaAsync(ByVal idPrestamo As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getFechaVentaAsync
        Return MyBase.Channel.getFechaVentaAsync(idPrestamo)
    End Function
    
    ''' <summary>
    ''' Takes only sIdLorrinix; the reply XElement is returned as received, with no filtering or
    ''' checking here.
    ''' </summary>
    Public Function get4UltimosDTFHistorico(ByVal sIdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.get4UltimosDTFHistorico
        Return MyBase.Channel.get4UltimosDTFHistorico(sIdLorrinix)
    End Function
    
    Public Function get4UltimosDTFHistoricoAsync(ByVal sIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get4UltimosDTFHistoricoAsync
        Return MyBase.Channel.get4UltimosDTFHistoricoAsync(sIdLorrinix)
    End Function
    
    ''' <summary>
    ''' Takes only the lorrinix id; the reply is handed back unchanged.
    ''' </summary>
    Public Function consultarTCFondeador(ByVal idLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.consultarTCFondeador
        Return MyBase.Channel.consultarTCFondeador(idLorrinix)
    End Function
    
    Public Function consultarTCFondeadorAsync(ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.consultarTCFondeadorAsync
        Return MyBase.Channel.consultarTCFondeadorAsync(idLorrinix)
    End Function
    
    ''' <summary>
    ''' idCuenta and idProducto are both String and positional, so swapping them compiles.
    ''' </summary>
    Public Function getDiarioRetoma(ByVal idLorrinix As String, ByVal idCuenta As String, ByVal idProducto As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getDiarioRetoma
        Return MyBase.Channel.getDiarioRetoma(idLorrinix, idCuenta, idProducto)
    End Function
    
    Public Function getDiarioRetomaAsync(ByVal idLorrinix As String, ByVal idCuenta As String, ByVal idProducto As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getDiarioRetomaAsync
        Return MyBase.Channel.getDiarioRetomaAsync(idLorrinix, idCuenta, idProducto)
    End Function
    
    ''' <summary>
    ''' sCatExcluidas and sTipoClase are forwarded as text with no parsing here; their format is set
    ''' by the service.
    ''' </summary>
    Public Function getBalanceCuentas(ByVal idLorrinix As String, ByVal sCatExcluidas As String, ByVal sTipoClase As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getBalanceCuentas
        Return MyBase.Channel.getBalanceCuentas(idLorrinix, sCatExcluidas, sTipoClase)
    End Function
    
    Public Function getBalanceCuentasAsync(ByVal idLorrinix As String, ByVal sCatExcluidas As String, ByVal sTipoClase As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getBalanceCuentasAsync
        Return MyBase.Channel.getBalanceCuentasAsync(idLorrinix, sCatExcluidas, sTipoClase)
    End Function
    
    ''' <summary>
    ''' sOficinas is a single text payload, sent escaped like the sXMLOficinas argument of
    ''' insertarProcesos. As with any call on this client, a faulted channel makes it throw until
    ''' the instance is replaced.
    ''' </summary>
    Public Function addOficinas(ByVal idLorrinix As String, ByVal sOficinas As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.addOficinas
        Return MyBase.Channel.addOficinas(idLorrinix, sOficinas)
    End Function
End Class
End Namespace
