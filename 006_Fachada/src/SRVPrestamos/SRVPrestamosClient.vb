' Wraps the remote ISRVPrestamos service contract in a WCF client. Each operation appears twice:
' once as a blocking call and once as a Task-returning call, and both pass their arguments
' unchanged to the channel held by ClientBase. The class keeps no state of its own; the endpoint,
' binding and channel all come from the base class, set up by whichever constructor is used. The
' base class creates and opens the channel on first use, so the first call after construction also
' pays for setting up the connection. One operation, reprocesar_getTrxVenta, also has an overload
' that packs its arguments into a request object and copies a ByRef result back from the reply.
Option Strict On
Option Explicit On


Namespace SRVPrestamos
    
    ''' <summary>
    ''' Use one instance for one stretch of calls to the service. ClientBase owns the channel. After
    ''' a communication error that channel is left faulted, so later calls on the same instance
    ''' throw, and the instance has to be aborted and replaced rather than reused. Close or Dispose
    ''' releases the channel. Dispose calls Close, which throws on a faulted channel, so wrapping
    ''' the client in a Using block can hide the first error behind a second one.
    ''' DebuggerStepThrough makes the debugger step over these forwarding bodies instead of into
    ''' them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class SRVPrestamosClient
        Inherits System.ServiceModel.ClientBase(Of Fachada.SRVPrestamos.ISRVPrestamos)
        Implements Fachada.SRVPrestamos.ISRVPrestamos
        
        ''' <summary>
        ''' Uses the one client endpoint in the application configuration whose contract is
        ''' ISRVPrestamos. The base class fails when the configuration has none, or more than one,
        ''' such endpoint, so adding a second endpoint for this contract breaks every caller that
        ''' uses this constructor.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Picks the configured endpoint by its name attribute. The binding, behaviors and address
        ''' all come from that one configuration entry, so switching environments means pointing at
        ''' a different name rather than changing code.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Keeps the binding and behaviors of the named configuration entry but replaces its
        ''' address with the given text. The text is turned into an endpoint address, so a string
        ''' that is not an absolute URI makes construction throw before any call is made.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Same as the string overload, except the address arrives already built. An
        ''' EndpointAddress can also carry an identity and headers, which a plain URI string cannot
        ''' express.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Builds the client entirely in code; no configuration entry is read. Settings such as
        ''' timeouts and maximum message sizes are therefore whatever the supplied binding object
        ''' carries, not values from the configuration file.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Sends the two strings exactly as given and returns the service's string reply. Nothing
        ''' is validated on this side, so Nothing or empty values reach the service unchanged, and
        ''' any rejection comes back as an exception thrown from this call.
        ''' </summary>
        Public Function Venta_GetProyectoVentaCP(ByVal isIdkatios As String, ByVal IdPrestamo As String) As String Implements Fachada.SRVPrestamos.ISRVPrestamos.Venta_GetProyectoVentaCP
            Return MyBase.Channel.Venta_GetProyectoVentaCP(isIdkatios, IdPrestamo)
        End Function
        
        ''' <summary>
        ''' Task-based counterpart of the call above. Errors from the message exchange show up when
        ''' the returned Task is awaited, not at this line, so a caller that ignores the Task never
        ''' sees a failure.
        ''' </summary>
        Public Function Venta_GetProyectoVentaCPAsync(ByVal isIdkatios As String, ByVal IdPrestamo As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVPrestamos.ISRVPrestamos.Venta_GetProyectoVentaCPAsync
            Return MyBase.Channel.Venta_GetProyectoVentaCPAsync(isIdkatios, IdPrestamo)
        End Function
        
        ''' <summary>
        ''' Same shape as Venta_GetProyectoVentaCP, but the second argument is idProyecto rather
        ''' than IdPrestamo. The reply is plain text, so the caller has to parse any structure
        ''' inside it.
        ''' </summary>
        Public Function validarProcesamiento(ByVal isIdKatios As String, ByVal idProyecto As String) As String Implements Fachada.SRVPrestamos.ISRVPrestamos.validarProcesamiento
            Return MyBase.Channel.validarProcesamiento(isIdKatios, idProyecto)
        End Function
        
        ''' <summary>
        ''' Awaiting this Task yields the same string the blocking validarProcesamiento returns.
        ''' </summary>
        Public Function validarProcesamientoAsync(ByVal isIdKatios As String, ByVal idProyecto As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVPrestamos.ISRVPrestamos.validarProcesamientoAsync
            Return MyBase.Channel.validarProcesamientoAsync(isIdKatios, idProyecto)
        End Function
        
        ''' <summary>
        ''' Takes the same two strings in the same order as Venta_GetProyectoVentaCP. They are
        ''' separate contract operations, though, so swapping one call for the other compiles
        ''' cleanly but runs a different service operation.
        ''' </summary>
        Public Function get_getProyectoVenta(ByVal isIdKatios As String, ByVal idPrestamo As String) As String Implements Fachada.SRVPrestamos.ISRVPrestamos.get_getProyectoVenta
            Return MyBase.Channel.get_getProyectoVenta(isIdKatios, idPrestamo)
        End Function
        
        ''' <summary>
        ''' Asynchronous form. The Task's result is the reply string, delivered once the service
        ''' answers.
        ''' </summary>
        Public Function get_getProyectoVentaAsync(ByVal isIdKatios As String, ByVal idPrestamo As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVPrestamos.ISRVPrestamos.get_getProyectoVentaAsync
            Return MyBase.Channel.get_getProyectoVentaAsync(isIdKatios, idPrestamo)
        End Function
        
        ''' <summary>
        ''' Unlike the string-returning calls above, the reply is deserialized into an XElement. The
        ''' caller gets a parsed XML tree it can query with LINQ to XML, with no separate parse
        ''' step.
        ''' </summary>
        Public Function validarAjustesCompra(ByVal isIdkatios As String, ByVal idProyecto As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.validarAjustesCompra
            Return MyBase.Channel.validarAjustesCompra(isIdkatios, idProyecto)
        End Function
        
        Public Function validarAjustesCompraAsync(ByVal isIdkatios As String, ByVal idProyecto As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.validarAjustesCompraAsync
            Return MyBase.Channel.validarAjustesCompraAsync(isIdkatios, idProyecto)
        End Function
        
        ''' <summary>
        ''' Takes three identifiers in the fixed order isIdkatios, idprestamo, idProyecto. All three
        ''' are String, so swapping two of them still compiles; each call site has to keep this
        ''' order by hand.
        ''' </summary>
        Public Function get_VentaPrestamo(ByVal isIdkatios As String, ByVal idprestamo As String, ByVal idProyecto As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.get_VentaPrestamo
            Return MyBase.Channel.get_VentaPrestamo(isIdkatios, idprestamo, idProyecto)
        End Function
        
        ''' <summary>
        ''' Asynchronous form. The XElement arrives as the Task's result, and faults are raised when
        ''' the Task is awaited.
        ''' </summary>
        Public Function get_VentaPrestamoAsync(ByVal isIdkatios As String, ByVal idprestamo As String, ByVal idProyecto As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.get_VentaPrestamoAsync
            Return MyBase.Channel.get_VentaPrestamoAsync(isIdkatios, idprestamo, idProyecto)
        End Function
        
        ''' <summary>
        ''' fecha is a Date, so the serializer sends the full DateTime value, time of day included,
        ''' rather than a formatted string. ctivo is forwarded as given.
        ''' </summary>
        Public Function Reversar_Ajustar(ByVal isIdkatios As String, ByVal fecha As Date, ByVal ctivo As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.Reversar_Ajustar
            Return MyBase.Channel.Reversar_Ajustar(isIdkatios, fecha, ctivo)
        End Function
        
        Public Function Reversar_AjustarAsync(ByVal isIdkatios As String, ByVal fecha As Date, ByVal ctivo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.Reversar_AjustarAsync
            Return MyBase.Channel.Reversar_AjustarAsync(isIdkatios, fecha, ctivo)
        End Function
        
        ''' <summary>
        ''' Here the date goes as a String, not a Date, so its format is whatever text the caller
        ''' builds. This side does no parsing, and a format the service does not accept only shows
        ''' up in the reply or as a fault.
        ''' </summary>
        Public Function getDTFxFecha(ByVal isIdKatios As String, ByVal FECHA As String) As String Implements Fachada.SRVPrestamos.ISRVPrestamos.getDTFxFecha
            Return MyBase.Channel.getDTFxFecha(isIdKatios, FECHA)
        End Function
        
        Public Function getDTFxFechaAsync(ByVal isIdKatios As String, ByVal FECHA As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVPrestamos.ISRVPrestamos.getDTFxFechaAsync
            Return MyBase.Channel.getDTFxFechaAsync(isIdKatios, FECHA)
        End Function
        
        ''' <summary>
        ''' tipo is an Integer with no range check on this side, so any value, including zero or a
        ''' negative number, reaches the service. Nfon and Tfon travel as plain strings after the
        ''' Date.
        ''' </summary>
        Public Function getVentas(ByVal isIdkatios As String, ByVal fecha As Date, ByVal Nfon As String, ByVal Tfon As String, ByVal tipo As Integer) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.getVentas
            Return MyBase.Channel.getVentas(isIdkatios, fecha, Nfon, Tfon, tipo)
        End Function
        
        ''' <summary>
        ''' Asynchronous form, with the same five arguments in the same order.
        ''' </summary>
        Public Function getVentasAsync(ByVal isIdkatios As String, ByVal fecha As Date, ByVal Nfon As String, ByVal Tfon As String, ByVal tipo As Integer) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.getVentasAsync
            Return MyBase.Channel.getVentasAsync(isIdkatios, fecha, Nfon, Tfon, tipo)
        End Function
        
        ''' <summary>
        ''' xMigracion is a String, so any XML text it holds is escaped and sent as text content in
        ''' the message, not as XML nodes; the service must parse it back. forma is the only numeric
        ''' argument and is not checked here.
        ''' </summary>
        Public Function venta_Cancelaciones(ByVal isIdkatios As String, ByVal xMigracion As String, ByVal forma As Integer, ByVal idProceso As String, ByVal Tdoc As String, ByVal ndoc As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.venta_Cancelaciones
            Return MyBase.Channel.venta_Cancelaciones(isIdkatios, xMigracion, forma, idProceso, Tdoc, ndoc)
        End Function
        
        Public Function venta_CancelacionesAsync(ByVal isIdkatios As String, ByVal xMigracion As String, ByVal forma As Integer, ByVal idProceso As String, ByVal Tdoc As String, ByVal ndoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.venta_CancelacionesAsync
            Return MyBase.Channel.venta_CancelacionesAsync(isIdkatios, xMigracion, forma, idProceso, Tdoc, ndoc)
        End Function
        
        ''' <summary>
        ''' The only operation here that returns Decimal. Because Decimal is a value type the result
        ''' can never be Nothing, so the reply cannot say "no value" through it; failures arrive
        ''' only as exceptions. The date is passed as text in sFechaUP.
        ''' </summary>
        Public Function ValorAlDia(ByVal idkatios As String, ByVal sIdPrestamo As String, ByVal sFechaUP As String, ByVal idProyecto As String) As Decimal Implements Fachada.SRVPrestamos.ISRVPrestamos.ValorAlDia
            Return MyBase.Channel.ValorAlDia(idkatios, sIdPrestamo, sFechaUP, idProyecto)
        End Function
        
        ''' <summary>
        ''' The Task's result is the Decimal from the blocking form. An exception raised by the
        ''' service replaces the result when the Task is awaited.
        ''' </summary>
        Public Function ValorAlDiaAsync(ByVal idkatios As String, ByVal sIdPrestamo As String, ByVal sFechaUP As String, ByVal idProyecto As String) As System.Threading.Tasks.Task(Of Decimal) Implements Fachada.SRVPrestamos.ISRVPrestamos.ValorAlDiaAsync
            Return MyBase.Channel.ValorAlDiaAsync(idkatios, sIdPrestamo, sFechaUP, idProyecto)
        End Function
        
        ''' <summary>
        ''' Two identifiers in, XML tree out, with no other parameters.
        ''' </summary>
        Public Function get_UtilidadDia(ByVal idKatios As String, ByVal IdPrestamo As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.get_UtilidadDia
            Return MyBase.Channel.get_UtilidadDia(idKatios, IdPrestamo)
        End Function
        
        Public Function get_UtilidadDiaAsync(ByVal idKatios As String, ByVal IdPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.get_UtilidadDiaAsync
            Return MyBase.Channel.get_UtilidadDiaAsync(idKatios, IdPrestamo)
        End Function
        
        ''' <summary>
        ''' Nine String arguments. The same sequence, with bAplicaTRX added third and oProceso and
        ''' sFechaCorte added at the end, is the signature of prestamo_AddMGR below, so changes to
        ''' one usually need to be mirrored in the other.
        ''' </summary>
        Public Function prestamo_AddVentaMGR(ByVal isIdkatios As String, ByVal xMigracion As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamo_AddVentaMGR
            Return MyBase.Channel.prestamo_AddVentaMGR(isIdkatios, xMigracion, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen)
        End Function
        
        ''' <summary>
        ''' Asynchronous form, with all nine arguments forwarded in declaration order.
        ''' </summary>
        Public Function prestamo_AddVentaMGRAsync(ByVal isIdkatios As String, ByVal xMigracion As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamo_AddVentaMGRAsync
            Return MyBase.Channel.prestamo_AddVentaMGRAsync(isIdkatios, xMigracion, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen)
        End Function
        
        ''' <summary>
        ''' The argument order is reversed here: isPrestamo comes first and isIdKatios second, while
        ''' the other identifier-taking operations in this class put the idkatios value first. Since
        ''' both are String, passing them in the usual order compiles but sends them swapped.
        ''' </summary>
        Public Function prestamo_getAmortizacionCliente(ByVal isPrestamo As String, ByVal isIdKatios As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamo_getAmortizacionCliente
            Return MyBase.Channel.prestamo_getAmortizacionCliente(isPrestamo, isIdKatios)
        End Function
        
        ''' <summary>
        ''' Asynchronous form, with the same reversed argument order as the blocking call.
        ''' </summary>
        Public Function prestamo_getAmortizacionClienteAsync(ByVal isPrestamo As String, ByVal isIdKatios As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamo_getAmortizacionClienteAsync
            Return MyBase.Channel.prestamo_getAmortizacionClienteAsync(isPrestamo, isIdKatios)
        End Function
        
        ''' <summary>
        ''' One of several operations that take sTDocUsuarioActivo, sNDocUsuarioActivo and
        ''' sUrlStorage right after the first identifier. The client keeps no session values, so the
        ''' caller must supply this triple on every call.
        ''' </summary>
        Public Function get_OPrestamoPagoTrxCompWeb(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sParametros As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.get_OPrestamoPagoTrxCompWeb
            Return MyBase.Channel.get_OPrestamoPagoTrxCompWeb(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sParametros)
        End Function
        
        Public Function get_OPrestamoPagoTrxCompWebAsync(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.get_OPrestamoPagoTrxCompWebAsync
            Return MyBase.Channel.get_OPrestamoPagoTrxCompWebAsync(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sParametros)
        End Function
        
        ''' <summary>
        ''' Same five arguments as get_OPrestamoPagoTrxCompWeb, with sPrestamos added at the end.
        ''' </summary>
        Public Function get_OPrestamoPagoTrxCompWebArchivo(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sParametros As String, ByVal sPrestamos As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.get_OPrestamoPagoTrxCompWebArchivo
            Return MyBase.Channel.get_OPrestamoPagoTrxCompWebArchivo(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sParametros, sPrestamos)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of the six-argument variant.
        ''' </summary>
        Public Function get_OPrestamoPagoTrxCompWebArchivoAsync(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sParametros As String, ByVal sPrestamos As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.get_OPrestamoPagoTrxCompWebArchivoAsync
            Return MyBase.Channel.get_OPrestamoPagoTrxCompWebArchivoAsync(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sParametros, sPrestamos)
        End Function
        
        ''' <summary>
        ''' Its signature is identical to get_OPrestamoPagoTrxCompWeb, but it is a different
        ''' contract operation. Only the method name decides which operation the service runs.
        ''' </summary>
        Public Function get_OPrestamoPagoCompRetanqueo(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sParametros As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.get_OPrestamoPagoCompRetanqueo
            Return MyBase.Channel.get_OPrestamoPagoCompRetanqueo(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sParametros)
        End Function
        
        Public Function get_OPrestamoPagoCompRetanqueoAsync(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.get_OPrestamoPagoCompRetanqueoAsync
            Return MyBase.Channel.get_OPrestamoPagoCompRetanqueoAsync(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sParametros)
        End Function
        
        ''' <summary>
        ''' The String xDoc is sent as escaped text. It arrives at the service as a string, not as
        ''' an XML element, whatever it contains.
        ''' </summary>
        Public Function getAmortizacion(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.getAmortizacion
            Return MyBase.Channel.getAmortizacion(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc)
        End Function
        
        Public Function getAmortizacionAsync(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.getAmortizacionAsync
            Return MyBase.Channel.getAmortizacionAsync(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc)
        End Function
        
        ''' <summary>
        ''' Same five-argument signature as getAmortizacion, reaching a different operation.
        ''' </summary>
        Public Function get_XMLPrestamo(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.get_XMLPrestamo
            Return MyBase.Channel.get_XMLPrestamo(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc)
        End Function
        
        Public Function get_XMLPrestamoAsync(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.get_XMLPrestamoAsync
            Return MyBase.Channel.get_XMLPrestamoAsync(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc)
        End Function
        
        ''' <summary>
        ''' sTipo is passed as free text. This side does not restrict it to any set of values.
        ''' </summary>
        Public Function get_OPrestamoXML(ByVal isIdKatios As String, ByVal idPrestamo As String, ByVal sTipo As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.get_OPrestamoXML
            Return MyBase.Channel.get_OPrestamoXML(isIdKatios, idPrestamo, sTipo)
        End Function
        
        Public Function get_OPrestamoXMLAsync(ByVal isIdKatios As String, ByVal idPrestamo As String, ByVal sTipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.get_OPrestamoXMLAsync
            Return MyBase.Channel.get_OPrestamoXMLAsync(isIdKatios, idPrestamo, sTipo)
        End Function
        
        ''' <summary>
        ''' ixPaarametros is an XElement, so unlike the String xDoc arguments elsewhere it is
        ''' written into the message as real XML nodes. That makes it the only input here that the
        ''' service receives already structured.
        ''' </summary>
        Public Function get_cuentasPagar(ByVal isIdKatios As String, ByVal idPrestamo As String, ByVal ixPaarametros As System.Xml.Linq.XElement) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.get_cuentasPagar
            Return MyBase.Channel.get_cuentasPagar(isIdKatios, idPrestamo, ixPaarametros)
        End Function
        
        ''' <summary>
        ''' Asynchronous form. The XElement argument is serialized when the request is sent.
        ''' </summary>
        Public Function get_cuentasPagarAsync(ByVal isIdKatios As String, ByVal idPrestamo As String, ByVal ixPaarametros As System.Xml.Linq.XElement) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.get_cuentasPagarAsync
            Return MyBase.Channel.get_cuentasPagarAsync(isIdKatios, idPrestamo, ixPaarametros)
        End Function
        
        ''' <summary>
        ''' Twelve arguments; the longest signature in the class. bAplicaTRX is a Boolean placed
        ''' third, oProceso is a ProcesosEA value that the data contract serializer sends, and
        ''' sFechaCorte is a date carried as text at the end.
        ''' </summary>
        Public Function prestamo_AddMGR(ByVal isIdkatios As String, ByVal xMigracion As String, ByVal bAplicaTRX As Boolean, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String, ByVal oProceso As ProcesosEA, ByVal sFechaCorte As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamo_AddMGR
            Return MyBase.Channel.prestamo_AddMGR(isIdkatios, xMigracion, bAplicaTRX, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, oProceso, sFechaCorte)
        End Function
        
        ''' <summary>
        ''' Asynchronous form. It takes the same twelve arguments, including the ProcesosEA value,
        ''' in the same order.
        ''' </summary>
        Public Function prestamo_AddMGRAsync(ByVal isIdkatios As String, ByVal xMigracion As String, ByVal bAplicaTRX As Boolean, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String, ByVal oProceso As ProcesosEA, ByVal sFechaCorte As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamo_AddMGRAsync
            Return MyBase.Channel.prestamo_AddMGRAsync(isIdkatios, xMigracion, bAplicaTRX, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, oProceso, sFechaCorte)
        End Function
        
        ''' <summary>
        ''' After the usual user triple and xDoc, it appends sCuotas and sAdministrativos.
        ''' prestamo_add and prestamo_upd extend this same sequence.
        ''' </summary>
        Public Function prestamos_Simulacion(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sCuotas As String, ByVal sAdministrativos As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamos_Simulacion
            Return MyBase.Channel.prestamos_Simulacion(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sCuotas, sAdministrativos)
        End Function
        
        Public Function prestamos_SimulacionAsync(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sCuotas As String, ByVal sAdministrativos As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamos_SimulacionAsync
            Return MyBase.Channel.prestamos_SimulacionAsync(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sCuotas, sAdministrativos)
        End Function
        
        ''' <summary>
        ''' Matches prestamos_Simulacion except that the Boolean bIncorporacion sits between xDoc
        ''' and sCuotas. Dropping or moving it would shift every later String argument without a
        ''' compile error only if the types still line up, so check positions when editing calls.
        ''' </summary>
        Public Function prestamo_add(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal bIncorporacion As Boolean, ByVal sCuotas As String, ByVal sAdministrativos As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamo_add
            Return MyBase.Channel.prestamo_add(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, bIncorporacion, sCuotas, sAdministrativos)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of prestamo_add, with the Boolean in the same position.
        ''' </summary>
        Public Function prestamo_addAsync(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal bIncorporacion As Boolean, ByVal sCuotas As String, ByVal sAdministrativos As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamo_addAsync
            Return MyBase.Channel.prestamo_addAsync(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, bIncorporacion, sCuotas, sAdministrativos)
        End Function
        
        ''' <summary>
        ''' dValor is a Double, so the amount travels as a binary floating-point number. A figure
        ''' such as 0.1 has no exact Double form and arrives as the nearest value that can be
        ''' represented. dFecha is sent as a full DateTime.
        ''' </summary>
        Public Function prestamos_Desembolso(ByVal isIdKatios As String, ByVal idPrestamo As String, ByVal dValor As Double, ByVal dFecha As Date, ByVal Memo As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sXMLCategorias As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamos_Desembolso
            Return MyBase.Channel.prestamos_Desembolso(isIdKatios, idPrestamo, dValor, dFecha, Memo, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sXMLCategorias)
        End Function
        
        Public Function prestamos_DesembolsoAsync(ByVal isIdKatios As String, ByVal idPrestamo As String, ByVal dValor As Double, ByVal dFecha As Date, ByVal Memo As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sXMLCategorias As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamos_DesembolsoAsync
            Return MyBase.Channel.prestamos_DesembolsoAsync(isIdKatios, idPrestamo, dValor, dFecha, Memo, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sXMLCategorias)
        End Function
        
        ''' <summary>
        ''' Writes with four arguments, nit and a Double valor among them. The matching read,
        ''' getprestamo_DesembolsoCartera, needs only the first two.
        ''' </summary>
        Public Function prestamo_DesembolsoCartera(ByVal idKatios As String, ByVal idPrestamo As String, ByVal nit As String, ByVal valor As Double) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamo_DesembolsoCartera
            Return MyBase.Channel.prestamo_DesembolsoCartera(idKatios, idPrestamo, nit, valor)
        End Function
        
        Public Function prestamo_DesembolsoCarteraAsync(ByVal idKatios As String, ByVal idPrestamo As String, ByVal nit As String, ByVal valor As Double) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamo_DesembolsoCarteraAsync
            Return MyBase.Channel.prestamo_DesembolsoCarteraAsync(idKatios, idPrestamo, nit, valor)
        End Function
        
        ''' <summary>
        ''' Read counterpart of prestamo_DesembolsoCartera, keyed by the same idKatios and
        ''' idPrestamo pair.
        ''' </summary>
        Public Function getprestamo_DesembolsoCartera(ByVal idKatios As String, ByVal idPrestamo As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.getprestamo_DesembolsoCartera
            Return MyBase.Channel.getprestamo_DesembolsoCartera(idKatios, idPrestamo)
        End Function
        
        Public Function getprestamo_DesembolsoCarteraAsync(ByVal idKatios As String, ByVal idPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.getprestamo_DesembolsoCarteraAsync
            Return MyBase.Channel.getprestamo_DesembolsoCarteraAsync(idKatios, idPrestamo)
        End Function
        
        ''' <summary>
        ''' Three strings forwarded as given; sEstructura and sNoProducto are not checked here.
        ''' </summary>
        Public Function getEstructuraxCapturasD(ByVal idKatios As String, ByVal sEstructura As String, ByVal sNoProducto As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.getEstructuraxCapturasD
            Return MyBase.Channel.getEstructuraxCapturasD(idKatios, sEstructura, sNoProducto)
        End Function
        
        Public Function getEstructuraxCapturasDAsync(ByVal idKatios As String, ByVal sEstructura As String, ByVal sNoProducto As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.getEstructuraxCapturasDAsync
            Return MyBase.Channel.getEstructuraxCapturasDAsync(idKatios, sEstructura, sNoProducto)
        End Function
        
        ''' <summary>
        ''' Takes the prestamo_add arguments in the same order, plus sXmlDiasIncorporacion at the
        ''' end. That last value is XML carried as escaped text, like xDoc.
        ''' </summary>
        Public Function prestamo_upd(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal bIncorporacion As Boolean, ByVal sCuotas As String, ByVal sAdministrativos As String, ByVal sXmlDiasIncorporacion As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamo_upd
            Return MyBase.Channel.prestamo_upd(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, bIncorporacion, sCuotas, sAdministrativos, sXmlDiasIncorporacion)
        End Function
        
        Public Function prestamo_updAsync(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal bIncorporacion As Boolean, ByVal sCuotas As String, ByVal sAdministrativos As String, ByVal sXmlDiasIncorporacion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamo_updAsync
            Return MyBase.Channel.prestamo_updAsync(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, bIncorporacion, sCuotas, sAdministrativos, sXmlDiasIncorporacion)
        End Function
        
        ''' <summary>
        ''' dfecha and dValor follow xDoc. The Date keeps its time component and the Double keeps
        ''' binary floating-point precision on the wire.
        ''' </summary>
        Public Function CalcularCuota(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal dfecha As Date, ByVal dValor As Double) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.CalcularCuota
            Return MyBase.Channel.CalcularCuota(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, dfecha, dValor)
        End Function
        
        Public Function CalcularCuotaAsync(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal dfecha As Date, ByVal dValor As Double) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.CalcularCuotaAsync
            Return MyBase.Channel.CalcularCuotaAsync(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, dfecha, dValor)
        End Function
        
        ''' <summary>
        ''' Same five-argument signature as getAmortizacion and get_XMLPrestamo.
        ''' </summary>
        Public Function prestamos_updSaldos(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamos_updSaldos
            Return MyBase.Channel.prestamos_updSaldos(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc)
        End Function
        
        Public Function prestamos_updSaldosAsync(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamos_updSaldosAsync
            Return MyBase.Channel.prestamos_updSaldosAsync(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc)
        End Function
        
        ''' <summary>
        ''' bFinIncluido is declared Integer, not Boolean, so any Integer value goes through, not
        ''' just two states. dValor is a Double.
        ''' </summary>
        Public Function prestamosCargos_upd(ByVal isIdkatios As String, ByVal sIdPrestamo As String, ByVal sTipoCargo As String, ByVal sNombre As String, ByVal dValor As Double, ByVal bFinIncluido As Integer, ByVal sMetodo As String, ByVal sCuenta As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamosCargos_upd
            Return MyBase.Channel.prestamosCargos_upd(isIdkatios, sIdPrestamo, sTipoCargo, sNombre, dValor, bFinIncluido, sMetodo, sCuenta)
        End Function
        
        Public Function prestamosCargos_updAsync(ByVal isIdkatios As String, ByVal sIdPrestamo As String, ByVal sTipoCargo As String, ByVal sNombre As String, ByVal dValor As Double, ByVal bFinIncluido As Integer, ByVal sMetodo As String, ByVal sCuenta As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamosCargos_updAsync
            Return MyBase.Channel.prestamosCargos_updAsync(isIdkatios, sIdPrestamo, sTipoCargo, sNombre, dValor, bFinIncluido, sMetodo, sCuenta)
        End Function
        
        ''' <summary>
        ''' Identical signature to prestamosCargos_upd. The two are told apart only by which
        ''' contract operation each one calls.
        ''' </summary>
        Public Function prestamosCargos_add(ByVal isIdkatios As String, ByVal sIdPrestamo As String, ByVal sTipoCargo As String, ByVal sNombre As String, ByVal dValor As Double, ByVal bFinIncluido As Integer, ByVal sMetodo As String, ByVal sCuenta As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamosCargos_add
            Return MyBase.Channel.prestamosCargos_add(isIdkatios, sIdPrestamo, sTipoCargo, sNombre, dValor, bFinIncluido, sMetodo, sCuenta)
        End Function
        
        Public Function prestamosCargos_addAsync(ByVal isIdkatios As String, ByVal sIdPrestamo As String, ByVal sTipoCargo As String, ByVal sNombre As String, ByVal dValor As Double, ByVal bFinIncluido As Integer, ByVal sMetodo As String, ByVal sCuenta As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.prestamosCargos_addAsync
            Return MyBase.Channel.prestamosCargos_addAsync(isIdkatios, sIdPrestamo, sTipoCargo, sNombre, dValor, bFinIncluido, sMetodo, sCuenta)
        End Function
        
        ''' <summary>
        ''' Both xDoc and sParametros are strings that the service parses; this side forwards them
        ''' untouched.
        ''' </summary>
        Public Function get_OPrestamoPagoTrxWeb(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.get_OPrestamoPagoTrxWeb
            Return MyBase.Channel.get_OPrestamoPagoTrxWeb(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sParametros)
        End Function
        
        Public Function get_OPrestamoPagoTrxWebAsync(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.get_OPrestamoPagoTrxWebAsync
            Return MyBase.Channel.get_OPrestamoPagoTrxWebAsync(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sParametros)
        End Function
        
        ''' <summary>
        ''' Same arguments as get_OPrestamoPagoTrxWeb, with sConfigPagos added at the end.
        ''' </summary>
        Public Function get_OPrestamoAmortizacionR(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal sConfigPagos As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.get_OPrestamoAmortizacionR
            Return MyBase.Channel.get_OPrestamoAmortizacionR(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sParametros, sConfigPagos)
        End Function
        
        Public Function get_OPrestamoAmortizacionRAsync(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal sConfigPagos As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.get_OPrestamoAmortizacionRAsync
            Return MyBase.Channel.get_OPrestamoAmortizacionRAsync(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sParametros, sConfigPagos)
        End Function
        
        ''' <summary>
        ''' The last four arguments, sModeloVenta, IUEmpresa, TDocIUEmpresa and isCuentaOrigen, also
        ''' end prestamo_AddVentaMGR and prestamo_AddMGR. bAplicaSF is a Boolean placed just before
        ''' them.
        ''' </summary>
        Public Function procesarPagoTrxWeb(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal bAplicaSF As Boolean, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.procesarPagoTrxWeb
            Return MyBase.Channel.procesarPagoTrxWeb(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sParametros, bAplicaSF, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen)
        End Function
        
        ''' <summary>
        ''' Asynchronous form, with all eleven arguments passed in declaration order.
        ''' </summary>
        Public Function procesarPagoTrxWebAsync(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal bAplicaSF As Boolean, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.procesarPagoTrxWebAsync
            Return MyBase.Channel.procesarPagoTrxWebAsync(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sParametros, bAplicaSF, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen)
        End Function
        
        ''' <summary>
        ''' Same as procesarPagoTrxWeb without bAplicaSF, so the ten strings line up one position
        ''' earlier after sParametros.
        ''' </summary>
        Public Function procesarCausarTRXWeb(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.procesarCausarTRXWeb
            Return MyBase.Channel.procesarCausarTRXWeb(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sParametros, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen)
        End Function
        
        Public Function procesarCausarTRXWebAsync(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.procesarCausarTRXWebAsync
            Return MyBase.Channel.procesarCausarTRXWebAsync(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sParametros, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen)
        End Function
        
        ''' <summary>
        ''' Four strings forwarded as given. Empty and Nothing values are not told apart or replaced
        ''' here.
        ''' </summary>
        Public Function get_PRSTSMDetallle(ByVal idKatios As String, ByVal isDescripcion As String, ByVal isEstado As String, ByVal isEstadoA As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.get_PRSTSMDetallle
            Return MyBase.Channel.get_PRSTSMDetallle(idKatios, isDescripcion, isEstado, isEstadoA)
        End Function
        
        Public Function get_PRSTSMDetallleAsync(ByVal idKatios As String, ByVal isDescripcion As String, ByVal isEstado As String, ByVal isEstadoA As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.get_PRSTSMDetallleAsync
            Return MyBase.Channel.get_PRSTSMDetallleAsync(idKatios, isDescripcion, isEstado, isEstadoA)
        End Function
        
        ''' <summary>
        ''' dFechaV is a Date, so the whole DateTime value is serialized, including any time of day.
        ''' </summary>
        Public Function getCuotaVencimiento(ByVal isIdKatios As String, ByVal sIdPrestamo As String, ByVal dFechaV As Date) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.getCuotaVencimiento
            Return MyBase.Channel.getCuotaVencimiento(isIdKatios, sIdPrestamo, dFechaV)
        End Function
        
        Public Function getCuotaVencimientoAsync(ByVal isIdKatios As String, ByVal sIdPrestamo As String, ByVal dFechaV As Date) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.getCuotaVencimientoAsync
            Return MyBase.Channel.getCuotaVencimientoAsync(isIdKatios, sIdPrestamo, dFechaV)
        End Function
        
        ''' <summary>
        ''' XElement in and XElement out. The parameters travel as XML nodes rather than escaped
        ''' text, and the reply comes back already parsed.
        ''' </summary>
        Public Function Trx_PagoCuotaFondeador(ByVal isIdKatios As String, ByVal xParametros As System.Xml.Linq.XElement) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.Trx_PagoCuotaFondeador
            Return MyBase.Channel.Trx_PagoCuotaFondeador(isIdKatios, xParametros)
        End Function
        
        Public Function Trx_PagoCuotaFondeadorAsync(ByVal isIdKatios As String, ByVal xParametros As System.Xml.Linq.XElement) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.Trx_PagoCuotaFondeadorAsync
            Return MyBase.Channel.Trx_PagoCuotaFondeadorAsync(isIdKatios, xParametros)
        End Function
        
        ''' <summary>
        ''' xProyecto and xPrestamo are both Strings, so their content is escaped as text in the
        ''' message.
        ''' </summary>
        Public Function SimularVenta(ByVal isIdkatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xProyecto As String, ByVal xPrestamo As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.SimularVenta
            Return MyBase.Channel.SimularVenta(isIdkatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xProyecto, xPrestamo)
        End Function
        
        Public Function SimularVentaAsync(ByVal isIdkatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xProyecto As String, ByVal xPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.SimularVentaAsync
            Return MyBase.Channel.SimularVentaAsync(isIdkatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xProyecto, xPrestamo)
        End Function
        
        ''' <summary>
        ''' Returns Object() rather than a typed result. The serializer decides each element's
        ''' runtime type from the reply and the types known to the contract, so under Option Strict
        ''' callers have to test and convert each element before using it.
        ''' </summary>
        Public Function deletePrstms(ByVal isIdkatios As String, ByVal idCtivo As String, ByVal descripcion As String) As Object() Implements Fachada.SRVPrestamos.ISRVPrestamos.deletePrstms
            Return MyBase.Channel.deletePrstms(isIdkatios, idCtivo, descripcion)
        End Function
        
        Public Function deletePrstmsAsync(ByVal isIdkatios As String, ByVal idCtivo As String, ByVal descripcion As String) As System.Threading.Tasks.Task(Of Object()) Implements Fachada.SRVPrestamos.ISRVPrestamos.deletePrstmsAsync
            Return MyBase.Channel.deletePrstmsAsync(isIdkatios, idCtivo, descripcion)
        End Function
        
        ''' <summary>
        ''' Message-contract form: the whole request travels as one reprocesar_getTrxVentaRequest
        ''' and the reply as one response object. EditorBrowsable(Advanced) hides it from the
        ''' default IntelliSense list so callers see the overload below first, but it stays public
        ''' and callable.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function reprocesar_getTrxVenta(ByVal request As Fachada.SRVPrestamos.reprocesar_getTrxVentaRequest) As Fachada.SRVPrestamos.reprocesar_getTrxVentaResponse Implements Fachada.SRVPrestamos.ISRVPrestamos.reprocesar_getTrxVenta
            Return MyBase.Channel.reprocesar_getTrxVenta(request)
        End Function
        
        ''' <summary>
        ''' Not part of the interface. It builds the request, calls the message-contract form,
        ''' copies the returned oProyVentasDetalle into the caller's ByRef variable and returns the
        ''' result field. The reply is deserialized into a new object, so the caller's variable ends
        ''' up pointing at a new instance, and other references to the original object do not see
        ''' the service's changes.
        ''' </summary>
        Public Function reprocesar_getTrxVenta(ByVal isIdkatios As String, ByRef oProyVentasDetalle As ProyVentasDetalle, ByVal cuotas As String, ByVal idfechaCompra As Date) As ProyVentasDetalle
            ' Each field is set one by one. A field left unset would be sent with its default
            ' value.
            Dim inValue As Fachada.SRVPrestamos.reprocesar_getTrxVentaRequest = New Fachada.SRVPrestamos.reprocesar_getTrxVentaRequest()
            inValue.isIdkatios = isIdkatios
            inValue.oProyVentasDetalle = oProyVentasDetalle
            inValue.cuotas = cuotas
            inValue.idfechaCompra = idfechaCompra
            ' Calling through the interface reaches the member that Implements the contract
            ' operation, which sends the request on the channel.
            Dim retVal As Fachada.SRVPrestamos.reprocesar_getTrxVentaResponse = CType(Me,Fachada.SRVPrestamos.ISRVPrestamos).reprocesar_getTrxVenta(inValue)
            ' The copy-back runs only after a reply arrives. If the call throws, the caller's
            ' variable keeps the object it passed in.
            oProyVentasDetalle = retVal.oProyVentasDetalle
            ' The return value and the ByRef output are two separate fields of the response, read
            ' independently.
            Return retVal.reprocesar_getTrxVentaResult
        End Function
        
        ''' <summary>
        ''' Async callers build the request themselves and read the updated oProyVentasDetalle from
        ''' the response object, because a Task cannot write back through a ByRef argument.
        ''' </summary>
        Public Function reprocesar_getTrxVentaAsync(ByVal request As Fachada.SRVPrestamos.reprocesar_getTrxVentaRequest) As System.Threading.Tasks.Task(Of Fachada.SRVPrestamos.reprocesar_getTrxVentaResponse) Implements Fachada.SRVPrestamos.ISRVPrestamos.reprocesar_getTrxVentaAsync
            Return MyBase.Channel.reprocesar_getTrxVentaAsync(request)
        End Function
        
        ''' <summary>
        ''' Returns no value, so success is known only from the absence of an exception.
        ''' ioProyectoVentaDetalle is passed ByVal, so changes the service makes to it are not
        ''' copied back, unlike in reprocesar_getTrxVenta. idfechaCompra is a String here but a Date
        ''' in the request of reprocesar_getTrxVenta.
        ''' </summary>
        Public Sub reprocesar_AddVenta(ByVal isIdkatios As String, ByVal idfechaCompra As String, ByVal ioProyectoVentaDetalle As ProyVentasDetalle, ByVal idCuenta As String) Implements Fachada.SRVPrestamos.ISRVPrestamos.reprocesar_AddVenta
            MyBase.Channel.reprocesar_AddVenta(isIdkatios, idfechaCompra, ioProyectoVentaDetalle, idCuenta)
        End Sub
        
        ''' <summary>
        ''' Returns a plain Task with no result; awaiting it only reports completion or failure.
        ''' </summary>
        Public Function reprocesar_AddVentaAsync(ByVal isIdkatios As String, ByVal idfechaCompra As String, ByVal ioProyectoVentaDetalle As ProyVentasDetalle, ByVal idCuenta As String) As System.Threading.Tasks.Task Implements Fachada.SRVPrestamos.ISRVPrestamos.reprocesar_AddVentaAsync
            Return MyBase.Channel.reprocesar_AddVentaAsync(isIdkatios, idfechaCompra, ioProyectoVentaDetalle, idCuenta)
        End Function
        
        ''' <summary>
        ''' Like calcularValor but with an extra sFechaUan before sFechaUP. All dates and the rate
        ''' sTasa go as text, with no parsing on this side.
        ''' </summary>
        Public Sub reCalcularValor(ByVal idkatios As String, ByVal sIdPrestamo As String, ByVal sTasa As String, ByVal sFechaUan As String, ByVal sFechaUP As String) Implements Fachada.SRVPrestamos.ISRVPrestamos.reCalcularValor
            MyBase.Channel.reCalcularValor(idkatios, sIdPrestamo, sTasa, sFechaUan, sFechaUP)
        End Sub
        
        Public Function reCalcularValorAsync(ByVal idkatios As String, ByVal sIdPrestamo As String, ByVal sTasa As String, ByVal sFechaUan As String, ByVal sFechaUP As String) As System.Threading.Tasks.Task Implements Fachada.SRVPrestamos.ISRVPrestamos.reCalcularValorAsync
            Return MyBase.Channel.reCalcularValorAsync(idkatios, sIdPrestamo, sTasa, sFechaUan, sFechaUP)
        End Function
        
        ''' <summary>
        ''' Returns nothing. The only feedback is an exception when the service faults or the call
        ''' times out.
        ''' </summary>
        Public Sub calcularValor(ByVal idkatios As String, ByVal sIdPrestamo As String, ByVal sTasa As String, ByVal sFechaUP As String) Implements Fachada.SRVPrestamos.ISRVPrestamos.calcularValor
            MyBase.Channel.calcularValor(idkatios, sIdPrestamo, sTasa, sFechaUP)
        End Sub
        
        Public Function calcularValorAsync(ByVal idkatios As String, ByVal sIdPrestamo As String, ByVal sTasa As String, ByVal sFechaUP As String) As System.Threading.Tasks.Task Implements Fachada.SRVPrestamos.ISRVPrestamos.calcularValorAsync
            Return MyBase.Channel.calcularValorAsync(idkatios, sIdPrestamo, sTasa, sFechaUP)
        End Function
        
        ''' <summary>
        ''' Returns an XElement and takes ixTotales, nombre and tipo as strings. It is a different
        ''' operation from ValorAlDia, whose result is a single Decimal.
        ''' </summary>
        Public Function getValorAlDia(ByVal isIdkatios As String, ByVal ixTotales As String, ByVal nombre As String, ByVal tipo As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.getValorAlDia
            Return MyBase.Channel.getValorAlDia(isIdkatios, ixTotales, nombre, tipo)
        End Function
        
        Public Function getValorAlDiaAsync(ByVal isIdkatios As String, ByVal ixTotales As String, ByVal nombre As String, ByVal tipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.getValorAlDiaAsync
            Return MyBase.Channel.getValorAlDiaAsync(isIdkatios, ixTotales, nombre, tipo)
        End Function
        
        ''' <summary>
        ''' Shares its first four arguments with getVentas but has no tipo.
        ''' </summary>
        Public Function AjustarVentas(ByVal isIdkatios As String, ByVal fecha As Date, ByVal Nfon As String, ByVal Tfon As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.AjustarVentas
            Return MyBase.Channel.AjustarVentas(isIdkatios, fecha, Nfon, Tfon)
        End Function
        
        Public Function AjustarVentasAsync(ByVal isIdkatios As String, ByVal fecha As Date, ByVal Nfon As String, ByVal Tfon As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.AjustarVentasAsync
            Return MyBase.Channel.AjustarVentasAsync(isIdkatios, fecha, Nfon, Tfon)
        End Function
        
        ''' <summary>
        ''' Takes two identifiers; the reply is an XML tree.
        ''' </summary>
        Public Function Venta_getAjuste(ByVal isIdkatios As String, ByVal idprestamo As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.Venta_getAjuste
            Return MyBase.Channel.Venta_getAjuste(isIdkatios, idprestamo)
        End Function
        
        Public Function Venta_getAjusteAsync(ByVal isIdkatios As String, ByVal idprestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.Venta_getAjusteAsync
            Return MyBase.Channel.Venta_getAjusteAsync(isIdkatios, idprestamo)
        End Function
        
        ''' <summary>
        ''' Like procesarPagoTrxWeb without bAplicaSF, sModeloVenta and isCuentaOrigen. IUEmpresa
        ''' and TDocIUEmpresa end the list here in the same relative order.
        ''' </summary>
        Public Function procesarPagoAbonos(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.procesarPagoAbonos
            Return MyBase.Channel.procesarPagoAbonos(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sParametros, IUEmpresa, TDocIUEmpresa)
        End Function
        
        Public Function procesarPagoAbonosAsync(ByVal isIdKatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.procesarPagoAbonosAsync
            Return MyBase.Channel.procesarPagoAbonosAsync(isIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sParametros, IUEmpresa, TDocIUEmpresa)
        End Function
        
        ''' <summary>
        ''' The shortest processing signature: one identifier and a parameter string, both forwarded
        ''' unchanged.
        ''' </summary>
        Public Function procesarDevolucion(ByVal isIdKatios As String, ByVal sParametros As String) As System.Xml.Linq.XElement Implements Fachada.SRVPrestamos.ISRVPrestamos.procesarDevolucion
            Return MyBase.Channel.procesarDevolucion(isIdKatios, sParametros)
        End Function
        
        ''' <summary>
        ''' Asynchronous form. A fault from the service surfaces when the returned Task is awaited.
        ''' </summary>
        Public Function procesarDevolucionAsync(ByVal isIdKatios As String, ByVal sParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVPrestamos.ISRVPrestamos.procesarDevolucionAsync
            Return MyBase.Channel.procesarDevolucionAsync(isIdKatios, sParametros)
        End Function
    End Class
End Namespace
