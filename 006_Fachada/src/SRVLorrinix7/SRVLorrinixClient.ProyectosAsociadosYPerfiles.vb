' Forwards calls to a remote service. Each Public Function passes its arguments unchanged and in
' the same order to the matching member of MyBase.Channel, the proxy that ClientBase builds for
' ISRVLorrinix, and returns the service's answer. Operations come in pairs: the blocking form
' returns the answer, and the Async form returns the channel's Task without awaiting it. No member
' keeps state of its own. The only shared state is the ClientBase connection, so once that channel
' is Faulted, every later call through the same instance fails until a new client is created.
' Nearly every parameter is a String and argument order varies between members, so the compiler
' cannot catch swapped values.
Option Strict On
Option Explicit On

Imports System
Imports System.ServiceModel
Imports System.Threading.Tasks


Namespace SRVLorrinix7
    
    Partial Public Class SRVLorrinixClient
        Inherits System.ServiceModel.ClientBase(Of Fachada.SRVLorrinix7.ISRVLorrinix)
        Implements Fachada.SRVLorrinix7.ISRVLorrinix
        
        ''' <summary>
        ''' Sends the company identifier and the activity text, then returns the XElement reply as
        ''' is; nothing here reads the reply, so any check for an empty or error element falls to
        ''' the caller.
        ''' </summary>
        Public Function empresa_EstadosPosibles(ByVal isIdLorrinix As String, ByVal sActividad As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_EstadosPosibles
            Return MyBase.Channel.empresa_EstadosPosibles(isIdLorrinix, sActividad)
        End Function
        
        ''' <summary>
        ''' Hands back the channel's Task directly instead of awaiting it, so no state machine is
        ''' built here; an exception the channel raises synchronously leaves this method at once,
        ''' while errors carried by the Task appear only when it is awaited.
        ''' </summary>
        Public Function empresa_EstadosPosiblesAsync(ByVal isIdLorrinix As String, ByVal sActividad As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_EstadosPosiblesAsync
            Return MyBase.Channel.empresa_EstadosPosiblesAsync(isIdLorrinix, sActividad)
        End Function
        
        ''' <summary>
        ''' Four Strings in a row: company, request id, sData and sValor. Passing the value before
        ''' the data field still compiles under Option Strict On and reaches the service with the
        ''' two swapped, because nothing here checks them.
        ''' </summary>
        Public Function solicitud_ActualizarValor(ByVal IdLorrinix As String, ByVal sIdSolicitud As String, ByVal sData As String, ByVal sValor As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.solicitud_ActualizarValor
            Return MyBase.Channel.solicitud_ActualizarValor(IdLorrinix, sIdSolicitud, sData, sValor)
        End Function
        
        ''' <summary>
        ''' Uses the same four Strings in the same order as solicitud_ActualizarValor; the Task's
        ''' result is the XElement the service sends back for the update.
        ''' </summary>
        Public Function solicitud_ActualizarValorAsync(ByVal IdLorrinix As String, ByVal sIdSolicitud As String, ByVal sData As String, ByVal sValor As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.solicitud_ActualizarValorAsync
            Return MyBase.Channel.solicitud_ActualizarValorAsync(IdLorrinix, sIdSolicitud, sData, sValor)
        End Function
        
        ''' <summary>
        ''' Only the company identifier is sent; the XElement reply is returned without parsing, so
        ''' its shape is set entirely by the service contract.
        ''' </summary>
        Public Function get_EstructurasVT(ByVal idLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_EstructurasVT
            Return MyBase.Channel.get_EstructurasVT(idLorrinix)
        End Function
        
        ''' <summary>
        ''' Goes through the same ClientBase channel as every other member, so it shares that
        ''' channel's open or faulted state.
        ''' </summary>
        Public Function get_EstructurasVTAsync(ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_EstructurasVTAsync
            Return MyBase.Channel.get_EstructurasVTAsync(idLorrinix)
        End Function
        
        ''' <summary>
        ''' tipo and the three generic Strings d1, d2 and d3 are passed by position; the contract
        ''' gives them no distinct types, and a Nothing passed for an unused one is forwarded to the
        ''' channel unchanged.
        ''' </summary>
        Public Function consultasProfile(ByVal idLorrinix As String, ByVal tipo As String, ByVal d1 As String, ByVal d2 As String, ByVal d3 As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.consultasProfile
            Return MyBase.Channel.consultasProfile(idLorrinix, tipo, d1, d2, d3)
        End Function
        
        ''' <summary>
        ''' Takes the same five Strings as consultasProfile and hands them to the channel's
        ''' Task-based operation; awaiting it yields the kind of XElement the blocking call returns.
        ''' </summary>
        Public Function consultasProfileAsync(ByVal idLorrinix As String, ByVal tipo As String, ByVal d1 As String, ByVal d2 As String, ByVal d3 As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.consultasProfileAsync
            Return MyBase.Channel.consultasProfileAsync(idLorrinix, tipo, d1, d2, d3)
        End Function
        
        ''' <summary>
        ''' Here the category comes before isIdLorrinix, unlike most members where the company
        ''' identifier is first. With every parameter a String, passing them in the wrong order
        ''' still compiles. iTipo is a String in this member but an Integer in get_tableroProcesos.
        ''' </summary>
        Public Function cartera_getDetalleCategoria(ByVal isCategoria As String, ByVal isIdLorrinix As String, ByVal iTipo As String, ByVal sIdPrestamo As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.cartera_getDetalleCategoria
            ' The four arguments are forwarded in declaration order, so the service receives them
            ' in the category-first order of the signature.
            Return MyBase.Channel.cartera_getDetalleCategoria(isCategoria, isIdLorrinix, iTipo, sIdPrestamo)
        End Function
        
        ''' <summary>
        ''' Keeps the category-first order and the String iTipo; under Option Strict On, code
        ''' holding an Integer type must convert it, for example with CStr(2), before calling.
        ''' </summary>
        Public Function cartera_getDetalleCategoriaAsync(ByVal isCategoria As String, ByVal isIdLorrinix As String, ByVal iTipo As String, ByVal sIdPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.cartera_getDetalleCategoriaAsync
            Return MyBase.Channel.cartera_getDetalleCategoriaAsync(isCategoria, isIdLorrinix, iTipo, sIdPrestamo)
        End Function
        
        ''' <summary>
        ''' Company identifier first, then the loan id as a String; the reply XElement comes back to
        ''' the caller untouched.
        ''' </summary>
        Public Function cartera_getDetalleSaldosF(ByVal isIdLorrinix As String, ByVal sIdPrestamo As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.cartera_getDetalleSaldosF
            Return MyBase.Channel.cartera_getDetalleSaldosF(isIdLorrinix, sIdPrestamo)
        End Function
        
        ''' <summary>
        ''' Takes the same two String arguments in the same order as cartera_getDetalleSaldosF, and
        ''' the Task carries the XElement reply.
        ''' </summary>
        Public Function cartera_getDetalleSaldosFAsync(ByVal isIdLorrinix As String, ByVal sIdPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.cartera_getDetalleSaldosFAsync
            Return MyBase.Channel.cartera_getDetalleSaldosFAsync(isIdLorrinix, sIdPrestamo)
        End Function
        
        ''' <summary>
        ''' isIdPuente comes before isIdLorrinix. Both are Strings, so a reversed call compiles and
        ''' reaches the service with the values swapped.
        ''' </summary>
        Public Function cartera_getDetallePuente(ByVal isIdPuente As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.cartera_getDetallePuente
            ' Forwarded in declared order, so the puente id also travels first to the service.
            Return MyBase.Channel.cartera_getDetallePuente(isIdPuente, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Keeps the puente-first order of the blocking form, so switching between the two forms
        ''' needs no reordering of arguments.
        ''' </summary>
        Public Function cartera_getDetallePuenteAsync(ByVal isIdPuente As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.cartera_getDetallePuenteAsync
            Return MyBase.Channel.cartera_getDetallePuenteAsync(isIdPuente, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Single-argument lookup: only the company identifier goes out, and the XElement the
        ''' service returns comes back as is.
        ''' </summary>
        Public Function getPUCCuentas(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getPUCCuentas
            Return MyBase.Channel.getPUCCuentas(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Nothing is awaited here, so the caller decides when the continuation runs and on which
        ''' context.
        ''' </summary>
        Public Function getPUCCuentasAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getPUCCuentasAsync
            Return MyBase.Channel.getPUCCuentasAsync(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' The first parameter is named isIdkatios rather than isIdLorrinix but holds the same
        ''' leading position; id, texto and sData1 follow as plain Strings, so any two of them can
        ''' be swapped without a compile error.
        ''' </summary>
        Public Function buscadorGenerico(ByVal isIdkatios As String, ByVal id As String, ByVal texto As String, ByVal sData1 As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.buscadorGenerico
            Return MyBase.Channel.buscadorGenerico(isIdkatios, id, texto, sData1)
        End Function
        
        ''' <summary>
        ''' Same four Strings as buscadorGenerico in the same order; the XElement result arrives
        ''' through the Task.
        ''' </summary>
        Public Function buscadorGenericoAsync(ByVal isIdkatios As String, ByVal id As String, ByVal texto As String, ByVal sData1 As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.buscadorGenericoAsync
            Return MyBase.Channel.buscadorGenericoAsync(isIdkatios, id, texto, sData1)
        End Function
        
        ''' <summary>
        ''' Sends a DiarioTRX data contract object with the company identifier. The blocking call
        ''' finishes before it returns, so changes made to the object afterwards cannot be part of
        ''' that request.
        ''' </summary>
        Public Function updDetTRX(ByVal IdLorrinix As String, ByVal oDiarioTRX As Fachada.SRVLorrinix7.DiarioTRX) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.updDetTRX
            Return MyBase.Channel.updDetTRX(IdLorrinix, oDiarioTRX)
        End Function
        
        ''' <summary>
        ''' The caller keeps ownership of oDiarioTRX; this method neither copies nor validates it
        ''' before handing it to the channel, so the object is best left unchanged until the Task
        ''' completes.
        ''' </summary>
        Public Function updDetTRXAsync(ByVal IdLorrinix As String, ByVal oDiarioTRX As Fachada.SRVLorrinix7.DiarioTRX) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.updDetTRXAsync
            Return MyBase.Channel.updDetTRXAsync(IdLorrinix, oDiarioTRX)
        End Function
        
        ''' <summary>
        ''' Eleven Strings are forwarded by position, with sOpcion and sCodPlatilla right after the
        ''' identifier. Neighbouring pairs such as sSeparador and sRaiz, or sTipoNovedad and
        ''' sTipoEjec, can be swapped without a compile error because they share the String type.
        ''' </summary>
        Public Function AdmonPlantillas_Inset_Update(ByVal isIdkatios As String, ByVal sOpcion As String, ByVal sCodPlatilla As String, ByVal sDesc As String, ByVal sSeparador As String, ByVal sRaiz As String, ByVal sTipoNovedad As String, ByVal sTipoEjec As String, ByVal sDestino As String, ByVal sMaxNoReg As String, ByVal sNombre As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.AdmonPlantillas_Inset_Update
            ' The line continuation after sTipoNovedad only wraps the call; the argument list is
            ' still the eleven parameters in declaration order.
            Return MyBase.Channel.AdmonPlantillas_Inset_Update(isIdkatios, sOpcion, sCodPlatilla, sDesc, sSeparador, sRaiz, sTipoNovedad, _
                    sTipoEjec, sDestino, sMaxNoReg, sNombre)
        End Function
        
        ''' <summary>
        ''' Uses the identical eleven-argument order, so a caller can switch forms by adding Async
        ''' and awaiting, without reordering anything.
        ''' </summary>
        Public Function AdmonPlantillas_Inset_UpdateAsync(ByVal isIdkatios As String, ByVal sOpcion As String, ByVal sCodPlatilla As String, ByVal sDesc As String, ByVal sSeparador As String, ByVal sRaiz As String, ByVal sTipoNovedad As String, ByVal sTipoEjec As String, ByVal sDestino As String, ByVal sMaxNoReg As String, ByVal sNombre As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.AdmonPlantillas_Inset_UpdateAsync
            ' Forwards by position just as the blocking form does, and the Task yields the
            ' service's XElement reply.
            Return MyBase.Channel.AdmonPlantillas_Inset_UpdateAsync(isIdkatios, sOpcion, sCodPlatilla, sDesc, sSeparador, sRaiz, sTipoNovedad, _
                    sTipoEjec, sDestino, sMaxNoReg, sNombre)
        End Function
        
        ''' <summary>
        ''' Two Strings go out, the identifier and sCodPlatilla, and the XElement reply is returned
        ''' without inspection.
        ''' </summary>
        Public Function AdmonPlantillas_lista(ByVal isIdkatios As String, ByVal sCodPlatilla As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.AdmonPlantillas_lista
            Return MyBase.Channel.AdmonPlantillas_lista(isIdkatios, sCodPlatilla)
        End Function
        
        ''' <summary>
        ''' Same two arguments as AdmonPlantillas_lista; an exception raised synchronously by the
        ''' channel propagates straight out of this call.
        ''' </summary>
        Public Function AdmonPlantillas_listaAsync(ByVal isIdkatios As String, ByVal sCodPlatilla As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.AdmonPlantillas_listaAsync
            Return MyBase.Channel.AdmonPlantillas_listaAsync(isIdkatios, sCodPlatilla)
        End Function
        
        ''' <summary>
        ''' Sends a ProyVentas object with the identifier. get_ProYVentas and get_ProYVentasC return
        ''' the same type, so a caller can read one, change it and send it back through this member.
        ''' </summary>
        Public Function proyVentas_add(ByVal isIdkatios As String, ByVal proyVentas As Fachada.SRVLorrinix7.ProyVentas) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.proyVentas_add
            Return MyBase.Channel.proyVentas_add(isIdkatios, proyVentas)
        End Function
        
        ''' <summary>
        ''' The ProyVentas argument stays owned by the caller, and the Task completes with the
        ''' service's XElement answer.
        ''' </summary>
        Public Function proyVentas_addAsync(ByVal isIdkatios As String, ByVal proyVentas As Fachada.SRVLorrinix7.ProyVentas) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.proyVentas_addAsync
            Return MyBase.Channel.proyVentas_addAsync(isIdkatios, proyVentas)
        End Function
        
        ''' <summary>
        ''' Unlike most members here, the reply is a typed ProyPagos object, deserialized by the
        ''' channel from the service response, rather than XML.
        ''' </summary>
        Public Function get_ProYPagos(ByVal isIdkatios As String, ByVal isCtivo As String) As Fachada.SRVLorrinix7.ProyPagos Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYPagos
            Return MyBase.Channel.get_ProYPagos(isIdkatios, isCtivo)
        End Function
        
        ''' <summary>
        ''' The Task yields a ProyPagos, the type that caja_AdministrativoProyPagos accepts as
        ''' ioSolicitud, so the result can feed that call.
        ''' </summary>
        Public Function get_ProYPagosAsync(ByVal isIdkatios As String, ByVal isCtivo As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyPagos) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYPagosAsync
            Return MyBase.Channel.get_ProYPagosAsync(isIdkatios, isCtivo)
        End Function
        
        ''' <summary>
        ''' Eighteen arguments of six types travel in one call: Strings, a Date, a Double total, a
        ''' Decimal rate, a ProyPagos and a Boolean. Under Option Strict On a Decimal amount can go
        ''' to idTotal directly, because Decimal to Double widens, but a Double rate for idTasa
        ''' needs CDec, because Double to Decimal narrows.
        ''' </summary>
        Public Function caja_AdministrativoProyPagos(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioSolicitud As Fachada.SRVLorrinix7.ProyPagos, ByVal ibAplicaProceso As Boolean) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_AdministrativoProyPagos
            ' Arguments are forwarded in declaration order across three wrapped lines; the
            ' continuations break the list only visually.
            Return MyBase.Channel.caja_AdministrativoProyPagos(isIdLorrinix, isTDocUsu, isNDocUsu, isIPOrigen, idfecha, isTDocBen, isNDocBen, isDescripcion, _
                    ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, ioSolicitud, _
                    ibAplicaProceso)
        End Function
        
        ''' <summary>
        ''' Has the same eighteen-parameter signature as the blocking form; the ProyPagos passed as
        ''' ioSolicitud can be the result of get_ProYPagos or its Async form.
        ''' </summary>
        Public Function caja_AdministrativoProyPagosAsync(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioSolicitud As Fachada.SRVLorrinix7.ProyPagos, ByVal ibAplicaProceso As Boolean) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_AdministrativoProyPagosAsync
            ' Forwarded by position to the channel, with ibAplicaProceso last in both forms, so a
            ' Boolean placed elsewhere fails to compile rather than shifting values.
            Return MyBase.Channel.caja_AdministrativoProyPagosAsync(isIdLorrinix, isTDocUsu, isNDocUsu, isIPOrigen, idfecha, isTDocBen, isNDocBen, isDescripcion, _
                    ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, ioSolicitud, _
                    ibAplicaProceso)
        End Function
        
        ''' <summary>
        ''' Returns a plain String instead of XML; this method adds no conversion, so any parsing of
        ''' that text is up to the caller.
        ''' </summary>
        Public Function get_IDEmpresasAsociadas(ByVal isIdLorrinix As String, ByVal isDescripcion As String) As String Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_IDEmpresasAsociadas
            Return MyBase.Channel.get_IDEmpresasAsociadas(isIdLorrinix, isDescripcion)
        End Function
        
        ''' <summary>
        ''' Returns Task(Of String) and takes the same two arguments in the same order as
        ''' get_IDEmpresasAsociadas.
        ''' </summary>
        Public Function get_IDEmpresasAsociadasAsync(ByVal isIdLorrinix As String, ByVal isDescripcion As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_IDEmpresasAsociadasAsync
            Return MyBase.Channel.get_IDEmpresasAsociadasAsync(isIdLorrinix, isDescripcion)
        End Function
        
        ''' <summary>
        ''' Adds isIdPrestamo to the pair used by get_ProYPagos and returns the typed
        ''' ProyPagosDetalle the channel deserializes.
        ''' </summary>
        Public Function get_ProYPagosDetalle(ByVal isIdkatios As String, ByVal isCtivo As String, ByVal isIdPrestamo As String) As Fachada.SRVLorrinix7.ProyPagosDetalle Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYPagosDetalle
            Return MyBase.Channel.get_ProYPagosDetalle(isIdkatios, isCtivo, isIdPrestamo)
        End Function
        
        ''' <summary>
        ''' The three Strings keep their order: identifier, isCtivo, isIdPrestamo; reversing the
        ''' last two still compiles.
        ''' </summary>
        Public Function get_ProYPagosDetalleAsync(ByVal isIdkatios As String, ByVal isCtivo As String, ByVal isIdPrestamo As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyPagosDetalle) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYPagosDetalleAsync
            Return MyBase.Channel.get_ProYPagosDetalleAsync(isIdkatios, isCtivo, isIdPrestamo)
        End Function
        
        ''' <summary>
        ''' The parameter is named proyVentas but its type is ProyVentasDetalle, the type
        ''' get_ProYVentasDetalle returns; a ProyVentas object is rejected here at compile time.
        ''' </summary>
        Public Function proyVentasDetalle_add(ByVal isIdkatios As String, ByVal proyVentas As Fachada.SRVLorrinix7.ProyVentasDetalle) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.proyVentasDetalle_add
            Return MyBase.Channel.proyVentasDetalle_add(isIdkatios, proyVentas)
        End Function
        
        ''' <summary>
        ''' The same ProyVentasDetalle type rule applies to its proyVentas argument, and the Task
        ''' carries the XElement reply.
        ''' </summary>
        Public Function proyVentasDetalle_addAsync(ByVal isIdkatios As String, ByVal proyVentas As Fachada.SRVLorrinix7.ProyVentasDetalle) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.proyVentasDetalle_addAsync
            Return MyBase.Channel.proyVentasDetalle_addAsync(isIdkatios, proyVentas)
        End Function
        
        ''' <summary>
        ''' Same three-String shape as get_ProYPagosDetalle but returns ProyVentasDetalle, so two
        ''' calls that differ only by name take identical arguments.
        ''' </summary>
        Public Function get_ProYVentasDetalle(ByVal isIdkatios As String, ByVal isCtivo As String, ByVal isIdPrestamo As String) As Fachada.SRVLorrinix7.ProyVentasDetalle Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYVentasDetalle
            Return MyBase.Channel.get_ProYVentasDetalle(isIdkatios, isCtivo, isIdPrestamo)
        End Function
        
        ''' <summary>
        ''' The Task yields the ProyVentasDetalle the channel deserialized, ready to be sent back
        ''' through proyVentasDetalle_add.
        ''' </summary>
        Public Function get_ProYVentasDetalleAsync(ByVal isIdkatios As String, ByVal isCtivo As String, ByVal isIdPrestamo As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyVentasDetalle) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYVentasDetalleAsync
            Return MyBase.Channel.get_ProYVentasDetalleAsync(isIdkatios, isCtivo, isIdPrestamo)
        End Function
        
        ''' <summary>
        ''' Two-String lookup that returns a typed ProyVentas, the same type that proyVentas_add
        ''' sends.
        ''' </summary>
        Public Function get_ProYVentas(ByVal isIdkatios As String, ByVal isCtivo As String) As Fachada.SRVLorrinix7.ProyVentas Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYVentas
            Return MyBase.Channel.get_ProYVentas(isIdkatios, isCtivo)
        End Function
        
        ''' <summary>
        ''' Takes the same two Strings as get_ProYVentas, and awaiting the Task gives the ProyVentas
        ''' reply.
        ''' </summary>
        Public Function get_ProYVentasAsync(ByVal isIdkatios As String, ByVal isCtivo As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyVentas) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYVentasAsync
            Return MyBase.Channel.get_ProYVentasAsync(isIdkatios, isCtivo)
        End Function
        
        ''' <summary>
        ''' Same two-String input as get_ProYPagos; the reply is typed as ProyPagosF.
        ''' </summary>
        Public Function get_ProYPagosF(ByVal isIdkatios As String, ByVal isCtivo As String) As Fachada.SRVLorrinix7.ProyPagosF Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYPagosF
            Return MyBase.Channel.get_ProYPagosF(isIdkatios, isCtivo)
        End Function
        
        ''' <summary>
        ''' Returns Task(Of ProyPagosF) and forwards the same two Strings as get_ProYPagosF.
        ''' </summary>
        Public Function get_ProYPagosFAsync(ByVal isIdkatios As String, ByVal isCtivo As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyPagosF) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYPagosFAsync
            Return MyBase.Channel.get_ProYPagosFAsync(isIdkatios, isCtivo)
        End Function
        
        ''' <summary>
        ''' iResumen is an Integer and iIdPrestamo a Double, whereas the loan parameters elsewhere
        ''' in this class are Strings. Under Option Strict On a String loan id such as "1024" must
        ''' first be converted, for example with CDbl("1024").
        ''' </summary>
        Public Function get_ProYComprasC(ByVal isIdkatios As String, ByVal isCtivo As String, ByVal iResumen As Integer, ByVal iIdPrestamo As Double) As Fachada.SRVLorrinix7.ProyCompra Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYComprasC
            Return MyBase.Channel.get_ProYComprasC(isIdkatios, isCtivo, iResumen, iIdPrestamo)
        End Function
        
        ''' <summary>
        ''' Has the same Integer and Double parameters as get_ProYComprasC; an Integer loan id
        ''' widens to Double implicitly, so only String ids need an explicit conversion.
        ''' </summary>
        Public Function get_ProYComprasCAsync(ByVal isIdkatios As String, ByVal isCtivo As String, ByVal iResumen As Integer, ByVal iIdPrestamo As Double) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyCompra) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYComprasCAsync
            Return MyBase.Channel.get_ProYComprasCAsync(isIdkatios, isCtivo, iResumen, iIdPrestamo)
        End Function
        
        ''' <summary>
        ''' Two Strings go in and a ProyNovedadV2 object comes out, deserialized by the channel.
        ''' </summary>
        Public Function get_ProYNovedadC(ByVal isIdkatios As String, ByVal isCtivo As String) As Fachada.SRVLorrinix7.ProyNovedadV2 Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYNovedadC
            Return MyBase.Channel.get_ProYNovedadC(isIdkatios, isCtivo)
        End Function
        
        ''' <summary>
        ''' The Task completes with the ProyNovedadV2 reply; failures carried by the Task surface
        ''' only when it is awaited.
        ''' </summary>
        Public Function get_ProYNovedadCAsync(ByVal isIdkatios As String, ByVal isCtivo As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyNovedadV2) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYNovedadCAsync
            Return MyBase.Channel.get_ProYNovedadCAsync(isIdkatios, isCtivo)
        End Function
        
        ''' <summary>
        ''' Same parameter shape as get_ProYComprasC, with an Integer iResumen and a Double
        ''' iIdPrestamo, but it returns ProyVentas like get_ProYVentas.
        ''' </summary>
        Public Function get_ProYVentasC(ByVal isIdkatios As String, ByVal isCtivo As String, ByVal iResumen As Integer, ByVal iIdPrestamo As Double) As Fachada.SRVLorrinix7.ProyVentas Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYVentasC
            Return MyBase.Channel.get_ProYVentasC(isIdkatios, isCtivo, iResumen, iIdPrestamo)
        End Function
        
        ''' <summary>
        ''' The parameter list matches get_ProYComprasCAsync, so a call written against one name
        ''' type-checks against the other; only the result type differs.
        ''' </summary>
        Public Function get_ProYVentasCAsync(ByVal isIdkatios As String, ByVal isCtivo As String, ByVal iResumen As Integer, ByVal iIdPrestamo As Double) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyVentas) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYVentasCAsync
            Return MyBase.Channel.get_ProYVentasCAsync(isIdkatios, isCtivo, iResumen, iIdPrestamo)
        End Function
        
        ''' <summary>
        ''' Same inputs as the typed lookups, but the answer is a raw XElement left for the caller
        ''' to read.
        ''' </summary>
        Public Function get_ProYComprasXML(ByVal isIdkatios As String, ByVal isCtivo As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYComprasXML
            Return MyBase.Channel.get_ProYComprasXML(isIdkatios, isCtivo)
        End Function
        
        ''' <summary>
        ''' Forwards the same two Strings as get_ProYComprasXML, and the XElement arrives through
        ''' the Task.
        ''' </summary>
        Public Function get_ProYComprasXMLAsync(ByVal isIdkatios As String, ByVal isCtivo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYComprasXMLAsync
            Return MyBase.Channel.get_ProYComprasXMLAsync(isIdkatios, isCtivo)
        End Function
        
        ''' <summary>
        ''' XML counterpart of get_ProYVentas: the same two Strings go out, and the reply is
        ''' returned as an XElement.
        ''' </summary>
        Public Function get_ProYVentasXML(ByVal isIdkatios As String, ByVal isCtivo As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYVentasXML
            Return MyBase.Channel.get_ProYVentasXML(isIdkatios, isCtivo)
        End Function
        
        ''' <summary>
        ''' Forwards the same two Strings as get_ProYVentasXML without awaiting, so the caller
        ''' chooses when to block.
        ''' </summary>
        Public Function get_ProYVentasXMLAsync(ByVal isIdkatios As String, ByVal isCtivo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ProYVentasXMLAsync
            Return MyBase.Channel.get_ProYVentasXMLAsync(isIdkatios, isCtivo)
        End Function
        
        ''' <summary>
        ''' iTipo is an Integer here, so a literal such as 1 passes directly; Tdoc and ndoc are
        ''' adjacent Strings, and a swapped pair compiles.
        ''' </summary>
        Public Function get_tableroProcesos(ByVal isIdLorrinix As String, ByVal iTipo As Integer, ByVal sProcesos As String, ByVal sTablero As String, ByVal Tdoc As String, ByVal ndoc As String, ByVal sBusqueda As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_tableroProcesos
            Return MyBase.Channel.get_tableroProcesos(isIdLorrinix, iTipo, sProcesos, sTablero, Tdoc, ndoc, sBusqueda)
        End Function
        
        ''' <summary>
        ''' The seven arguments keep the order of the blocking call, with the Integer iTipo second.
        ''' </summary>
        Public Function get_tableroProcesosAsync(ByVal isIdLorrinix As String, ByVal iTipo As Integer, ByVal sProcesos As String, ByVal sTablero As String, ByVal Tdoc As String, ByVal ndoc As String, ByVal sBusqueda As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_tableroProcesosAsync
            Return MyBase.Channel.get_tableroProcesosAsync(isIdLorrinix, iTipo, sProcesos, sTablero, Tdoc, ndoc, sBusqueda)
        End Function
        
        ''' <summary>
        ''' The identifier comes first under the name sIdLorrinix. xmlTrx is a String, not an
        ''' XElement, so a caller holding an XElement must turn it into text first, for example with
        ''' ToString().
        ''' </summary>
        Public Function procesarCompraFondeador(ByVal sIdLorrinix As String, ByVal xmlTrx As String, ByVal idPrestamo As String, ByVal isParametros As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.procesarCompraFondeador
            Return MyBase.Channel.procesarCompraFondeador(sIdLorrinix, xmlTrx, idPrestamo, isParametros)
        End Function
        
        ''' <summary>
        ''' xmlTrx and isParametros remain plain Strings, handed to the channel unchanged.
        ''' </summary>
        Public Function procesarCompraFondeadorAsync(ByVal sIdLorrinix As String, ByVal xmlTrx As String, ByVal idPrestamo As String, ByVal isParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.procesarCompraFondeadorAsync
            Return MyBase.Channel.procesarCompraFondeadorAsync(sIdLorrinix, xmlTrx, idPrestamo, isParametros)
        End Function
        
        ''' <summary>
        ''' The project comes first and the identifier second, unlike members whose first parameter
        ''' is the identifier.
        ''' </summary>
        Public Function procesarProyecto(ByVal isProyecto As String, ByVal sIdLorrinix As String, ByVal isIdProceso As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.procesarProyecto
            Return MyBase.Channel.procesarProyecto(isProyecto, sIdLorrinix, isIdProceso)
        End Function
        
        ''' <summary>
        ''' Keeps the project-first order of procesarProyecto, so both forms take the same argument
        ''' list.
        ''' </summary>
        Public Function procesarProyectoAsync(ByVal isProyecto As String, ByVal sIdLorrinix As String, ByVal isIdProceso As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.procesarProyectoAsync
            Return MyBase.Channel.procesarProyectoAsync(isProyecto, sIdLorrinix, isIdProceso)
        End Function
        
        ''' <summary>
        ''' sXMLDefiniciones is a String, so XML built as an XElement must be converted to text
        ''' before the call; the identifier is the third of five arguments.
        ''' </summary>
        Public Function ModificarProyecto(ByVal isProyecto As String, ByVal sXMLDefiniciones As String, ByVal sIdLorrinix As String, ByVal isIdProceso As String, ByVal sTipo As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.ModificarProyecto
            Return MyBase.Channel.ModificarProyecto(isProyecto, sXMLDefiniciones, sIdLorrinix, isIdProceso, sTipo)
        End Function
        
        ''' <summary>
        ''' Argument positions match ModificarProyecto exactly, with sTipo last.
        ''' </summary>
        Public Function ModificarProyectoAsync(ByVal isProyecto As String, ByVal sXMLDefiniciones As String, ByVal sIdLorrinix As String, ByVal isIdProceso As String, ByVal sTipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.ModificarProyectoAsync
            Return MyBase.Channel.ModificarProyectoAsync(isProyecto, sXMLDefiniciones, sIdLorrinix, isIdProceso, sTipo)
        End Function
        
        ''' <summary>
        ''' Six Strings are followed by a Decimal tasa. Under Option Strict On a Double rate such as
        ''' 1.5 needs CDec, while an Integer such as 2 widens to Decimal without a cast.
        ''' </summary>
        Public Function registrarDetalleProyecto(ByVal isProyecto As String, ByVal isIdPrestamo As String, ByVal isIdProceso As String, ByVal isCuentaDestino As String, ByVal isIdLorrinix As String, ByVal sParametros As String, ByVal tasa As Decimal) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.registrarDetalleProyecto
            ' The wrap before tasa is only a line continuation; tasa stays the seventh argument.
            Return MyBase.Channel.registrarDetalleProyecto(isProyecto, isIdPrestamo, isIdProceso, isCuentaDestino, isIdLorrinix, sParametros, _
                    tasa)
        End Function
        
        ''' <summary>
        ''' The identifier is in fifth place, as in the blocking form, after project, loan, process
        ''' and destination account.
        ''' </summary>
        Public Function registrarDetalleProyectoAsync(ByVal isProyecto As String, ByVal isIdPrestamo As String, ByVal isIdProceso As String, ByVal isCuentaDestino As String, ByVal isIdLorrinix As String, ByVal sParametros As String, ByVal tasa As Decimal) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.registrarDetalleProyectoAsync
            ' Forwarded by position, so the same order rule applies to the Task-returning call.
            Return MyBase.Channel.registrarDetalleProyectoAsync(isProyecto, isIdPrestamo, isIdProceso, isCuentaDestino, isIdLorrinix, sParametros, _
                    tasa)
        End Function
        
        ''' <summary>
        ''' Takes the same first three Strings as registrarDetalleProyecto, then the identifier,
        ''' with no account, parameters or rate.
        ''' </summary>
        Public Function modificarDetalleProyectoNovedad(ByVal isProyecto As String, ByVal isIdPrestamo As String, ByVal isIdProceso As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.modificarDetalleProyectoNovedad
            Return MyBase.Channel.modificarDetalleProyectoNovedad(isProyecto, isIdPrestamo, isIdProceso, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Same four Strings in the same order as modificarDetalleProyectoNovedad; the XElement
        ''' reply comes through the Task.
        ''' </summary>
        Public Function modificarDetalleProyectoNovedadAsync(ByVal isProyecto As String, ByVal isIdPrestamo As String, ByVal isIdProceso As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.modificarDetalleProyectoNovedadAsync
            Return MyBase.Channel.modificarDetalleProyectoNovedadAsync(isProyecto, isIdPrestamo, isIdProceso, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' In this member isIdLorrinix is the first argument. registrarDetalleProyecto and
        ''' modificarDetalleProyectoNovedad place it after the project, loan and process, so
        ''' argument order is not uniform across related members.
        ''' </summary>
        Public Function eliminarDetalleProyecto(ByVal isIdLorrinix As String, ByVal isProyecto As String, ByVal isIdPrestamo As String, ByVal isIdProceso As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.eliminarDetalleProyecto
            ' Forwards the identifier first; an argument list copied from
            ' modificarDetalleProyectoNovedad would shift every value by one position and still
            ' compile.
            Return MyBase.Channel.eliminarDetalleProyecto(isIdLorrinix, isProyecto, isIdPrestamo, isIdProceso)
        End Function
        
        ''' <summary>
        ''' Keeps the identifier-first order of eliminarDetalleProyecto.
        ''' </summary>
        Public Function eliminarDetalleProyectoAsync(ByVal isIdLorrinix As String, ByVal isProyecto As String, ByVal isIdPrestamo As String, ByVal isIdProceso As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.eliminarDetalleProyectoAsync
            Return MyBase.Channel.eliminarDetalleProyectoAsync(isIdLorrinix, isProyecto, isIdPrestamo, isIdProceso)
        End Function
        
        ''' <summary>
        ''' Group first, identifier second; the reply is an array of Asociados rather than XML, so
        ''' callers index or loop over it directly.
        ''' </summary>
        Public Function get_AsociadosxGrupo(ByVal sGrupo As String, ByVal isIdLorrinix As String) As Fachada.SRVLorrinix7.Asociados() Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_AsociadosxGrupo
            Return MyBase.Channel.get_AsociadosxGrupo(sGrupo, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' The Task yields the Asociados array once awaited.
        ''' </summary>
        Public Function get_AsociadosxGrupoAsync(ByVal sGrupo As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.Asociados()) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_AsociadosxGrupoAsync
            Return MyBase.Channel.get_AsociadosxGrupoAsync(sGrupo, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Takes the same group-then-identifier inputs as get_AsociadosxGrupo and returns a
        ''' PlantillaxAsociado array.
        ''' </summary>
        Public Function get_PlantillasXAsociado(ByVal sGrupo As String, ByVal isIdLorrinix As String) As Fachada.SRVLorrinix7.PlantillaxAsociado() Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_PlantillasXAsociado
            Return MyBase.Channel.get_PlantillasXAsociado(sGrupo, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Forwards sGrupo and isIdLorrinix in the same order as get_PlantillasXAsociado.
        ''' </summary>
        Public Function get_PlantillasXAsociadoAsync(ByVal sGrupo As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.PlantillaxAsociado()) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_PlantillasXAsociadoAsync
            Return MyBase.Channel.get_PlantillasXAsociadoAsync(sGrupo, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' The Asociados object comes first, then isNoDoc before isTDoc. That is the reverse of
        ''' obtenerOficinasAsociadas, which takes isTDoc before isNDoc, and because both are Strings
        ''' a swap compiles.
        ''' </summary>
        Public Function ActualizarAsociado(ByVal asociados As Fachada.SRVLorrinix7.Asociados, ByVal isNoDoc As String, ByVal isTDoc As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.ActualizarAsociado
            Return MyBase.Channel.ActualizarAsociado(asociados, isNoDoc, isTDoc, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' isNoDoc still precedes isTDoc, as in ActualizarAsociado.
        ''' </summary>
        Public Function ActualizarAsociadoAsync(ByVal asociados As Fachada.SRVLorrinix7.Asociados, ByVal isNoDoc As String, ByVal isTDoc As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.ActualizarAsociadoAsync
            Return MyBase.Channel.ActualizarAsociadoAsync(asociados, isNoDoc, isTDoc, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Sends an Asociados object with the identifier; unlike ActualizarAsociado, no document
        ''' number or type goes with it.
        ''' </summary>
        Public Function adicionarAsociado(ByVal asociados As Fachada.SRVLorrinix7.Asociados, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.adicionarAsociado
            Return MyBase.Channel.adicionarAsociado(asociados, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Forwards the same Asociados and identifier as adicionarAsociado, and the XElement reply
        ''' arrives through the Task.
        ''' </summary>
        Public Function adicionarAsociadoAsync(ByVal asociados As Fachada.SRVLorrinix7.Asociados, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.adicionarAsociadoAsync
            Return MyBase.Channel.adicionarAsociadoAsync(asociados, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' NombreP comes before isIdLorrinix, and the answer is a String rather than XML.
        ''' </summary>
        Public Function getAsociadoxFondo(ByVal NombreP As String, ByVal isIdLorrinix As String) As String Implements Fachada.SRVLorrinix7.ISRVLorrinix.getAsociadoxFondo
            ' Forwarded in declared order; the String reply is returned unparsed.
            Return MyBase.Channel.getAsociadoxFondo(NombreP, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' The Task yields that String once awaited.
        ''' </summary>
        Public Function getAsociadoxFondoAsync(ByVal NombreP As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getAsociadoxFondoAsync
            Return MyBase.Channel.getAsociadoxFondoAsync(NombreP, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' grupo comes before the identifier, the same order as in get_AsociadosxGrupo.
        ''' </summary>
        Public Function get_Parametros(ByVal grupo As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_Parametros
            Return MyBase.Channel.get_Parametros(grupo, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Forwards grupo and isIdLorrinix in that order and returns the channel's Task.
        ''' </summary>
        Public Function get_ParametrosAsync(ByVal grupo As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ParametrosAsync
            Return MyBase.Channel.get_ParametrosAsync(grupo, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Extends get_Parametros with a third String, isCodigoPag, placed after the identifier.
        ''' </summary>
        Public Function get_ParametrosNovedad(ByVal grupo As String, ByVal isIdLorrinix As String, ByVal isCodigoPag As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ParametrosNovedad
            Return MyBase.Channel.get_ParametrosNovedad(grupo, isIdLorrinix, isCodigoPag)
        End Function
        
        ''' <summary>
        ''' Keeps the three-String order of get_ParametrosNovedad.
        ''' </summary>
        Public Function get_ParametrosNovedadAsync(ByVal grupo As String, ByVal isIdLorrinix As String, ByVal isCodigoPag As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ParametrosNovedadAsync
            Return MyBase.Channel.get_ParametrosNovedadAsync(grupo, isIdLorrinix, isCodigoPag)
        End Function
        
        ''' <summary>
        ''' Adds sPerfil between the identifier and tipo compared with empresa_ProcesosV2, so an old
        ''' two-argument call to the V2 member will not compile against this one.
        ''' </summary>
        Public Function empresa_ProcesosV3(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal tipo As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_ProcesosV3
            Return MyBase.Channel.empresa_ProcesosV3(isIdLorrinix, sPerfil, tipo)
        End Function
        
        ''' <summary>
        ''' Forwards identifier, sPerfil and tipo in that order.
        ''' </summary>
        Public Function empresa_ProcesosV3Async(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal tipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_ProcesosV3Async
            Return MyBase.Channel.empresa_ProcesosV3Async(isIdLorrinix, sPerfil, tipo)
        End Function
        
        ''' <summary>
        ''' Two Strings, the identifier and tipo, and the reply comes back as an XElement.
        ''' </summary>
        Public Function empresa_ProcesosV2(ByVal isIdLorrinix As String, ByVal tipo As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_ProcesosV2
            Return MyBase.Channel.empresa_ProcesosV2(isIdLorrinix, tipo)
        End Function
        
        ''' <summary>
        ''' Same two Strings as empresa_ProcesosV2; the caller awaits the Task for the reply.
        ''' </summary>
        Public Function empresa_ProcesosV2Async(ByVal isIdLorrinix As String, ByVal tipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_ProcesosV2Async
            Return MyBase.Channel.empresa_ProcesosV2Async(isIdLorrinix, tipo)
        End Function
        
        ''' <summary>
        ''' Returns an Integer rather than XML. NumeroProceso is an Integer and Reasignar a Boolean,
        ''' while the state values are Strings in the order Estado, SubEstado, EstadoAnt,
        ''' SubEstadoAnt, so mixing up the new and previous values compiles.
        ''' </summary>
        Public Function cambiarEstado(ByVal IdLorrinix As String, ByVal IdProceso As String, ByVal NumeroProceso As Integer, ByVal Estado As String, ByVal SubEstado As String, ByVal EstadoAnt As String, ByVal SubEstadoAnt As String, ByVal TDoc As String, ByVal NDoc As String, ByVal IdDiario As String, ByVal Reasignar As Boolean) As Integer Implements Fachada.SRVLorrinix7.ISRVLorrinix.cambiarEstado
            ' Eleven arguments are forwarded by position; the continuation falls between TDoc and
            ' NDoc without changing the order.
            Return MyBase.Channel.cambiarEstado(IdLorrinix, IdProceso, NumeroProceso, Estado, SubEstado, EstadoAnt, SubEstadoAnt, TDoc, _
                    NDoc, IdDiario, Reasignar)
        End Function
        
        ''' <summary>
        ''' Returns Task(Of Integer); the caller must await it to get the number the service sends
        ''' back.
        ''' </summary>
        Public Function cambiarEstadoAsync(ByVal IdLorrinix As String, ByVal IdProceso As String, ByVal NumeroProceso As Integer, ByVal Estado As String, ByVal SubEstado As String, ByVal EstadoAnt As String, ByVal SubEstadoAnt As String, ByVal TDoc As String, ByVal NDoc As String, ByVal IdDiario As String, ByVal Reasignar As Boolean) As System.Threading.Tasks.Task(Of Integer) Implements Fachada.SRVLorrinix7.ISRVLorrinix.cambiarEstadoAsync
            ' Forwards by position exactly as cambiarEstado does.
            Return MyBase.Channel.cambiarEstadoAsync(IdLorrinix, IdProceso, NumeroProceso, Estado, SubEstado, EstadoAnt, SubEstadoAnt, TDoc, _
                    NDoc, IdDiario, Reasignar)
        End Function
        
        ''' <summary>
        ''' The template code and the XML text come first and the identifier third. iTipoArchivo is
        ''' an Integer, and xml is a String, so an XElement must be turned into text first.
        ''' </summary>
        Public Function CargarPlantilla(ByVal codigo As String, ByVal xml As String, ByVal isIdLorrinix As String, ByVal iTipoArchivo As Integer) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.CargarPlantilla
            Return MyBase.Channel.CargarPlantilla(codigo, xml, isIdLorrinix, iTipoArchivo)
        End Function
        
        ''' <summary>
        ''' Keeps the argument order of CargarPlantilla, with the identifier third.
        ''' </summary>
        Public Function CargarPlantillaAsync(ByVal codigo As String, ByVal xml As String, ByVal isIdLorrinix As String, ByVal iTipoArchivo As Integer) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.CargarPlantillaAsync
            Return MyBase.Channel.CargarPlantillaAsync(codigo, xml, isIdLorrinix, iTipoArchivo)
        End Function
        
        ''' <summary>
        ''' Sends a ProcesosEA object with the identifier and gets back a String rather than XML.
        ''' </summary>
        Public Function InsertProceso(ByVal oProceso As Fachada.SRVLorrinix7.ProcesosEA, ByVal isIdLorrinix As String) As String Implements Fachada.SRVLorrinix7.ISRVLorrinix.InsertProceso
            Return MyBase.Channel.InsertProceso(oProceso, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' The Task yields that String reply.
        ''' </summary>
        Public Function InsertProcesoAsync(ByVal oProceso As Fachada.SRVLorrinix7.ProcesosEA, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVLorrinix7.ISRVLorrinix.InsertProcesoAsync
            Return MyBase.Channel.InsertProcesoAsync(oProceso, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' IdProceso comes before the identifier, and the String reply is passed back untouched.
        ''' </summary>
        Public Function validarProceso(ByVal IdProceso As String, ByVal isIdLorrinix As String) As String Implements Fachada.SRVLorrinix7.ISRVLorrinix.validarProceso
            Return MyBase.Channel.validarProceso(IdProceso, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Forwards IdProceso and isIdLorrinix in the same order as validarProceso.
        ''' </summary>
        Public Function validarProcesoAsync(ByVal IdProceso As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVLorrinix7.ISRVLorrinix.validarProcesoAsync
            Return MyBase.Channel.validarProcesoAsync(IdProceso, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Takes the same inputs in the same order as validarProceso, but the reply is an XElement.
        ''' </summary>
        Public Function getProcesoEA(ByVal IdProceso As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getProcesoEA
            Return MyBase.Channel.getProcesoEA(IdProceso, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Forwards the same two Strings as getProcesoEA, and the XElement arrives through the
        ''' Task.
        ''' </summary>
        Public Function getProcesoEAAsync(ByVal IdProceso As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getProcesoEAAsync
            Return MyBase.Channel.getProcesoEAAsync(IdProceso, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Identifier first, then contract number, then the document number before the document
        ''' type; the reply is a String.
        ''' </summary>
        Public Function getNominaProteccion(ByVal isIdLorrinix As String, ByVal PCNoContrato As String, ByVal PCNDocEmpresa As String, ByVal PCTDocEmpresa As String) As String Implements Fachada.SRVLorrinix7.ISRVLorrinix.getNominaProteccion
            Return MyBase.Channel.getNominaProteccion(isIdLorrinix, PCNoContrato, PCNDocEmpresa, PCTDocEmpresa)
        End Function
        
        ''' <summary>
        ''' Keeps the argument order of getNominaProteccion, including the number-before-type pair.
        ''' </summary>
        Public Function getNominaProteccionAsync(ByVal isIdLorrinix As String, ByVal PCNoContrato As String, ByVal PCNDocEmpresa As String, ByVal PCTDocEmpresa As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getNominaProteccionAsync
            Return MyBase.Channel.getNominaProteccionAsync(isIdLorrinix, PCNoContrato, PCNDocEmpresa, PCTDocEmpresa)
        End Function
        
        ''' <summary>
        ''' Takes only the identifier and returns the XElement reply.
        ''' </summary>
        Public Function getEmpresasLorrinix(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getEmpresasLorrinix
            Return MyBase.Channel.getEmpresasLorrinix(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Forwards only the identifier; the channel's open or faulted state decides whether the
        ''' call can start.
        ''' </summary>
        Public Function getEmpresasLorrinixAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getEmpresasLorrinixAsync
            Return MyBase.Channel.getEmpresasLorrinixAsync(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Unlike every other operation in this class, no company identifier is sent: only isBDName
        ''' goes out, and the reply is a String.
        ''' </summary>
        Public Function existeBD(ByVal isBDName As String) As String Implements Fachada.SRVLorrinix7.ISRVLorrinix.existeBD
            Return MyBase.Channel.existeBD(isBDName)
        End Function
        
        ''' <summary>
        ''' Sends only isBDName and yields the String reply through the Task.
        ''' </summary>
        Public Function existeBDAsync(ByVal isBDName As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVLorrinix7.ISRVLorrinix.existeBDAsync
            Return MyBase.Channel.existeBDAsync(isBDName)
        End Function
        
        ''' <summary>
        ''' Three Strings: identifier, database name and path; the XElement reply is returned as is.
        ''' </summary>
        Public Function migrarCrearYRestaurarBD(ByVal isIdLorrinix As String, ByVal isBaseDatos As String, ByVal isPathBD As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.migrarCrearYRestaurarBD
            Return MyBase.Channel.migrarCrearYRestaurarBD(isIdLorrinix, isBaseDatos, isPathBD)
        End Function
        
        ''' <summary>
        ''' Only returns the Task, so how long to wait for the answer is up to the caller.
        ''' </summary>
        Public Function migrarCrearYRestaurarBDAsync(ByVal isIdLorrinix As String, ByVal isBaseDatos As String, ByVal isPathBD As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.migrarCrearYRestaurarBDAsync
            Return MyBase.Channel.migrarCrearYRestaurarBDAsync(isIdLorrinix, isBaseDatos, isPathBD)
        End Function
        
        ''' <summary>
        ''' Identifier-only lookup that returns an XElement.
        ''' </summary>
        Public Function obtenerTiposPerfil(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerTiposPerfil
            Return MyBase.Channel.obtenerTiposPerfil(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Forwards the identifier alone and returns the channel's Task.
        ''' </summary>
        Public Function obtenerTiposPerfilAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerTiposPerfilAsync
            Return MyBase.Channel.obtenerTiposPerfilAsync(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' isTDoc comes before isNDoc here, the reverse of ActualizarAsociado.
        ''' </summary>
        Public Function obtenerOficinasAsociadas(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerOficinasAsociadas
            Return MyBase.Channel.obtenerOficinasAsociadas(isIdLorrinix, isTDoc, isNDoc)
        End Function
        
        ''' <summary>
        ''' Keeps isTDoc before isNDoc, as in obtenerOficinasAsociadas.
        ''' </summary>
        Public Function obtenerOficinasAsociadasAsync(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerOficinasAsociadasAsync
            Return MyBase.Channel.obtenerOficinasAsociadasAsync(isIdLorrinix, isTDoc, isNDoc)
        End Function
        
        ''' <summary>
        ''' Identifier, sPerfil and sIdProceso in that order, the same shape as
        ''' obtenerSECExportarPerfilConfPag, so calling the wrong one of the two compiles.
        ''' </summary>
        Public Function obtenerSECImportarPerfilConfPag(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal sIdProceso As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerSECImportarPerfilConfPag
            Return MyBase.Channel.obtenerSECImportarPerfilConfPag(isIdLorrinix, sPerfil, sIdProceso)
        End Function
        
        ''' <summary>
        ''' Forwards the three Strings in the same order as obtenerSECImportarPerfilConfPag.
        ''' </summary>
        Public Function obtenerSECImportarPerfilConfPagAsync(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal sIdProceso As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerSECImportarPerfilConfPagAsync
            Return MyBase.Channel.obtenerSECImportarPerfilConfPagAsync(isIdLorrinix, sPerfil, sIdProceso)
        End Function
        
        ''' <summary>
        ''' Four Strings in the order identifier, isIdProceso, isIdPagaduria, isTipo, and any two
        ''' can be swapped without a compile error.
        ''' </summary>
        Public Function obtenerSECPerfilConfPagPlantillas(ByVal isIdLorrinix As String, ByVal isIdProceso As String, ByVal isIdPagaduria As String, ByVal isTipo As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerSECPerfilConfPagPlantillas
            Return MyBase.Channel.obtenerSECPerfilConfPagPlantillas(isIdLorrinix, isIdProceso, isIdPagaduria, isTipo)
        End Function
        
        ''' <summary>
        ''' Keeps the four-String order of obtenerSECPerfilConfPagPlantillas.
        ''' </summary>
        Public Function obtenerSECPerfilConfPagPlantillasAsync(ByVal isIdLorrinix As String, ByVal isIdProceso As String, ByVal isIdPagaduria As String, ByVal isTipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerSECPerfilConfPagPlantillasAsync
            Return MyBase.Channel.obtenerSECPerfilConfPagPlantillasAsync(isIdLorrinix, isIdProceso, isIdPagaduria, isTipo)
        End Function
        
        ''' <summary>
        ''' Uses the same three-String order as the import member, and the result is the service's
        ''' XElement.
        ''' </summary>
        Public Function obtenerSECExportarPerfilConfPag(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal sIdProceso As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerSECExportarPerfilConfPag
            Return MyBase.Channel.obtenerSECExportarPerfilConfPag(isIdLorrinix, sPerfil, sIdProceso)
        End Function
        
        ''' <summary>
        ''' Forwards identifier, sPerfil and sIdProceso without awaiting.
        ''' </summary>
        Public Function obtenerSECExportarPerfilConfPagAsync(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal sIdProceso As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerSECExportarPerfilConfPagAsync
            Return MyBase.Channel.obtenerSECExportarPerfilConfPagAsync(isIdLorrinix, sPerfil, sIdProceso)
        End Function
        
        ''' <summary>
        ''' Identifier plus isTipoProceso; the reply is returned as an XElement.
        ''' </summary>
        Public Function obtenerProcesos(ByVal isIdLorrinix As String, ByVal isTipoProceso As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerProcesos
            Return MyBase.Channel.obtenerProcesos(isIdLorrinix, isTipoProceso)
        End Function
        
        ''' <summary>
        ''' Forwards the same two Strings as obtenerProcesos.
        ''' </summary>
        Public Function obtenerProcesosAsync(ByVal isIdLorrinix As String, ByVal isTipoProceso As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerProcesosAsync
            Return MyBase.Channel.obtenerProcesosAsync(isIdLorrinix, isTipoProceso)
        End Function
        
        ''' <summary>
        ''' Same three-String shape as empresa_ProcesosV3: identifier, perfil, tipo.
        ''' </summary>
        Public Function obtenerSECProcesosPerfil(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal sTipo As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerSECProcesosPerfil
            Return MyBase.Channel.obtenerSECProcesosPerfil(isIdLorrinix, sPerfil, sTipo)
        End Function
        
        ''' <summary>
        ''' Keeps the order of obtenerSECProcesosPerfil.
        ''' </summary>
        Public Function obtenerSECProcesosPerfilAsync(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal sTipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerSECProcesosPerfilAsync
            Return MyBase.Channel.obtenerSECProcesosPerfilAsync(isIdLorrinix, sPerfil, sTipo)
        End Function
        
        ''' <summary>
        ''' Sends only the identifier and sPerfil.
        ''' </summary>
        Public Function obtenerSECProcesosExpPerfil(ByVal isIdLorrinix As String, ByVal sPerfil As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerSECProcesosExpPerfil
            Return MyBase.Channel.obtenerSECProcesosExpPerfil(isIdLorrinix, sPerfil)
        End Function
        
        ''' <summary>
        ''' Forwards the same pair as obtenerSECProcesosExpPerfil and returns the Task.
        ''' </summary>
        Public Function obtenerSECProcesosExpPerfilAsync(ByVal isIdLorrinix As String, ByVal sPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerSECProcesosExpPerfilAsync
            Return MyBase.Channel.obtenerSECProcesosExpPerfilAsync(isIdLorrinix, sPerfil)
        End Function
        
        ''' <summary>
        ''' Identifier and sPerfil, then sEntidad before sTipoEntidad; the last two are Strings, so
        ''' reversing them compiles.
        ''' </summary>
        Public Function obtenerSECDocPerfilCarp(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal sEntidad As String, ByVal sTipoEntidad As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerSECDocPerfilCarp
            Return MyBase.Channel.obtenerSECDocPerfilCarp(isIdLorrinix, sPerfil, sEntidad, sTipoEntidad)
        End Function
        
        ''' <summary>
        ''' Keeps sEntidad before sTipoEntidad.
        ''' </summary>
        Public Function obtenerSECDocPerfilCarpAsync(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal sEntidad As String, ByVal sTipoEntidad As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerSECDocPerfilCarpAsync
            Return MyBase.Channel.obtenerSECDocPerfilCarpAsync(isIdLorrinix, sPerfil, sEntidad, sTipoEntidad)
        End Function
        
        ''' <summary>
        ''' Identifier and sPerfil, the same inputs as obtenerSECProcesosExpPerfil, so the two calls
        ''' differ only by name.
        ''' </summary>
        Public Function obtenerSECDocPerfilConf(ByVal isIdLorrinix As String, ByVal sPerfil As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerSECDocPerfilConf
            Return MyBase.Channel.obtenerSECDocPerfilConf(isIdLorrinix, sPerfil)
        End Function
        
        ''' <summary>
        ''' Forwards the identifier and sPerfil in that order.
        ''' </summary>
        Public Function obtenerSECDocPerfilConfAsync(ByVal isIdLorrinix As String, ByVal sPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerSECDocPerfilConfAsync
            Return MyBase.Channel.obtenerSECDocPerfilConfAsync(isIdLorrinix, sPerfil)
        End Function
        
        ''' <summary>
        ''' sIdAplicacion sits between the identifier and sPerfil, unlike the other SEC members,
        ''' where sPerfil directly follows the identifier.
        ''' </summary>
        Public Function obtenerSECOpcionesConf(ByVal isIdLorrinix As String, ByVal sIdAplicacion As String, ByVal sPerfil As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.obtenerSECOpcionesConf
            Return MyBase.Channel.obtenerSECOpcionesConf(isIdLorrinix, sIdAplicacion, sPerfil)
        End Function
    End Class
End Namespace
