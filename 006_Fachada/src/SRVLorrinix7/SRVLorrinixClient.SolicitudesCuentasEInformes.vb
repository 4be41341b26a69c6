' Wraps each ISRVLorrinix operation as a pair of members on a WCF ClientBase client: a blocking
' one that returns the reply, and an Async one that returns a Task of the same type. Both forms
' pass their arguments to the single channel held by the base class and return whatever it gives
' back. That is mostly an XElement, and in a few cases a String, a Boolean or an array of
' Festivos. The class keeps no state of its own beyond that inherited channel, and it checks,
' converts and retries nothing, so validation belongs to the caller and the service. Most
' operations take an IdLorrinix value first, but several put it second, third or last, so the
' order in each signature matters more than the names.
Imports System.ServiceModel
Imports System.ServiceModel.Channels


Namespace SRVLorrinix7
    
    Partial Public Class SRVLorrinixClient
        Inherits System.ServiceModel.ClientBase(Of Global.Fachada.SRVLorrinix7.ISRVLorrinix)
        Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix
        
        ''' <summary>
        ''' Every member of this partial client forwards its arguments unchanged to MyBase.Channel.
        ''' ClientBase creates and opens that channel on first use and reuses it for every later
        ''' call, blocking and task-based alike. If a call leaves the channel Faulted, every later
        ''' call on the same instance throws. The instance must then be aborted and replaced;
        ''' calling again does not help. Arguments are positional, so swapping two String parameters
        ''' still compiles but sends each value under the other's name. This call alone has fifteen
        ''' of them, thirteen of them Strings. Keep every list in the exact order ISRVLorrinix
        ''' declares.
        ''' </summary>
        Public Function empresa_ListaTrxsV3(ByVal isIdLorrinix As String, ByVal F1 As Date, ByVal F2 As Date, ByVal TP As String, ByVal isEstado As String, ByVal isCliente As String, ByVal isCuenta As String, ByVal isFlagFechaDia As String, ByVal isConsecutivos As String, ByVal isSolicitud As String, ByVal isCausal As String, ByVal isUsuarioActivo As String, ByVal isTercero As String, ByVal isComercial As String, ByVal isOficina As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_ListaTrxsV3
            ' F1 and F2 are the only Date values and sit side by side, so exchanging them also
            ' compiles. Nothing here checks that F1 comes before F2, so a reversed range reaches
            ' the service unchanged.
            Return MyBase.Channel.empresa_ListaTrxsV3(isIdLorrinix, F1, F2, TP, isEstado, isCliente, isCuenta, isFlagFechaDia, isConsecutivos, isSolicitud, isCausal, isUsuarioActivo, isTercero, isComercial, isOficina)
        End Function
        
        ''' <summary>
        ''' The task-based twin takes the same fifteen arguments in the same order. It is not
        ''' declared Async and hands back the channel's task directly. An exception thrown while
        ''' getting the channel or starting the request therefore leaves this method at once instead
        ''' of being stored in the returned task.
        ''' </summary>
        Public Function empresa_ListaTrxsV3Async(ByVal isIdLorrinix As String, ByVal F1 As Date, ByVal F2 As Date, ByVal TP As String, ByVal isEstado As String, ByVal isCliente As String, ByVal isCuenta As String, ByVal isFlagFechaDia As String, ByVal isConsecutivos As String, ByVal isSolicitud As String, ByVal isCausal As String, ByVal isUsuarioActivo As String, ByVal isTercero As String, ByVal isComercial As String, ByVal isOficina As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_ListaTrxsV3Async
            ' The task is returned without being awaited, so no continuation runs inside this
            ' class, and the caller's own await decides where execution resumes.
            Return MyBase.Channel.empresa_ListaTrxsV3Async(isIdLorrinix, F1, F2, TP, isEstado, isCliente, isCuenta, isFlagFechaDia, isConsecutivos, isSolicitud, isCausal, isUsuarioActivo, isTercero, isComercial, isOficina)
        End Function
        
        ''' <summary>
        ''' Takes three Strings in the order isIdLorrinix, sDiario, sRuta. Any two of them can be
        ''' exchanged without a compile error, and the reply is the XElement the channel produced.
        ''' </summary>
        Public Function getRutaXMLDiario(ByVal isIdLorrinix As String, ByVal sDiario As String, ByVal sRuta As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getRutaXMLDiario
            Return MyBase.Channel.getRutaXMLDiario(isIdLorrinix, sDiario, sRuta)
        End Function
        
        ''' <summary>
        ''' Same three-String order as the blocking form, so a caller moving between the two forms
        ''' keeps the argument list and only adds an await.
        ''' </summary>
        Public Function getRutaXMLDiarioAsync(ByVal isIdLorrinix As String, ByVal sDiario As String, ByVal sRuta As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getRutaXMLDiarioAsync
            Return MyBase.Channel.getRutaXMLDiarioAsync(isIdLorrinix, sDiario, sRuta)
        End Function
        
        ''' <summary>
        ''' iIndice is the only Integer here, placed between two Strings. Under Option Strict On a
        ''' String in its slot fails to compile, but the two Strings around it can still be swapped.
        ''' Zero or negative indexes are forwarded as they are.
        ''' </summary>
        Public Function empresa_ListaTrxsSolicitud(ByVal isIdLorrinix As String, ByVal iIndice As Integer, ByVal isIdSolicitud As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_ListaTrxsSolicitud
            Return MyBase.Channel.empresa_ListaTrxsSolicitud(isIdLorrinix, iIndice, isIdSolicitud)
        End Function
        
        ''' <summary>
        ''' Same order as the blocking form: String, Integer, String, with no range check on iIndice
        ''' before the task is started.
        ''' </summary>
        Public Function empresa_ListaTrxsSolicitudAsync(ByVal isIdLorrinix As String, ByVal iIndice As Integer, ByVal isIdSolicitud As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_ListaTrxsSolicitudAsync
            Return MyBase.Channel.empresa_ListaTrxsSolicitudAsync(isIdLorrinix, iIndice, isIdSolicitud)
        End Function
        
        ''' <summary>
        ''' isPerfil goes second, after isIdLorrinix; getProductosxFondoDocumentos takes the same
        ''' two Strings in the same order and also returns an XElement.
        ''' </summary>
        Public Function Empresa_getPerfil(ByVal isIdLorrinix As String, ByVal isPerfil As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.Empresa_getPerfil
            Return MyBase.Channel.Empresa_getPerfil(isIdLorrinix, isPerfil)
        End Function
        
        ''' <summary>
        ''' Forwards the same two Strings as the blocking form and returns the channel's pending
        ''' task without waiting on it.
        ''' </summary>
        Public Function Empresa_getPerfilAsync(ByVal isIdLorrinix As String, ByVal isPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.Empresa_getPerfilAsync
            Return MyBase.Channel.Empresa_getPerfilAsync(isIdLorrinix, isPerfil)
        End Function
        
        ''' <summary>
        ''' Takes only isIdLorrinix, as do several other members here, so with a single argument the
        ''' operation chosen alone decides what comes back.
        ''' </summary>
        Public Function empresa_ProductosxFondo(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_ProductosxFondo
            Return MyBase.Channel.empresa_ProductosxFondo(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' With one String argument there is no order to get wrong; the only choice the caller
        ''' makes is the operation.
        ''' </summary>
        Public Function empresa_ProductosxFondoAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_ProductosxFondoAsync
            Return MyBase.Channel.empresa_ProductosxFondoAsync(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Two Strings, isIdLorrinix then isIdUsuario; exchanging them compiles, so the order has
        ''' to follow this signature.
        ''' </summary>
        Public Function empresa_Solicitudes(ByVal isIdLorrinix As String, ByVal isIdUsuario As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_Solicitudes
            Return MyBase.Channel.empresa_Solicitudes(isIdLorrinix, isIdUsuario)
        End Function
        
        ''' <summary>
        ''' Same two-String order as the blocking call, and the same result type wrapped in a Task.
        ''' </summary>
        Public Function empresa_SolicitudesAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_SolicitudesAsync
            Return MyBase.Channel.empresa_SolicitudesAsync(isIdLorrinix, isIdUsuario)
        End Function
        
        ''' <summary>
        ''' iiTipo is an Integer passed through untouched. The client neither limits it to a set of
        ''' values nor rejects zero or negatives, so an unexpected value is left for the service to
        ''' handle.
        ''' </summary>
        Public Function empresa_SolicitudesxFondo(ByVal isIdLorrinix As String, ByVal iiTipo As Integer) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_SolicitudesxFondo
            Return MyBase.Channel.empresa_SolicitudesxFondo(isIdLorrinix, iiTipo)
        End Function
        
        ''' <summary>
        ''' The Integer iiTipo again goes second and unchecked; only the return type differs from
        ''' the blocking member.
        ''' </summary>
        Public Function empresa_SolicitudesxFondoAsync(ByVal isIdLorrinix As String, ByVal iiTipo As Integer) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_SolicitudesxFondoAsync
            Return MyBase.Channel.empresa_SolicitudesxFondoAsync(isIdLorrinix, iiTipo)
        End Function
        
        ''' <summary>
        ''' All seven parameters are Strings, with TDocFuncionario just before NDocFuncionario and
        ''' sBusqueda last. Only the order written here keeps each value under its own name.
        ''' </summary>
        Public Function empresa_SolicitudesSinAsignar(ByVal isIdLorrinix As String, ByVal isEstadoP As String, ByVal isSubEstado As String, ByVal TDocFuncionario As String, ByVal NDocFuncionario As String, ByVal sIdProceso As String, ByVal sBusqueda As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_SolicitudesSinAsignar
            Return MyBase.Channel.empresa_SolicitudesSinAsignar(isIdLorrinix, isEstadoP, isSubEstado, TDocFuncionario, NDocFuncionario, sIdProceso, sBusqueda)
        End Function
        
        ''' <summary>
        ''' Same seven Strings in the same order; any mix-up made with the blocking form is repeated
        ''' here because the lists match exactly.
        ''' </summary>
        Public Function empresa_SolicitudesSinAsignarAsync(ByVal isIdLorrinix As String, ByVal isEstadoP As String, ByVal isSubEstado As String, ByVal TDocFuncionario As String, ByVal NDocFuncionario As String, ByVal sIdProceso As String, ByVal sBusqueda As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_SolicitudesSinAsignarAsync
            Return MyBase.Channel.empresa_SolicitudesSinAsignarAsync(isIdLorrinix, isEstadoP, isSubEstado, TDocFuncionario, NDocFuncionario, sIdProceso, sBusqueda)
        End Function
        
        ''' <summary>
        ''' isIdLorrinix is the third argument here, after isTipo and tipoCapt, not the first as in
        ''' most calls. All three are Strings, so a call written in the usual order compiles and
        ''' sends the wrong values.
        ''' </summary>
        Public Function empresa_MantCaptDinam(ByVal isTipo As String, ByVal tipoCapt As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_MantCaptDinam
            Return MyBase.Channel.empresa_MantCaptDinam(isTipo, tipoCapt, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' The Async form keeps isIdLorrinix third, like its blocking twin, so argument lists can
        ''' be copied between the two without reordering.
        ''' </summary>
        Public Function empresa_MantCaptDinamAsync(ByVal isTipo As String, ByVal tipoCapt As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_MantCaptDinamAsync
            ' Arguments reach the channel as isTipo, tipoCapt, isIdLorrinix, exactly the sequence
            ' the signature declares.
            Return MyBase.Channel.empresa_MantCaptDinamAsync(isTipo, tipoCapt, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' isIdLorrinix is the second argument here, after isTipo. Both are Strings, so reversing
        ''' them compiles.
        ''' </summary>
        Public Function empresa_DinamicasXContrato(ByVal isTipo As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_DinamicasXContrato
            Return MyBase.Channel.empresa_DinamicasXContrato(isTipo, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Same two-String order as the blocking form, with isTipo first.
        ''' </summary>
        Public Function empresa_DinamicasXContratoAsync(ByVal isTipo As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_DinamicasXContratoAsync
            Return MyBase.Channel.empresa_DinamicasXContratoAsync(isTipo, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' isSolicitud is a String here. empresa_ListaTrxsSolicitud names its comparable value
        ''' isIdSolicitud and places it third, after an Integer, so the two lists are not
        ''' interchangeable.
        ''' </summary>
        Public Function empresa_SolicitudID(ByVal isIdLorrinix As String, ByVal isSolicitud As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_SolicitudID
            Return MyBase.Channel.empresa_SolicitudID(isIdLorrinix, isSolicitud)
        End Function
        
        ''' <summary>
        ''' Same two Strings as the blocking form; the reply arrives as a Task of XElement.
        ''' </summary>
        Public Function empresa_SolicitudIDAsync(ByVal isIdLorrinix As String, ByVal isSolicitud As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_SolicitudIDAsync
            Return MyBase.Channel.empresa_SolicitudIDAsync(isIdLorrinix, isSolicitud)
        End Function
        
        ''' <summary>
        ''' Takes only isIdLorrinix and returns the channel's XElement unchanged.
        ''' </summary>
        Public Function empresa_Transacciones(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_Transacciones
            Return MyBase.Channel.empresa_Transacciones(isIdLorrinix)
        End Function
        
        Public Function empresa_TransaccionesAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_TransaccionesAsync
            Return MyBase.Channel.empresa_TransaccionesAsync(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Single-String operation like empresa_Transacciones; both take the same argument, so only
        ''' the operation name tells them apart at the call site.
        ''' </summary>
        Public Function empresa_TransaccionesxFondo(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_TransaccionesxFondo
            Return MyBase.Channel.empresa_TransaccionesxFondo(isIdLorrinix)
        End Function
        
        Public Function empresa_TransaccionesxFondoAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_TransaccionesxFondoAsync
            Return MyBase.Channel.empresa_TransaccionesxFondoAsync(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' isParametros is forwarded as one opaque String. Any structure inside it is built by the
        ''' caller and read by the service; this client never looks at it.
        ''' </summary>
        Public Function empresa_DetalleCuenta(ByVal isIdLorrinix As String, ByVal isIdCuenta As String, ByVal isParametros As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_DetalleCuenta
            Return MyBase.Channel.empresa_DetalleCuenta(isIdLorrinix, isIdCuenta, isParametros)
        End Function
        
        ''' <summary>
        ''' Same three Strings in the same order; isParametros is again passed on untouched.
        ''' </summary>
        Public Function empresa_DetalleCuentaAsync(ByVal isIdLorrinix As String, ByVal isIdCuenta As String, ByVal isParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_DetalleCuentaAsync
            Return MyBase.Channel.empresa_DetalleCuentaAsync(isIdLorrinix, isIdCuenta, isParametros)
        End Function
        
        ''' <summary>
        ''' isIdLorrinix is the fifth and last of five Strings here. isNAtributo and isVAtributo sit
        ''' next to each other, so exchanging them compiles and sends each value under the other's
        ''' name.
        ''' </summary>
        Public Function agregarValorCapturaDinamica(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNAtributo As String, ByVal isVAtributo As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.agregarValorCapturaDinamica
            Return MyBase.Channel.agregarValorCapturaDinamica(isTDoc, isNDoc, isNAtributo, isVAtributo, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Keeps isIdLorrinix last, matching the blocking form rather than the more common first
        ''' position.
        ''' </summary>
        Public Function agregarValorCapturaDinamicaAsync(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNAtributo As String, ByVal isVAtributo As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.agregarValorCapturaDinamicaAsync
            Return MyBase.Channel.agregarValorCapturaDinamicaAsync(isTDoc, isNDoc, isNAtributo, isVAtributo, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Returns a Boolean rather than an XElement. The value is whatever the service sends back,
        ''' and a failed call throws an exception instead of returning False.
        ''' </summary>
        Public Function usuario_Solicitud(ByVal isIdLorrinix As String, ByVal isIdUser As String) As Boolean Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.usuario_Solicitud
            Return MyBase.Channel.usuario_Solicitud(isIdLorrinix, isIdUser)
        End Function
        
        ''' <summary>
        ''' The Task(Of Boolean) completes with the service's answer. A fault surfaces when the task
        ''' is awaited, not as a False result.
        ''' </summary>
        Public Function usuario_SolicitudAsync(ByVal isIdLorrinix As String, ByVal isIdUser As String) As System.Threading.Tasks.Task(Of Boolean) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.usuario_SolicitudAsync
            Return MyBase.Channel.usuario_SolicitudAsync(isIdLorrinix, isIdUser)
        End Function
        
        ''' <summary>
        ''' Single-String call returning the service's XElement.
        ''' </summary>
        Public Function usuario_Grupos(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.usuario_Grupos
            Return MyBase.Channel.usuario_Grupos(isIdLorrinix)
        End Function
        
        Public Function usuario_GruposAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.usuario_GruposAsync
            Return MyBase.Channel.usuario_GruposAsync(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' This is the only member here that returns an array, of Festivos, instead of an XElement,
        ''' a String or a Boolean.
        ''' </summary>
        Public Function get_Festivos(ByVal isIdLorrinix As String) As Festivos() Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_Festivos
            Return MyBase.Channel.get_Festivos(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' The task's result is the same Festivos array type the blocking form returns.
        ''' </summary>
        Public Function get_FestivosAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of Festivos()) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_FestivosAsync
            Return MyBase.Channel.get_FestivosAsync(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Takes four Strings: IdLorrinix, sNovedad, sProducto, sID. informes_ResumenCarteraEdades
        ''' instead takes IdLorrinix and an Integer, and the two are separate operations, not
        ''' overloads of one name.
        ''' </summary>
        Public Function informes_ResumenCarteraEdadesD(ByVal IdLorrinix As String, ByVal sNovedad As String, ByVal sProducto As String, ByVal sID As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.informes_ResumenCarteraEdadesD
            Return MyBase.Channel.informes_ResumenCarteraEdadesD(IdLorrinix, sNovedad, sProducto, sID)
        End Function
        
        ''' <summary>
        ''' Same four Strings; sNovedad, sProducto and sID are adjacent Strings, so any reordering
        ''' among them compiles.
        ''' </summary>
        Public Function informes_ResumenCarteraEdadesDAsync(ByVal IdLorrinix As String, ByVal sNovedad As String, ByVal sProducto As String, ByVal sID As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.informes_ResumenCarteraEdadesDAsync
            Return MyBase.Channel.informes_ResumenCarteraEdadesDAsync(IdLorrinix, sNovedad, sProducto, sID)
        End Function
        
        ''' <summary>
        ''' Takes only IdLorrinix and returns the service's XElement as received.
        ''' </summary>
        Public Function detalleC_cargarTRX(ByVal IdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.detalleC_cargarTRX
            Return MyBase.Channel.detalleC_cargarTRX(IdLorrinix)
        End Function
        
        Public Function detalleC_cargarTRXAsync(ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.detalleC_cargarTRXAsync
            Return MyBase.Channel.detalleC_cargarTRXAsync(IdLorrinix)
        End Function
        
        ''' <summary>
        ''' sAsociada goes second, after isIdLorrinix; both are Strings.
        ''' </summary>
        Public Function empresa_AsociadaConfiguracion(ByVal isIdLorrinix As String, ByVal sAsociada As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AsociadaConfiguracion
            Return MyBase.Channel.empresa_AsociadaConfiguracion(isIdLorrinix, sAsociada)
        End Function
        
        Public Function empresa_AsociadaConfiguracionAsync(ByVal isIdLorrinix As String, ByVal sAsociada As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AsociadaConfiguracionAsync
            Return MyBase.Channel.empresa_AsociadaConfiguracionAsync(isIdLorrinix, sAsociada)
        End Function
        
        ''' <summary>
        ''' Carries fifteen values of four types: twelve Strings, the Date idfecha fourth, the
        ''' Double idTotal eighth and the Long isIdDiario fourteenth. Because idTotal is a Double,
        ''' an amount like 0.1 is held only approximately (0.1 + 0.2 gives 0.30000000000000004).
        ''' This client passes that binary value on without rounding.
        ''' </summary>
        Public Function TRXReversoV2(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategorias As String, ByVal idTotal As Double, ByVal isDato1 As String, ByVal isDato2 As String, ByVal isReferencia As String, ByVal isIdTrx As String, ByVal isAccion As String, ByVal isIdDiario As Long, ByVal isCuentaOrigen As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.TRXReversoV2
            Return MyBase.Channel.TRXReversoV2(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isBeneficiario, isDescripcion, ixCategorias, idTotal, isDato1, isDato2, isReferencia, isIdTrx, isAccion, isIdDiario, isCuentaOrigen)
        End Function
        
        ''' <summary>
        ''' The Async form takes the same fifteen values. isCuentaOrigen is last here but ninth in
        ''' caja_CRIngresoVenta, so an argument list copied between the two operations shifts it.
        ''' </summary>
        Public Function TRXReversoV2Async(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategorias As String, ByVal idTotal As Double, ByVal isDato1 As String, ByVal isDato2 As String, ByVal isReferencia As String, ByVal isIdTrx As String, ByVal isAccion As String, ByVal isIdDiario As Long, ByVal isCuentaOrigen As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.TRXReversoV2Async
            Return MyBase.Channel.TRXReversoV2Async(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isBeneficiario, isDescripcion, ixCategorias, idTotal, isDato1, isDato2, isReferencia, isIdTrx, isAccion, isIdDiario, isCuentaOrigen)
        End Function
        
        ''' <summary>
        ''' Shares its first eight parameters in name, type and position with TRXReversoV2, except
        ''' ixCategoria here versus ixCategorias there. It then puts isCuentaOrigen ninth, isDato1
        ''' and isDato2 after it, and ends with a Cuenta and a Prestamos object. This client neither
        ''' inspects those two objects nor checks them for Nothing.
        ''' </summary>
        Public Function caja_CRIngresoVenta(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal oNCuenta As Cuenta, ByVal oPrestamo As Prestamos) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.caja_CRIngresoVenta
            Return MyBase.Channel.caja_CRIngresoVenta(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, oNCuenta, oPrestamo)
        End Function
        
        ''' <summary>
        ''' Same thirteen values in the same order, including the two objects at the end.
        ''' </summary>
        Public Function caja_CRIngresoVentaAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal oNCuenta As Cuenta, ByVal oPrestamo As Prestamos) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.caja_CRIngresoVentaAsync
            Return MyBase.Channel.caja_CRIngresoVentaAsync(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, oNCuenta, oPrestamo)
        End Function
        
        ''' <summary>
        ''' NombreP comes before isIdLorrinix, and both are Strings, so reversing them compiles. The
        ''' result is a plain String, not an XElement.
        ''' </summary>
        Public Function getAdicionalesxFondo(ByVal NombreP As String, ByVal isIdLorrinix As String) As String Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getAdicionalesxFondo
            ' The String reply is returned as is. No XElement is built here, so any structure
            ' inside it has to be parsed by the caller.
            Return MyBase.Channel.getAdicionalesxFondo(NombreP, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Returns Task(Of String), not an XElement task, matching its blocking twin.
        ''' </summary>
        Public Function getAdicionalesxFondoAsync(ByVal NombreP As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of String) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getAdicionalesxFondoAsync
            Return MyBase.Channel.getAdicionalesxFondoAsync(NombreP, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' isPerfil follows isIdLorrinix, the same two-String shape as Empresa_getPerfil.
        ''' </summary>
        Public Function getProductosxFondoDocumentos(ByVal isIdLorrinix As String, ByVal isPerfil As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getProductosxFondoDocumentos
            Return MyBase.Channel.getProductosxFondoDocumentos(isIdLorrinix, isPerfil)
        End Function
        
        Public Function getProductosxFondoDocumentosAsync(ByVal isIdLorrinix As String, ByVal isPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getProductosxFondoDocumentosAsync
            Return MyBase.Channel.getProductosxFondoDocumentosAsync(isIdLorrinix, isPerfil)
        End Function
        
        ''' <summary>
        ''' get_CuentaId and get_IdCuentas take the same pair, isIdLorrinix then idCuenta, and both
        ''' return an XElement. Calling one in place of the other compiles, and only the operation
        ''' name tells them apart.
        ''' </summary>
        Public Function get_CuentaId(ByVal isIdLorrinix As String, ByVal idCuenta As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_CuentaId
            Return MyBase.Channel.get_CuentaId(isIdLorrinix, idCuenta)
        End Function
        
        ''' <summary>
        ''' Same pair and order as the blocking form.
        ''' </summary>
        Public Function get_CuentaIdAsync(ByVal isIdLorrinix As String, ByVal idCuenta As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_CuentaIdAsync
            Return MyBase.Channel.get_CuentaIdAsync(isIdLorrinix, idCuenta)
        End Function
        
        ''' <summary>
        ''' Answers with a String rather than an XElement; nombre goes second, after isIdLorrinix.
        ''' </summary>
        Public Function getCuentaxNombre(ByVal isIdLorrinix As String, ByVal nombre As String) As String Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getCuentaxNombre
            Return MyBase.Channel.getCuentaxNombre(isIdLorrinix, nombre)
        End Function
        
        ''' <summary>
        ''' The task's result is a String, so awaiting it gives text to parse, not an element.
        ''' </summary>
        Public Function getCuentaxNombreAsync(ByVal isIdLorrinix As String, ByVal nombre As String) As System.Threading.Tasks.Task(Of String) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getCuentaxNombreAsync
            Return MyBase.Channel.getCuentaxNombreAsync(isIdLorrinix, nombre)
        End Function
        
        ''' <summary>
        ''' idCuenta is a String despite its prefix and is forwarded without conversion.
        ''' </summary>
        Public Function get_IdCuentas(ByVal isIdLorrinix As String, ByVal idCuenta As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_IdCuentas
            Return MyBase.Channel.get_IdCuentas(isIdLorrinix, idCuenta)
        End Function
        
        Public Function get_IdCuentasAsync(ByVal isIdLorrinix As String, ByVal idCuenta As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_IdCuentasAsync
            Return MyBase.Channel.get_IdCuentasAsync(isIdLorrinix, idCuenta)
        End Function
        
        ''' <summary>
        ''' Single-String call; the reply is the service's XElement.
        ''' </summary>
        Public Function cuenta_CategoriasxNegocio(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.cuenta_CategoriasxNegocio
            Return MyBase.Channel.cuenta_CategoriasxNegocio(isIdLorrinix)
        End Function
        
        Public Function cuenta_CategoriasxNegocioAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.cuenta_CategoriasxNegocioAsync
            Return MyBase.Channel.cuenta_CategoriasxNegocioAsync(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' The first two values are a Date and a Boolean and differ in type from each other and
        ''' from the rest. isIdLorrinix and isIdUser, third and fourth, are both Strings and can be
        ''' swapped unnoticed. abInactivas is sent exactly as given, with no default applied here.
        ''' </summary>
        Public Function cuenta_ListadeCuentas(ByVal idFI As Date, ByVal abInactivas As Boolean, ByVal isIdLorrinix As String, ByVal isIdUser As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.cuenta_ListadeCuentas
            Return MyBase.Channel.cuenta_ListadeCuentas(idFI, abInactivas, isIdLorrinix, isIdUser)
        End Function
        
        ''' <summary>
        ''' Same Date, Boolean, String, String order as the blocking call.
        ''' </summary>
        Public Function cuenta_ListadeCuentasAsync(ByVal idFI As Date, ByVal abInactivas As Boolean, ByVal isIdLorrinix As String, ByVal isIdUser As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.cuenta_ListadeCuentasAsync
            Return MyBase.Channel.cuenta_ListadeCuentasAsync(idFI, abInactivas, isIdLorrinix, isIdUser)
        End Function
        
        ''' <summary>
        ''' Takes twenty values: eighteen Strings, the Date idFechaInicial seventh and the Decimal
        ''' idTasa twelfth. idSaldoinicial is a String, so its digits and separators are whatever
        ''' the caller writes and reach the service unchanged. isRef1 and isRef2 come before the
        ''' date, while isRef3 to isRef5 follow idTasa.
        ''' </summary>
        Public Function cuenta_Ingreso(ByVal isIdLorrinix As String, ByVal isIdCuenta As String, ByVal isCategoria As String, ByVal isNombre As String, ByVal isRef1 As String, ByVal isRef2 As String, ByVal idFechaInicial As Date, ByVal idSaldoinicial As String, ByVal isMoneda As String, ByVal isConversion As String, ByVal isTipo As String, ByVal idTasa As Decimal, ByVal isRef3 As String, ByVal isRef4 As String, ByVal isRef5 As String, ByVal isNumero As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal sKasociadas As String, ByVal sCtaContable As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.cuenta_Ingreso
            Return MyBase.Channel.cuenta_Ingreso(isIdLorrinix, isIdCuenta, isCategoria, isNombre, isRef1, isRef2, idFechaInicial, idSaldoinicial, isMoneda, isConversion, isTipo, idTasa, isRef3, isRef4, isRef5, isNumero, isTDocUsu, isNDocUsu, sKasociadas, sCtaContable)
        End Function
        
        ''' <summary>
        ''' Same twenty-value order as the blocking call. idTasa as a Decimal keeps base-ten
        ''' fractions exact, so 0.1 stays 0.1, unlike the Double idTotal of TRXReversoV2.
        ''' </summary>
        Public Function cuenta_IngresoAsync(ByVal isIdLorrinix As String, ByVal isIdCuenta As String, ByVal isCategoria As String, ByVal isNombre As String, ByVal isRef1 As String, ByVal isRef2 As String, ByVal idFechaInicial As Date, ByVal idSaldoinicial As String, ByVal isMoneda As String, ByVal isConversion As String, ByVal isTipo As String, ByVal idTasa As Decimal, ByVal isRef3 As String, ByVal isRef4 As String, ByVal isRef5 As String, ByVal isNumero As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal sKasociadas As String, ByVal sCtaContable As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.cuenta_IngresoAsync
            Return MyBase.Channel.cuenta_IngresoAsync(isIdLorrinix, isIdCuenta, isCategoria, isNombre, isRef1, isRef2, idFechaInicial, idSaldoinicial, isMoneda, isConversion, isTipo, idTasa, isRef3, isRef4, isRef5, isNumero, isTDocUsu, isNDocUsu, sKasociadas, sCtaContable)
        End Function
        
        ''' <summary>
        ''' Takes seventeen values: fifteen Strings followed by the Integers iiR1 and iiR2. isMoneda
        ''' and isConversion come fifth and sixth here but ninth and tenth in cuenta_Ingreso, and
        ''' all five isRef values are grouped together here. Reusing one call's argument list in the
        ''' other compiles and misplaces these values.
        ''' </summary>
        Public Function cuenta_ModificarDatos(ByVal isIdLorrinix As String, ByVal isIdCuenta As String, ByVal isCategoria As String, ByVal isNombre As String, ByVal isMoneda As String, ByVal isConversion As String, ByVal isRef1 As String, ByVal isRef2 As String, ByVal isRef3 As String, ByVal isRef4 As String, ByVal isRef5 As String, ByVal isNumero As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isEstado As String, ByVal iiR1 As Integer, ByVal iiR2 As Integer) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.cuenta_ModificarDatos
            Return MyBase.Channel.cuenta_ModificarDatos(isIdLorrinix, isIdCuenta, isCategoria, isNombre, isMoneda, isConversion, isRef1, isRef2, isRef3, isRef4, isRef5, isNumero, isTDoc, isNDoc, isEstado, iiR1, iiR2)
        End Function
        
        ''' <summary>
        ''' Same seventeen values; iiR1 and iiR2 are adjacent Integers, so exchanging them compiles.
        ''' </summary>
        Public Function cuenta_ModificarDatosAsync(ByVal isIdLorrinix As String, ByVal isIdCuenta As String, ByVal isCategoria As String, ByVal isNombre As String, ByVal isMoneda As String, ByVal isConversion As String, ByVal isRef1 As String, ByVal isRef2 As String, ByVal isRef3 As String, ByVal isRef4 As String, ByVal isRef5 As String, ByVal isNumero As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isEstado As String, ByVal iiR1 As Integer, ByVal iiR2 As Integer) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.cuenta_ModificarDatosAsync
            Return MyBase.Channel.cuenta_ModificarDatosAsync(isIdLorrinix, isIdCuenta, isCategoria, isNombre, isMoneda, isConversion, isRef1, isRef2, isRef3, isRef4, isRef5, isNumero, isTDoc, isNDoc, isEstado, iiR1, iiR2)
        End Function
        
        ''' <summary>
        ''' iTipo is an Integer forwarded unchanged; the client sets no range for it.
        ''' </summary>
        Public Function informes_ResumenCarteraEdades(ByVal IdLorrinix As String, ByVal iTipo As Integer) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.informes_ResumenCarteraEdades
            Return MyBase.Channel.informes_ResumenCarteraEdades(IdLorrinix, iTipo)
        End Function
        
        Public Function informes_ResumenCarteraEdadesAsync(ByVal IdLorrinix As String, ByVal iTipo As Integer) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.informes_ResumenCarteraEdadesAsync
            Return MyBase.Channel.informes_ResumenCarteraEdadesAsync(IdLorrinix, iTipo)
        End Function
        
        ''' <summary>
        ''' Takes only IdLorrinix, like the other single-argument informes calls that follow.
        ''' </summary>
        Public Function informes_ResumenCarteraXEstados(ByVal IdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.informes_ResumenCarteraXEstados
            Return MyBase.Channel.informes_ResumenCarteraXEstados(IdLorrinix)
        End Function
        
        Public Function informes_ResumenCarteraXEstadosAsync(ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.informes_ResumenCarteraXEstadosAsync
            Return MyBase.Channel.informes_ResumenCarteraXEstadosAsync(IdLorrinix)
        End Function
        
        ''' <summary>
        ''' Single-argument report call; the XElement is returned exactly as the channel delivers
        ''' it.
        ''' </summary>
        Public Function informes_ResumenCreditosEnTramite(ByVal IdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.informes_ResumenCreditosEnTramite
            Return MyBase.Channel.informes_ResumenCreditosEnTramite(IdLorrinix)
        End Function
        
        Public Function informes_ResumenCreditosEnTramiteAsync(ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.informes_ResumenCreditosEnTramiteAsync
            Return MyBase.Channel.informes_ResumenCreditosEnTramiteAsync(IdLorrinix)
        End Function
        
        ''' <summary>
        ''' Takes only IdLorrinix; nothing beyond the operation name separates it from the two
        ''' reports above.
        ''' </summary>
        Public Function informes_ResumenCarteraXCuotas(ByVal IdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.informes_ResumenCarteraXCuotas
            Return MyBase.Channel.informes_ResumenCarteraXCuotas(IdLorrinix)
        End Function
        
        Public Function informes_ResumenCarteraXCuotasAsync(ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.informes_ResumenCarteraXCuotasAsync
            Return MyBase.Channel.informes_ResumenCarteraXCuotasAsync(IdLorrinix)
        End Function
        
        ''' <summary>
        ''' The one member in this file with no IdLorrinix-style argument. It takes rutaExe and
        ''' parametros, both Strings, and returns the service's String reply.
        ''' </summary>
        Public Function iniciarEjecutableServicio(ByVal rutaExe As String, ByVal parametros As String) As String Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.iniciarEjecutableServicio
            Return MyBase.Channel.iniciarEjecutableServicio(rutaExe, parametros)
        End Function
        
        ''' <summary>
        ''' Same two Strings; the task yields the service's String.
        ''' </summary>
        Public Function iniciarEjecutableServicioAsync(ByVal rutaExe As String, ByVal parametros As String) As System.Threading.Tasks.Task(Of String) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.iniciarEjecutableServicioAsync
            Return MyBase.Channel.iniciarEjecutableServicioAsync(rutaExe, parametros)
        End Function
        
        ''' <summary>
        ''' empresa_MonActividades and empresa_MonProceso share their first three Strings:
        ''' idLorrinix, isProceso, isEstadoGeneral. This one then takes isActividad.
        ''' </summary>
        Public Function empresa_MonActividades(ByVal idLorrinix As String, ByVal isProceso As String, ByVal isEstadoGeneral As String, ByVal isActividad As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_MonActividades
            Return MyBase.Channel.empresa_MonActividades(idLorrinix, isProceso, isEstadoGeneral, isActividad)
        End Function
        
        Public Function empresa_MonActividadesAsync(ByVal idLorrinix As String, ByVal isProceso As String, ByVal isEstadoGeneral As String, ByVal isActividad As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_MonActividadesAsync
            Return MyBase.Channel.empresa_MonActividadesAsync(idLorrinix, isProceso, isEstadoGeneral, isActividad)
        End Function
        
        ''' <summary>
        ''' Five Strings in total. isIDRegional and isIDOficina are adjacent and can be swapped
        ''' without a compile error.
        ''' </summary>
        Public Function empresa_MonProceso(ByVal idLorrinix As String, ByVal isProceso As String, ByVal isEstadoGeneral As String, ByVal isIDRegional As String, ByVal isIDOficina As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_MonProceso
            Return MyBase.Channel.empresa_MonProceso(idLorrinix, isProceso, isEstadoGeneral, isIDRegional, isIDOficina)
        End Function
        
        Public Function empresa_MonProcesoAsync(ByVal idLorrinix As String, ByVal isProceso As String, ByVal isEstadoGeneral As String, ByVal isIDRegional As String, ByVal isIDOficina As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_MonProcesoAsync
            Return MyBase.Channel.empresa_MonProcesoAsync(idLorrinix, isProceso, isEstadoGeneral, isIDRegional, isIDOficina)
        End Function
        
        ''' <summary>
        ''' The first argument is a PCuentas object, not a String, and IdLorrinix comes second. The
        ''' object is sent as part of the request, with no Nothing check in this client.
        ''' </summary>
        Public Function empresa_AddPCuenta(ByVal isCuentas As PCuentas, ByVal IdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddPCuenta
            Return MyBase.Channel.empresa_AddPCuenta(isCuentas, IdLorrinix)
        End Function
        
        ''' <summary>
        ''' Same object-then-String order as the blocking form.
        ''' </summary>
        Public Function empresa_AddPCuentaAsync(ByVal isCuentas As PCuentas, ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddPCuentaAsync
            Return MyBase.Channel.empresa_AddPCuentaAsync(isCuentas, IdLorrinix)
        End Function
        
        ''' <summary>
        ''' ctivo comes before IdLorrinix, the reverse of most calls.
        ''' </summary>
        Public Function get_Devoluciones(ByVal ctivo As String, ByVal IdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_Devoluciones
            ' Both values are Strings, so the compiler does not catch a call written with
            ' IdLorrinix first.
            Return MyBase.Channel.get_Devoluciones(ctivo, IdLorrinix)
        End Function
        
        Public Function get_DevolucionesAsync(ByVal ctivo As String, ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_DevolucionesAsync
            Return MyBase.Channel.get_DevolucionesAsync(ctivo, IdLorrinix)
        End Function
        
        ''' <summary>
        ''' empresa_getPersonaProfile and get_ContratosxPersona take the same three Strings in the
        ''' same order, so one argument list fits both.
        ''' </summary>
        Public Function empresa_getPersonaProfile(ByVal IdLorrinix As String, ByVal tdoc As String, ByVal ndoc As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_getPersonaProfile
            Return MyBase.Channel.empresa_getPersonaProfile(IdLorrinix, tdoc, ndoc)
        End Function
        
        Public Function empresa_getPersonaProfileAsync(ByVal IdLorrinix As String, ByVal tdoc As String, ByVal ndoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_getPersonaProfileAsync
            Return MyBase.Channel.empresa_getPersonaProfileAsync(IdLorrinix, tdoc, ndoc)
        End Function
        
        ''' <summary>
        ''' tdoc and ndoc are adjacent Strings; exchanging them compiles.
        ''' </summary>
        Public Function get_ContratosxPersona(ByVal isIdLorrinix As String, ByVal tdoc As String, ByVal ndoc As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_ContratosxPersona
            Return MyBase.Channel.get_ContratosxPersona(isIdLorrinix, tdoc, ndoc)
        End Function
        
        Public Function get_ContratosxPersonaAsync(ByVal isIdLorrinix As String, ByVal tdoc As String, ByVal ndoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_ContratosxPersonaAsync
            Return MyBase.Channel.get_ContratosxPersonaAsync(isIdLorrinix, tdoc, ndoc)
        End Function
        
        ''' <summary>
        ''' Four Strings: isIdLorrinix, isProcesos, tiempo, tipo. tiempo and tipo are adjacent, so
        ''' exchanging them compiles.
        ''' </summary>
        Public Function empresa_GETDetallexNombre(ByVal isIdLorrinix As String, ByVal isProcesos As String, ByVal tiempo As String, ByVal tipo As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_GETDetallexNombre
            Return MyBase.Channel.empresa_GETDetallexNombre(isIdLorrinix, isProcesos, tiempo, tipo)
        End Function
        
        Public Function empresa_GETDetallexNombreAsync(ByVal isIdLorrinix As String, ByVal isProcesos As String, ByVal tiempo As String, ByVal tipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_GETDetallexNombreAsync
            Return MyBase.Channel.empresa_GETDetallexNombreAsync(isIdLorrinix, isProcesos, tiempo, tipo)
        End Function
        
        ''' <summary>
        ''' isProcesos goes second, as in empresa_GETDetallexNombre and empresa_getGeneralProcesos.
        ''' </summary>
        Public Function empresa_GETTEstadoProceso(ByVal isIdLorrinix As String, ByVal isProcesos As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_GETTEstadoProceso
            Return MyBase.Channel.empresa_GETTEstadoProceso(isIdLorrinix, isProcesos)
        End Function
        
        Public Function empresa_GETTEstadoProcesoAsync(ByVal isIdLorrinix As String, ByVal isProcesos As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_GETTEstadoProcesoAsync
            Return MyBase.Channel.empresa_GETTEstadoProcesoAsync(isIdLorrinix, isProcesos)
        End Function
        
        ''' <summary>
        ''' Single-String call returning the service's XElement.
        ''' </summary>
        Public Function empresa_GETTEstadoTiempo(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_GETTEstadoTiempo
            Return MyBase.Channel.empresa_GETTEstadoTiempo(isIdLorrinix)
        End Function
        
        Public Function empresa_GETTEstadoTiempoAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_GETTEstadoTiempoAsync
            Return MyBase.Channel.empresa_GETTEstadoTiempoAsync(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Takes isProcesos and isTiempo in the same relative order as empresa_GETDetallexNombre
        ''' takes isProcesos and tiempo, but without tipo.
        ''' </summary>
        Public Function empresa_getGeneralProcesos(ByVal isIdLorrinix As String, ByVal isProcesos As String, ByVal isTiempo As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_getGeneralProcesos
            Return MyBase.Channel.empresa_getGeneralProcesos(isIdLorrinix, isProcesos, isTiempo)
        End Function
        
        Public Function empresa_getGeneralProcesosAsync(ByVal isIdLorrinix As String, ByVal isProcesos As String, ByVal isTiempo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_getGeneralProcesosAsync
            Return MyBase.Channel.empresa_getGeneralProcesosAsync(isIdLorrinix, isProcesos, isTiempo)
        End Function
        
        ''' <summary>
        ''' Takes only isIdLorrinix; empresa_defProcesos, by contrast, adds isCtivo and sIdProceso.
        ''' </summary>
        Public Function empresa_GETdefProcesos(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_GETdefProcesos
            Return MyBase.Channel.empresa_GETdefProcesos(isIdLorrinix)
        End Function
        
        Public Function empresa_GETdefProcesosAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_GETdefProcesosAsync
            Return MyBase.Channel.empresa_GETdefProcesosAsync(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' isCtivo and sIdProceso follow isIdLorrinix. The ctivo value is second here, whereas
        ''' get_Devoluciones takes it first.
        ''' </summary>
        Public Function empresa_defProcesos(ByVal isIdLorrinix As String, ByVal isCtivo As String, ByVal sIdProceso As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_defProcesos
            Return MyBase.Channel.empresa_defProcesos(isIdLorrinix, isCtivo, sIdProceso)
        End Function
        
        Public Function empresa_defProcesosAsync(ByVal isIdLorrinix As String, ByVal isCtivo As String, ByVal sIdProceso As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_defProcesosAsync
            Return MyBase.Channel.empresa_defProcesosAsync(isIdLorrinix, isCtivo, sIdProceso)
        End Function
        
        ''' <summary>
        ''' tipo is a String here, while empresa_getEscalafon takes an Integer with the same name.
        ''' </summary>
        Public Function empresa_MatrizProcesos(ByVal isIdLorrinix As String, ByVal tipo As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_MatrizProcesos
            Return MyBase.Channel.empresa_MatrizProcesos(isIdLorrinix, tipo)
        End Function
        
        Public Function empresa_MatrizProcesosAsync(ByVal isIdLorrinix As String, ByVal tipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_MatrizProcesosAsync
            Return MyBase.Channel.empresa_MatrizProcesosAsync(isIdLorrinix, tipo)
        End Function
        
        ''' <summary>
        ''' Busqueda is sent as given. The client neither trims it nor alters it, so any matching
        ''' rule belongs to the service.
        ''' </summary>
        Public Function PersonasJuridicas_lista(ByVal idLorrinix As String, ByVal Busqueda As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.PersonasJuridicas_lista
            Return MyBase.Channel.PersonasJuridicas_lista(idLorrinix, Busqueda)
        End Function
        
        Public Function PersonasJuridicas_listaAsync(ByVal idLorrinix As String, ByVal Busqueda As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.PersonasJuridicas_listaAsync
            Return MyBase.Channel.PersonasJuridicas_listaAsync(idLorrinix, Busqueda)
        End Function
        
        ''' <summary>
        ''' tipo is an Integer here and is forwarded with no range check.
        ''' </summary>
        Public Function empresa_getEscalafon(ByVal isIdLorrinix As String, ByVal tipo As Integer) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_getEscalafon
            Return MyBase.Channel.empresa_getEscalafon(isIdLorrinix, tipo)
        End Function
        
        Public Function empresa_getEscalafonAsync(ByVal isIdLorrinix As String, ByVal tipo As Integer) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_getEscalafonAsync
            Return MyBase.Channel.empresa_getEscalafonAsync(isIdLorrinix, tipo)
        End Function
        
        ''' <summary>
        ''' isIdTRX comes first and isIdLorrinix second, as in the two prestamo calls below. All are
        ''' Strings, so writing isIdLorrinix first compiles.
        ''' </summary>
        Public Function getDetalleTRX(ByVal isIdTRX As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getDetalleTRX
            Return MyBase.Channel.getDetalleTRX(isIdTRX, isIdLorrinix)
        End Function
        
        Public Function getDetalleTRXAsync(ByVal isIdTRX As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getDetalleTRXAsync
            Return MyBase.Channel.getDetalleTRXAsync(isIdTRX, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' isPrestamo precedes isIdLorrinix; prestamo_getAmortizacionCliente uses the identical
        ''' order and types.
        ''' </summary>
        Public Function prestamo_getVentas(ByVal isPrestamo As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.prestamo_getVentas
            Return MyBase.Channel.prestamo_getVentas(isPrestamo, isIdLorrinix)
        End Function
        
        Public Function prestamo_getVentasAsync(ByVal isPrestamo As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.prestamo_getVentasAsync
            Return MyBase.Channel.prestamo_getVentasAsync(isPrestamo, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Same two Strings as prestamo_getVentas; only the operation differs.
        ''' </summary>
        Public Function prestamo_getAmortizacionCliente(ByVal isPrestamo As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.prestamo_getAmortizacionCliente
            Return MyBase.Channel.prestamo_getAmortizacionCliente(isPrestamo, isIdLorrinix)
        End Function
        
        Public Function prestamo_getAmortizacionClienteAsync(ByVal isPrestamo As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.prestamo_getAmortizacionClienteAsync
            Return MyBase.Channel.prestamo_getAmortizacionClienteAsync(isPrestamo, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Takes eight Strings. The second pair, isTdocCrl then isNdocRl, keeps the same T-before-N
        ''' order as isTDoc and isNDoc.
        ''' </summary>
        Public Function empresa_addJPersonasCargue(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isTipoEntidad As String, ByVal isActividadEconomica As String, ByVal isTdocCrl As String, ByVal isNdocRl As String, ByVal isInfTribu As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_addJPersonasCargue
            Return MyBase.Channel.empresa_addJPersonasCargue(isIdLorrinix, isTDoc, isNDoc, isTipoEntidad, isActividadEconomica, isTdocCrl, isNdocRl, isInfTribu)
        End Function
        
        ''' <summary>
        ''' Same eight Strings in the same order; every value is forwarded without a check.
        ''' </summary>
        Public Function empresa_addJPersonasCargueAsync(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isTipoEntidad As String, ByVal isActividadEconomica As String, ByVal isTdocCrl As String, ByVal isNdocRl As String, ByVal isInfTribu As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_addJPersonasCargueAsync
            Return MyBase.Channel.empresa_addJPersonasCargueAsync(isIdLorrinix, isTDoc, isNDoc, isTipoEntidad, isActividadEconomica, isTdocCrl, isNdocRl, isInfTribu)
        End Function
        
        ''' <summary>
        ''' Takes fourteen Strings, and isPERFechaNacimiento is one of them, so its date format is
        ''' whatever the caller writes, unlike the Date parameters elsewhere in this client. The
        ''' pair isPERNdocCYG (eleventh) and isPERNTdocCYG (thirteenth) is split by isPERTVivienda.
        ''' It puts N before NT, the opposite of the isTDoc, isNDoc order at positions two and
        ''' three.
        ''' </summary>
        Public Function empresa_addNPersonasCargue(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isPERNombres As String, ByVal isPEREstadoCivil As String, ByVal isPERFechaNacimiento As String, ByVal isPERSexo As String, ByVal isPERNacionalidad As String, ByVal isPERLugarNacimiento As String, ByVal isPEREmailConyige As String, ByVal isPERNdocCYG As String, ByVal isPERTVivienda As String, ByVal isPERNTdocCYG As String, ByVal isPERDocCiudad As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_addNPersonasCargue
            ' All fourteen values go to the channel in declaration order in one request.
            Return MyBase.Channel.empresa_addNPersonasCargue(isIdLorrinix, isTDoc, isNDoc, isPERNombres, isPEREstadoCivil, isPERFechaNacimiento, isPERSexo, isPERNacionalidad, isPERLugarNacimiento, isPEREmailConyige, isPERNdocCYG, isPERTVivienda, isPERNTdocCYG, isPERDocCiudad)
        End Function
    End Class
End Namespace
