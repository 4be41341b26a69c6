' Wraps the ISRVLorrinix service contract so callers can use it like an ordinary object. Each
' method of SRVLorrinixClient here takes its arguments, unchanged and in the same order, passes
' them to the matching operation on MyBase.Channel (the proxy ClientBase keeps), and returns that
' operation's result untouched. No method validates, converts or catches anything. Most operations
' come in pairs: a blocking call and an Async call returning a Task, both taking the same
' parameter list. The class keeps no state of its own; opening, faulting and closing the channel
' belong to ClientBase, so a faulted client fails later calls until it is replaced. ProcesosEA, in
' the second namespace, is a serializable record whose setters raise PropertyChanged when a new
' value fails the comparison that setter uses.
Namespace SRVLorrinix7
    
    Partial Public Class SRVLorrinixClient
        Inherits System.ServiceModel.ClientBase(Of Fachada.SRVLorrinix7.ISRVLorrinix)
        Implements Fachada.SRVLorrinix7.ISRVLorrinix
        
        ''' <summary>
        ''' Returns the channel's Task directly instead of awaiting it, so errors from the remote
        ''' operation reach the caller through that task, not inside this method. All fourteen
        ''' arguments are strings matched by position. Swapping two of them, for example isTDoc and
        ''' isNDoc, compiles cleanly and sends each value under the other's name. Nothing and empty
        ''' strings are forwarded exactly as given.
        ''' </summary>
        Public Function empresa_addNPersonasCargueAsync(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isPERNombres As String, ByVal isPEREstadoCivil As String, ByVal isPERFechaNacimiento As String, ByVal isPERSexo As String, ByVal isPERNacionalidad As String, ByVal isPERLugarNacimiento As String, ByVal isPEREmailConyige As String, ByVal isPERNdocCYG As String, ByVal isPERTVivienda As String, ByVal isPERNTdocCYG As String, ByVal isPERDocCiudad As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_addNPersonasCargueAsync
            Return MyBase.Channel.empresa_addNPersonasCargueAsync(isIdLorrinix, isTDoc, isNDoc, isPERNombres, isPEREstadoCivil, isPERFechaNacimiento, isPERSexo, isPERNacionalidad, isPERLugarNacimiento, isPEREmailConyige, isPERNdocCYG, isPERTVivienda, isPERNTdocCYG, isPERDocCiudad)
        End Function
        
        ''' <summary>
        ''' Blocks the calling thread until the service replies or the binding's timeout ends the
        ''' call, then returns the reply element. The eighteen strings keep the contract's order.
        ''' Dates such as isFechaInsc and isFechaExpedicion travel as text, so their format is
        ''' whatever the caller builds; nothing here parses or checks them.
        ''' </summary>
        Public Function empresa_addPersonaCargue(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNombre As String, ByVal isClave As String, ByVal isEmail As String, ByVal isEstado As String, ByVal isUsuariValido As String, ByVal isRecibirInfo As String, ByVal isFechaInsc As String, ByVal isIdKey As String, ByVal isPerDocDane As String, ByVal isFechaExpedicion As String, ByVal isTipoPersona As String, ByVal isCelular As String, ByVal isPerfil As String, ByVal isTipo As String, ByVal isIdTercero As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_addPersonaCargue
            Return MyBase.Channel.empresa_addPersonaCargue(isIdLorrinix, isTDoc, isNDoc, isNombre, isClave, isEmail, isEstado, isUsuariValido, isRecibirInfo, isFechaInsc, isIdKey, isPerDocDane, isFechaExpedicion, isTipoPersona, isCelular, isPerfil, isTipo, isIdTercero)
        End Function
        
        ''' <summary>
        ''' Takes the same eighteen strings in the same order as empresa_addPersonaCargue. Any edit
        ''' to one list belongs in the other and in ISRVLorrinix too, because each Implements clause
        ''' ties the method to its contract member.
        ''' </summary>
        Public Function empresa_addPersonaCargueAsync(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNombre As String, ByVal isClave As String, ByVal isEmail As String, ByVal isEstado As String, ByVal isUsuariValido As String, ByVal isRecibirInfo As String, ByVal isFechaInsc As String, ByVal isIdKey As String, ByVal isPerDocDane As String, ByVal isFechaExpedicion As String, ByVal isTipoPersona As String, ByVal isCelular As String, ByVal isPerfil As String, ByVal isTipo As String, ByVal isIdTercero As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_addPersonaCargueAsync
            Return MyBase.Channel.empresa_addPersonaCargueAsync(isIdLorrinix, isTDoc, isNDoc, isNombre, isClave, isEmail, isEstado, isUsuariValido, isRecibirInfo, isFechaInsc, isIdKey, isPerDocDane, isFechaExpedicion, isTipoPersona, isCelular, isPerfil, isTipo, isIdTercero)
        End Function
        
        ''' <summary>
        ''' Returns the service's Boolean as is; this method gives True or False no meaning of its
        ''' own. xmlSolicitud is plain text, not an XElement, so a caller holding an element must
        ''' serialize it first. Malformed XML in it is not caught here.
        ''' </summary>
        Public Function empresa_UpdateCapturaProfile(ByVal idLorrinix As String, ByVal NoIdenticacion As String, ByVal tIdentifacaion As String, ByVal xmlSolicitud As String, ByVal sIdSolicitud As String) As Boolean Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_UpdateCapturaProfile
            Return MyBase.Channel.empresa_UpdateCapturaProfile(idLorrinix, NoIdenticacion, tIdentifacaion, xmlSolicitud, sIdSolicitud)
        End Function
        
        ''' <summary>
        ''' Same five arguments, same order, as empresa_UpdateCapturaProfile; the Boolean arrives
        ''' through the Task once the reply is received.
        ''' </summary>
        Public Function empresa_UpdateCapturaProfileAsync(ByVal idLorrinix As String, ByVal NoIdenticacion As String, ByVal tIdentifacaion As String, ByVal xmlSolicitud As String, ByVal sIdSolicitud As String) As System.Threading.Tasks.Task(Of Boolean) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_UpdateCapturaProfileAsync
            Return MyBase.Channel.empresa_UpdateCapturaProfileAsync(idLorrinix, NoIdenticacion, tIdentifacaion, xmlSolicitud, sIdSolicitud)
        End Function
        
        ''' <summary>
        ''' Forwards three strings and returns the reply as an XElement. Which child elements it
        ''' holds is set by the service, not by this method, so callers should check for the nodes
        ''' they read.
        ''' </summary>
        Public Function getXmlSolicitud(ByVal isSolicitud As String, ByVal isIdkatios As String, ByVal isUsuarioActivo As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getXmlSolicitud
            Return MyBase.Channel.getXmlSolicitud(isSolicitud, isIdkatios, isUsuarioActivo)
        End Function
        
        ''' <summary>
        ''' Async form of getXmlSolicitud with the same three strings in the same order.
        ''' </summary>
        Public Function getXmlSolicitudAsync(ByVal isSolicitud As String, ByVal isIdkatios As String, ByVal isUsuarioActivo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getXmlSolicitudAsync
            Return MyBase.Channel.getXmlSolicitudAsync(isSolicitud, isIdkatios, isUsuarioActivo)
        End Function
        
        ''' <summary>
        ''' Tipo is the only Integer here and sits second. A number placed anywhere else fails to
        ''' compile, but the four string parameters around it can be swapped unnoticed. The reply is
        ''' a String, not an XElement, so any structure inside it is for the caller to parse.
        ''' </summary>
        Public Function empresa_DuplicadosSolicitud(ByVal idLorrinix As String, ByVal Tipo As Integer, ByVal Placa As String, ByVal sSolicitud As String, ByVal NDoc As String) As String Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_DuplicadosSolicitud
            Return MyBase.Channel.empresa_DuplicadosSolicitud(idLorrinix, Tipo, Placa, sSolicitud, NDoc)
        End Function
        
        ''' <summary>
        ''' Same five arguments as empresa_DuplicadosSolicitud; the String reply comes back through
        ''' the Task.
        ''' </summary>
        Public Function empresa_DuplicadosSolicitudAsync(ByVal idLorrinix As String, ByVal Tipo As Integer, ByVal Placa As String, ByVal sSolicitud As String, ByVal NDoc As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_DuplicadosSolicitudAsync
            Return MyBase.Channel.empresa_DuplicadosSolicitudAsync(idLorrinix, Tipo, Placa, sSolicitud, NDoc)
        End Function
        
        ''' <summary>
        ''' iTipo is an Integer and sProcesos a string. Both go through with no range check or
        ''' mapping, so any Integer, including zero or a negative value, reaches the service.
        ''' </summary>
        Public Function get_tableroControl(ByVal isIdLorrinix As String, ByVal iTipo As Integer, ByVal sProcesos As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_tableroControl
            Return MyBase.Channel.get_tableroControl(isIdLorrinix, iTipo, sProcesos)
        End Function
        
        ''' <summary>
        ''' Async form of get_tableroControl with the same three arguments in the same order.
        ''' </summary>
        Public Function get_tableroControlAsync(ByVal isIdLorrinix As String, ByVal iTipo As Integer, ByVal sProcesos As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_tableroControlAsync
            Return MyBase.Channel.get_tableroControlAsync(isIdLorrinix, iTipo, sProcesos)
        End Function
        
        ''' <summary>
        ''' Three strings forwarded in order; estadoDest is sent exactly as given, with no lookup or
        ''' check.
        ''' </summary>
        Public Function local_getFuncionario(ByVal idLorrinix As String, ByVal idSolicitud As String, ByVal estadoDest As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.local_getFuncionario
            Return MyBase.Channel.local_getFuncionario(idLorrinix, idSolicitud, estadoDest)
        End Function
        
        ''' <summary>
        ''' Async form of local_getFuncionario with the same three strings.
        ''' </summary>
        Public Function local_getFuncionarioAsync(ByVal idLorrinix As String, ByVal idSolicitud As String, ByVal estadoDest As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.local_getFuncionarioAsync
            Return MyBase.Channel.local_getFuncionarioAsync(idLorrinix, idSolicitud, estadoDest)
        End Function
        
        ''' <summary>
        ''' Passes four arrays and one OInternacionales object to the channel, which serializes them
        ''' into the request. Array references are handed over without any copy made here. An array
        ''' that is Nothing or has no elements is forwarded as it is; how the service treats either
        ''' case is not decided by this method.
        ''' </summary>
        Public Function local_ActCDinamicas(ByVal idLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isCapturas As String, ByVal oReferencias() As Fachada.SRVLorrinix7.IReferencias, ByVal Nombre As String, ByVal oDirecciones() As Fachada.SRVLorrinix7.Direccion, ByVal oContratos() As Fachada.SRVLorrinix7.PContrato, ByVal oCuentas() As Fachada.SRVLorrinix7.PCuentas, ByVal oInternacional As Fachada.SRVLorrinix7.OInternacionales) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.local_ActCDinamicas
            Return MyBase.Channel.local_ActCDinamicas(idLorrinix, isTDoc, isNDoc, isCapturas, oReferencias, Nombre, oDirecciones, oContratos, oCuentas, oInternacional)
        End Function
        
        ''' <summary>
        ''' Same ten arguments as local_ActCDinamicas. Because this method passes the array and
        ''' object references without copying them, leave them unchanged until the returned task
        ''' completes.
        ''' </summary>
        Public Function local_ActCDinamicasAsync(ByVal idLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isCapturas As String, ByVal oReferencias() As Fachada.SRVLorrinix7.IReferencias, ByVal Nombre As String, ByVal oDirecciones() As Fachada.SRVLorrinix7.Direccion, ByVal oContratos() As Fachada.SRVLorrinix7.PContrato, ByVal oCuentas() As Fachada.SRVLorrinix7.PCuentas, ByVal oInternacional As Fachada.SRVLorrinix7.OInternacionales) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.local_ActCDinamicasAsync
            Return MyBase.Channel.local_ActCDinamicasAsync(idLorrinix, isTDoc, isNDoc, isCapturas, oReferencias, Nombre, oDirecciones, oContratos, oCuentas, oInternacional)
        End Function
        
        ''' <summary>
        ''' isIdSolicitud comes before isIdLorrinix here, the reverse of most methods in this class,
        ''' which lead with the isIdLorrinix value. A caller copying arguments from a neighbouring
        ''' call must swap them.
        ''' </summary>
        Public Function empresa_get_PersonaxSol(ByVal isIdSolicitud As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_get_PersonaxSol
            Return MyBase.Channel.empresa_get_PersonaxSol(isIdSolicitud, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Same two strings as empresa_get_PersonaxSol, with isIdSolicitud first and isIdLorrinix
        ''' second.
        ''' </summary>
        Public Function empresa_get_PersonaxSolAsync(ByVal isIdSolicitud As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_get_PersonaxSolAsync
            Return MyBase.Channel.empresa_get_PersonaxSolAsync(isIdSolicitud, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' As in empresa_get_PersonaxSol, the isIdLorrinix argument comes second, after
        ''' isIdUsuario; both are strings, so a swap compiles.
        ''' </summary>
        Public Function get_PersonaxCDID(ByVal isIdUsuario As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_PersonaxCDID
            Return MyBase.Channel.get_PersonaxCDID(isIdUsuario, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Async form of get_PersonaxCDID with isIdUsuario first and isIdLorrinix second.
        ''' </summary>
        Public Function get_PersonaxCDIDAsync(ByVal isIdUsuario As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_PersonaxCDIDAsync
            Return MyBase.Channel.get_PersonaxCDIDAsync(isIdUsuario, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Takes no arguments, so the request carries nothing from the caller. VB lets the channel
        ''' call omit its empty parentheses, and the operation is still invoked on each call;
        ''' nothing here caches the result.
        ''' </summary>
        Public Function empresa_festivos() As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_festivos
            Return MyBase.Channel.empresa_festivos
        End Function
        
        ''' <summary>
        ''' Async form of empresa_festivos; each call starts a fresh request and returns its own
        ''' task.
        ''' </summary>
        Public Function empresa_festivosAsync() As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_festivosAsync
            Return MyBase.Channel.empresa_festivosAsync
        End Function
        
        ''' <summary>
        ''' isCondicion is forwarded as text exactly as given; this method neither builds nor checks
        ''' it.
        ''' </summary>
        Public Function empresa_ConsultaTrx(ByVal isIdLorrinix As String, ByVal isConsecutivo As String, ByVal isCondicion As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_ConsultaTrx
            Return MyBase.Channel.empresa_ConsultaTrx(isIdLorrinix, isConsecutivo, isCondicion)
        End Function
        
        ''' <summary>
        ''' Async form of empresa_ConsultaTrx with the same three strings in the same order.
        ''' </summary>
        Public Function empresa_ConsultaTrxAsync(ByVal isIdLorrinix As String, ByVal isConsecutivo As String, ByVal isCondicion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_ConsultaTrxAsync
            Return MyBase.Channel.empresa_ConsultaTrxAsync(isIdLorrinix, isConsecutivo, isCondicion)
        End Function
        
        ''' <summary>
        ''' Sends only the IdLorrinix value and returns the service's Boolean unchanged.
        ''' </summary>
        Public Function empresa_Sincronizacion(ByVal IdLorrinix As String) As Boolean Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_Sincronizacion
            Return MyBase.Channel.empresa_Sincronizacion(IdLorrinix)
        End Function
        
        ''' <summary>
        ''' Async form of empresa_Sincronizacion; the Boolean arrives through the Task.
        ''' </summary>
        Public Function empresa_SincronizacionAsync(ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of Boolean) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_SincronizacionAsync
            Return MyBase.Channel.empresa_SincronizacionAsync(IdLorrinix)
        End Function
        
        ''' <summary>
        ''' ixSaldos is a string, so any XML or other structure it carries must be serialized by the
        ''' caller before the call.
        ''' </summary>
        Public Function empresa_ActualizarSaldosLinea(ByVal isIdLorrinix As String, ByVal ixSaldos As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_ActualizarSaldosLinea
            Return MyBase.Channel.empresa_ActualizarSaldosLinea(isIdLorrinix, ixSaldos)
        End Function
        
        ''' <summary>
        ''' Async form of empresa_ActualizarSaldosLinea with the same two strings.
        ''' </summary>
        Public Function empresa_ActualizarSaldosLineaAsync(ByVal isIdLorrinix As String, ByVal ixSaldos As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_ActualizarSaldosLineaAsync
            Return MyBase.Channel.empresa_ActualizarSaldosLineaAsync(isIdLorrinix, ixSaldos)
        End Function
        
        ''' <summary>
        ''' The query argument is forwarded unchanged as text. This client puts no order on
        ''' empresa_AddTablaTemp, empresa_AddRegistroTemp, empresa_AddRegistrosTabla and
        ''' empresa_DropTablaTemp. Each is an independent call, so any sequence among them is kept
        ''' only by the code that calls them.
        ''' </summary>
        Public Function empresa_AddTablaTemp(ByVal IdLorrinix As String, ByVal query As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddTablaTemp
            Return MyBase.Channel.empresa_AddTablaTemp(IdLorrinix, query)
        End Function
        
        ''' <summary>
        ''' Async form of empresa_AddTablaTemp; query is forwarded unchanged.
        ''' </summary>
        Public Function empresa_AddTablaTempAsync(ByVal IdLorrinix As String, ByVal query As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddTablaTempAsync
            Return MyBase.Channel.empresa_AddTablaTempAsync(IdLorrinix, query)
        End Function
        
        ''' <summary>
        ''' Same two-string shape as empresa_AddTablaTemp: IdLorrinix, then query text passed
        ''' through untouched.
        ''' </summary>
        Public Function empresa_AddRegistroTemp(ByVal IdLorrinix As String, ByVal query As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddRegistroTemp
            Return MyBase.Channel.empresa_AddRegistroTemp(IdLorrinix, query)
        End Function
        
        ''' <summary>
        ''' Async form of empresa_AddRegistroTemp with the same two strings.
        ''' </summary>
        Public Function empresa_AddRegistroTempAsync(ByVal IdLorrinix As String, ByVal query As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddRegistroTempAsync
            Return MyBase.Channel.empresa_AddRegistroTempAsync(IdLorrinix, query)
        End Function
        
        ''' <summary>
        ''' Returns the service's Boolean. idPlantilla is the only value sent besides IdLorrinix.
        ''' </summary>
        Public Function empresa_AddRegistrosTabla(ByVal IdLorrinix As String, ByVal idPlantilla As String) As Boolean Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddRegistrosTabla
            Return MyBase.Channel.empresa_AddRegistrosTabla(IdLorrinix, idPlantilla)
        End Function
        
        ''' <summary>
        ''' Async form of empresa_AddRegistrosTabla; the Boolean arrives through the Task.
        ''' </summary>
        Public Function empresa_AddRegistrosTablaAsync(ByVal IdLorrinix As String, ByVal idPlantilla As String) As System.Threading.Tasks.Task(Of Boolean) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddRegistrosTablaAsync
            Return MyBase.Channel.empresa_AddRegistrosTablaAsync(IdLorrinix, idPlantilla)
        End Function
        
        ''' <summary>
        ''' Takes only IdLorrinix; no other value narrows the request.
        ''' </summary>
        Public Function empresa_DropTablaTemp(ByVal IdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_DropTablaTemp
            Return MyBase.Channel.empresa_DropTablaTemp(IdLorrinix)
        End Function
        
        ''' <summary>
        ''' Async form of empresa_DropTablaTemp, again sending IdLorrinix alone.
        ''' </summary>
        Public Function empresa_DropTablaTempAsync(ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_DropTablaTempAsync
            Return MyBase.Channel.empresa_DropTablaTempAsync(IdLorrinix)
        End Function
        
        ''' <summary>
        ''' Sends only IdLorrinix and returns the reply element unchanged.
        ''' </summary>
        Public Function empresa_getPlanCarga(ByVal IdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_getPlanCarga
            Return MyBase.Channel.empresa_getPlanCarga(IdLorrinix)
        End Function
        
        ''' <summary>
        ''' Async form of empresa_getPlanCarga.
        ''' </summary>
        Public Function empresa_getPlanCargaAsync(ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_getPlanCargaAsync
            Return MyBase.Channel.empresa_getPlanCargaAsync(IdLorrinix)
        End Function
        
        ''' <summary>
        ''' Fifteen parameters: the first nine and moneda are strings, while Disponible, Canje,
        ''' Total, variable1 and idConexion are Decimal. The four amounts sit together and share a
        ''' type, so swapping, say, Canje and Total compiles and sends each figure under the other's
        ''' name. FechaActual and FechaPago are strings whose format the caller sets. An Integer
        ''' passed for idConexion widens to Decimal without a cast.
        ''' </summary>
        Public Function empresa_AddCuenta(ByVal idLorrinix As String, ByVal Plantilla As String, ByVal DescGeneral As String, ByVal Tipo As String, ByVal NombreCu As String, ByVal Numero As String, ByVal Banco As String, ByVal FechaActual As String, ByVal FechaPago As String, ByVal Disponible As Decimal, ByVal Canje As Decimal, ByVal Total As Decimal, ByVal variable1 As Decimal, ByVal moneda As String, ByVal idConexion As Decimal) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddCuenta
            Return MyBase.Channel.empresa_AddCuenta(idLorrinix, Plantilla, DescGeneral, Tipo, NombreCu, Numero, Banco, FechaActual, FechaPago, Disponible, Canje, Total, variable1, moneda, idConexion)
        End Function
        
        ''' <summary>
        ''' Same fifteen parameters as empresa_AddCuenta, with the five Decimal values at the same
        ''' places.
        ''' </summary>
        Public Function empresa_AddCuentaAsync(ByVal idLorrinix As String, ByVal Plantilla As String, ByVal DescGeneral As String, ByVal Tipo As String, ByVal NombreCu As String, ByVal Numero As String, ByVal Banco As String, ByVal FechaActual As String, ByVal FechaPago As String, ByVal Disponible As Decimal, ByVal Canje As Decimal, ByVal Total As Decimal, ByVal variable1 As Decimal, ByVal moneda As String, ByVal idConexion As Decimal) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddCuentaAsync
            Return MyBase.Channel.empresa_AddCuentaAsync(idLorrinix, Plantilla, DescGeneral, Tipo, NombreCu, Numero, Banco, FechaActual, FechaPago, Disponible, Canje, Total, variable1, moneda, idConexion)
        End Function
        
        ''' <summary>
        ''' Same fifteen parameters, in the same order and with the same types, as
        ''' empresa_AddCuenta. A call meant for one therefore compiles unchanged against the other,
        ''' and the method name alone decides which operation the service runs.
        ''' </summary>
        Public Function empresa_UpdateCuenta(ByVal idLorrinix As String, ByVal Plantilla As String, ByVal DescGeneral As String, ByVal Tipo As String, ByVal NombreCu As String, ByVal Numero As String, ByVal Banco As String, ByVal FechaActual As String, ByVal FechaPago As String, ByVal Disponible As Decimal, ByVal Canje As Decimal, ByVal Total As Decimal, ByVal variable1 As Decimal, ByVal moneda As String, ByVal idConexion As Decimal) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_UpdateCuenta
            Return MyBase.Channel.empresa_UpdateCuenta(idLorrinix, Plantilla, DescGeneral, Tipo, NombreCu, Numero, Banco, FechaActual, FechaPago, Disponible, Canje, Total, variable1, moneda, idConexion)
        End Function
        
        ''' <summary>
        ''' Async form of empresa_UpdateCuenta; keep its list aligned with the blocking form and
        ''' with empresa_AddCuentaAsync.
        ''' </summary>
        Public Function empresa_UpdateCuentaAsync(ByVal idLorrinix As String, ByVal Plantilla As String, ByVal DescGeneral As String, ByVal Tipo As String, ByVal NombreCu As String, ByVal Numero As String, ByVal Banco As String, ByVal FechaActual As String, ByVal FechaPago As String, ByVal Disponible As Decimal, ByVal Canje As Decimal, ByVal Total As Decimal, ByVal variable1 As Decimal, ByVal moneda As String, ByVal idConexion As Decimal) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_UpdateCuentaAsync
            Return MyBase.Channel.empresa_UpdateCuentaAsync(idLorrinix, Plantilla, DescGeneral, Tipo, NombreCu, Numero, Banco, FechaActual, FechaPago, Disponible, Canje, Total, variable1, moneda, idConexion)
        End Function
        
        ''' <summary>
        ''' Only idLorrinix and Numero are sent, so any other account detail plays no part in
        ''' choosing what is deleted.
        ''' </summary>
        Public Function empresa_DelCuenta(ByVal idLorrinix As String, ByVal Numero As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_DelCuenta
            ' The reply element is returned as received; this method does not inspect it for
            ' success or failure.
            Return MyBase.Channel.empresa_DelCuenta(idLorrinix, Numero)
        End Function
        
        ''' <summary>
        ''' Sends the same two values as empresa_DelCuenta, idLorrinix then Numero, and returns the
        ''' reply through a Task.
        ''' </summary>
        Public Function empresa_DelCuentaAsync(ByVal idLorrinix As String, ByVal Numero As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_DelCuentaAsync
            Return MyBase.Channel.empresa_DelCuentaAsync(idLorrinix, Numero)
        End Function
        
        ''' <summary>
        ''' Sends only isIdLorrinix and returns the reply element unchanged.
        ''' </summary>
        Public Function empresa_CuentasLineaDetalles(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_CuentasLineaDetalles
            Return MyBase.Channel.empresa_CuentasLineaDetalles(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Async form of empresa_CuentasLineaDetalles.
        ''' </summary>
        Public Function empresa_CuentasLineaDetallesAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_CuentasLineaDetallesAsync
            Return MyBase.Channel.empresa_CuentasLineaDetallesAsync(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Sends only idLorrinix; the reply element is returned without inspection.
        ''' </summary>
        Public Function getDataCredDR(ByVal idLorrinix As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getDataCredDR
            Return MyBase.Channel.getDataCredDR(idLorrinix)
        End Function
        
        ''' <summary>
        ''' Async form of getDataCredDR.
        ''' </summary>
        Public Function getDataCredDRAsync(ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getDataCredDRAsync
            Return MyBase.Channel.getDataCredDRAsync(idLorrinix)
        End Function
        
        ''' <summary>
        ''' fechaI and fechaF are Date values passed as given. Nothing checks that fechaI is not
        ''' after fechaF, so an inverted range reaches the service unchanged. Each Date keeps
        ''' whatever Kind the caller gave it.
        ''' </summary>
        Public Function empresa_Comparativo(ByVal IdLorrinix As String, ByVal IdCuenta As String, ByVal fechaI As Date, ByVal fechaF As Date) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_Comparativo
            Return MyBase.Channel.empresa_Comparativo(IdLorrinix, IdCuenta, fechaI, fechaF)
        End Function
        
        ''' <summary>
        ''' Async form of empresa_Comparativo with IdLorrinix, IdCuenta, fechaI and fechaF in that
        ''' order.
        ''' </summary>
        Public Function empresa_ComparativoAsync(ByVal IdLorrinix As String, ByVal IdCuenta As String, ByVal fechaI As Date, ByVal fechaF As Date) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_ComparativoAsync
            Return MyBase.Channel.empresa_ComparativoAsync(IdLorrinix, IdCuenta, fechaI, fechaF)
        End Function
        
        ''' <summary>
        ''' Ten strings in contract order. isCelular and isCelularRef share a type, as do isNombres
        ''' and isApellidos, so a swap within either pair compiles without warning. isFlagRecibir is
        ''' a string, not a Boolean, so the spelling it must use is left to the service.
        ''' </summary>
        Public Function empresa_AddUsuarioV2(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isEmailUsuario As String, ByVal isNombres As String, ByVal isApellidos As String, ByVal isCelular As String, ByVal isFlagRecibir As String, ByVal isClave As String, ByVal isCCReferencia As String, ByVal isCelularRef As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddUsuarioV2
            Return MyBase.Channel.empresa_AddUsuarioV2(isIdLorrinix, isIdUsuario, isEmailUsuario, isNombres, isApellidos, isCelular, isFlagRecibir, isClave, isCCReferencia, isCelularRef)
        End Function
        
        ''' <summary>
        ''' Async form of empresa_AddUsuarioV2 with the same ten strings.
        ''' </summary>
        Public Function empresa_AddUsuarioV2Async(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isEmailUsuario As String, ByVal isNombres As String, ByVal isApellidos As String, ByVal isCelular As String, ByVal isFlagRecibir As String, ByVal isClave As String, ByVal isCCReferencia As String, ByVal isCelularRef As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddUsuarioV2Async
            Return MyBase.Channel.empresa_AddUsuarioV2Async(isIdLorrinix, isIdUsuario, isEmailUsuario, isNombres, isApellidos, isCelular, isFlagRecibir, isClave, isCCReferencia, isCelularRef)
        End Function
        
        ''' <summary>
        ''' isTDocUsu and isNDocUsu come as a type-then-number pair, followed by isOrigen. All four
        ''' are strings forwarded unchanged.
        ''' </summary>
        Public Function empresa_RecuperarClave(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isOrigen As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_RecuperarClave
            Return MyBase.Channel.empresa_RecuperarClave(isIdLorrinix, isTDocUsu, isNDocUsu, isOrigen)
        End Function
        
        ''' <summary>
        ''' Async form of empresa_RecuperarClave with the same four strings.
        ''' </summary>
        Public Function empresa_RecuperarClaveAsync(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isOrigen As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_RecuperarClaveAsync
            Return MyBase.Channel.empresa_RecuperarClaveAsync(isIdLorrinix, isTDocUsu, isNDocUsu, isOrigen)
        End Function
        
        ''' <summary>
        ''' Twelve parameters, mostly strings. isCtivo is Decimal in fifth place and isFecha is Date
        ''' in ninth, even though they share the is prefix with the strings. Those two types pin
        ''' positional calls, but the strings around them, such as isUbicacion, isNinterno and
        ''' isExtension, can be reordered by mistake without a compile error.
        ''' </summary>
        Public Function empresa_AddArchivoLA(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String, ByVal isNumero As String, ByVal isFecha As Date, ByVal isUbicacion As String, ByVal isNinterno As String, ByVal isExtension As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddArchivoLA
            Return MyBase.Channel.empresa_AddArchivoLA(isIdLorrinix, isIdUsuario, isAcceso, isNProducto, isCtivo, isTipo, isMemo, isNumero, isFecha, isUbicacion, isNinterno, isExtension)
        End Function
        
        ''' <summary>
        ''' Async form of empresa_AddArchivoLA; keep isCtivo fifth and isFecha ninth.
        ''' </summary>
        Public Function empresa_AddArchivoLAAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String, ByVal isNumero As String, ByVal isFecha As Date, ByVal isUbicacion As String, ByVal isNinterno As String, ByVal isExtension As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddArchivoLAAsync
            Return MyBase.Channel.empresa_AddArchivoLAAsync(isIdLorrinix, isIdUsuario, isAcceso, isNProducto, isCtivo, isTipo, isMemo, isNumero, isFecha, isUbicacion, isNinterno, isExtension)
        End Function
        
        ''' <summary>
        ''' This matches empresa_AddArchivoLA except that a TDoc and NDoc pair replaces isIdUsuario.
        ''' Both come right after isIdLorrinix, so keep that order.
        ''' </summary>
        Public Function empresa_AddArchivoPersona(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String, ByVal isNumero As String, ByVal isFecha As Date, ByVal isUbicacion As String, ByVal isNinterno As String, ByVal isExtension As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddArchivoPersona
            ' The extra leading parameter moves isCtivo to sixth place and isFecha to tenth. A
            ' call rewritten from empresa_AddArchivoLA needs every later argument shifted by one.
            Return MyBase.Channel.empresa_AddArchivoPersona(isIdLorrinix, isTDoc, isNDoc, isAcceso, isNProducto, isCtivo, isTipo, isMemo, isNumero, isFecha, isUbicacion, isNinterno, isExtension)
        End Function
        
        ''' <summary>
        ''' Same thirteen parameters as empresa_AddArchivoPersona, with isTDoc and isNDoc right
        ''' after isIdLorrinix.
        ''' </summary>
        Public Function empresa_AddArchivoPersonaAsync(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String, ByVal isNumero As String, ByVal isFecha As Date, ByVal isUbicacion As String, ByVal isNinterno As String, ByVal isExtension As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddArchivoPersonaAsync
            Return MyBase.Channel.empresa_AddArchivoPersonaAsync(isIdLorrinix, isTDoc, isNDoc, isAcceso, isNProducto, isCtivo, isTipo, isMemo, isNumero, isFecha, isUbicacion, isNinterno, isExtension)
        End Function
        
        ''' <summary>
        ''' Seven strings forwarded in order. isIdUsuario and isIdUsuarioRef share a type, as do
        ''' isNombreUsuario and isNombre, so exchanging either pair compiles and sends each value in
        ''' the other's slot.
        ''' </summary>
        Public Function empresa_AdicionarReferencia(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isNombreUsuario As String, ByVal isIdUsuarioRef As String, ByVal isCelUsuario As String, ByVal isNombre As String, ByVal isObsv1 As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AdicionarReferencia
            Return MyBase.Channel.empresa_AdicionarReferencia(isIdLorrinix, isIdUsuario, isNombreUsuario, isIdUsuarioRef, isCelUsuario, isNombre, isObsv1)
        End Function
        
        ''' <summary>
        ''' Async form of empresa_AdicionarReferencia with the same seven strings.
        ''' </summary>
        Public Function empresa_AdicionarReferenciaAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isNombreUsuario As String, ByVal isIdUsuarioRef As String, ByVal isCelUsuario As String, ByVal isNombre As String, ByVal isObsv1 As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AdicionarReferenciaAsync
            Return MyBase.Channel.empresa_AdicionarReferenciaAsync(isIdLorrinix, isIdUsuario, isNombreUsuario, isIdUsuarioRef, isCelUsuario, isNombre, isObsv1)
        End Function
        
        ''' <summary>
        ''' isTipo comes before isIdUsuario here, while empresa_AddUsuarioV2 puts isIdUsuario right
        ''' after isIdLorrinix. Copying argument order from that method would send the type where
        ''' the id is expected.
        ''' </summary>
        Public Function empresa_UpdTipoUsuariov2(ByVal isIdLorrinix As String, ByVal isTipo As String, ByVal isIdUsuario As String, ByVal isPerfil As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_UpdTipoUsuariov2
            Return MyBase.Channel.empresa_UpdTipoUsuariov2(isIdLorrinix, isTipo, isIdUsuario, isPerfil)
        End Function
        
        ''' <summary>
        ''' Async form of empresa_UpdTipoUsuariov2, with isTipo again ahead of isIdUsuario.
        ''' </summary>
        Public Function empresa_UpdTipoUsuariov2Async(ByVal isIdLorrinix As String, ByVal isTipo As String, ByVal isIdUsuario As String, ByVal isPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_UpdTipoUsuariov2Async
            Return MyBase.Channel.empresa_UpdTipoUsuariov2Async(isIdLorrinix, isTipo, isIdUsuario, isPerfil)
        End Function
        
        ''' <summary>
        ''' Mirrors empresa_AdicionarReferencia, with the isTDoc and isNDoc pair in place of
        ''' isIdUsuario, for eight strings. The last five keep the same order as there.
        ''' </summary>
        Public Function empresa_AdicionarReferenciaPersona(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNombreUsuario As String, ByVal isIdUsuarioRef As String, ByVal isCelUsuario As String, ByVal isNombre As String, ByVal isObsv1 As String) As System.Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AdicionarReferenciaPersona
            Return MyBase.Channel.empresa_AdicionarReferenciaPersona(isIdLorrinix, isTDoc, isNDoc, isNombreUsuario, isIdUsuarioRef, isCelUsuario, isNombre, isObsv1)
        End Function
        
        ''' <summary>
        ''' Async form of empresa_AdicionarReferenciaPersona with the same eight strings.
        ''' </summary>
        Public Function empresa_AdicionarReferenciaPersonaAsync(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNombreUsuario As String, ByVal isIdUsuarioRef As String, ByVal isCelUsuario As String, ByVal isNombre As String, ByVal isObsv1 As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AdicionarReferenciaPersonaAsync
            Return MyBase.Channel.empresa_AdicionarReferenciaPersonaAsync(isIdLorrinix, isTDoc, isNDoc, isNombreUsuario, isIdUsuarioRef, isCelUsuario, isNombre, isObsv1)
        End Function
    End Class
End Namespace

Namespace SRVPrestamos
    
    ''' <summary>
    ''' ProcesosEA is a record exchanged with the service. The serializer maps it through the
    ''' DataContract Name and Namespace, so renaming the class leaves the wire name intact, but
    ''' changing either argument breaks matching with the service's contract. IExtensibleDataObject
    ''' keeps unknown members, and INotifyPropertyChanged lets bound views see setter changes.
    ''' DebuggerStepThrough makes the debugger step over its accessors.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ProcesosEA", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute()>  _
    Public Class ProcesosEA
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds members from incoming data that this class does not declare, so they can go back
        ''' out when the object is serialized again. NonSerialized keeps this field out of the
        ''' classic runtime serialization that the Serializable attribute enables.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets classic serialization accept a stream in which this field is absent.
        ''' The data contract serializer instead reads and writes through the DataMember properties
        ''' below.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ArchivoField As String
        
        ''' <summary>
        ''' Integer field that stays 0 when never set or when a reply omits Avance, so 0 cannot be
        ''' told apart from a missing value.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AvanceField As Integer
        
        ''' <summary>
        ''' String fields stay Nothing when unset or missing from a reply, unlike the Integer and
        ''' Date fields, which hold 0 and Date.MinValue.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Data1Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ErrDescField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstadoField As String
        
        ''' <summary>
        ''' Date fields hold Date.MinValue when never set or absent from a reply; that is how an
        ''' unset date shows.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaFinalField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaInicioField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdLorrinixField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdPlantillaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdProcesoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NDocField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NombreArchivoEField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TDocField As String
        
        ''' <summary>
        ''' Second Integer field; like AvanceField it starts at 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoArchivoField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoProcesoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoServicioField As String
        
        ''' <summary>
        ''' Browsable(False) hides this from property grids. Its setter raises no PropertyChanged,
        ''' unlike the DataMember properties; the serializer fills it with unknown members during
        ''' deserialization.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' String setters compare with Object.ReferenceEquals, not text equality. Assigning Nothing
        ''' over Nothing, or the very same instance, raises nothing. A different instance with equal
        ''' text, such as the results of two separate concatenations, replaces the field and raises
        ''' PropertyChanged. The event fires after the field is updated, so handlers read the new
        ''' value.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Archivo() As String
            Get
                Return Me.ArchivoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ArchivoField, value) <> true) Then
                    Me.ArchivoField = value
                    Me.RaisePropertyChanged("Archivo")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Value-type setters compare with Equals, so the test is on the value itself. With Avance
        ''' at 5, setting 5 again changes nothing and raises no event; setting 7 stores 7 and raises
        ''' PropertyChanged with the name Avance.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Avance() As Integer
            Get
                Return Me.AvanceField
            End Get
            Set
                If (Me.AvanceField.Equals(value) <> true) Then
                    Me.AvanceField = value
                    Me.RaisePropertyChanged("Avance")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Same reference test as Archivo. The literal Data1 passed to RaisePropertyChanged must
        ''' match the property name, so a rename must change both.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Data1() As String
            Get
                Return Me.Data1Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.Data1Field, value) <> true) Then
                    Me.Data1Field = value
                    Me.RaisePropertyChanged("Data1")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' These setters also run while the serializer fills a new object. No handler can be
        ''' attached before that object is returned, so deserialization raises no visible change
        ''' notifications.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ErrDesc() As String
            Get
                Return Me.ErrDescField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ErrDescField, value) <> true) Then
                    Me.ErrDescField = value
                    Me.RaisePropertyChanged("ErrDesc")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Estado uses the same reference test, so two separately built strings with identical text
        ''' still raise a change notification.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Estado() As String
            Get
                Return Me.EstadoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EstadoField, value) <> true) Then
                    Me.EstadoField = value
                    Me.RaisePropertyChanged("Estado")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Date.Equals compares ticks and ignores Kind. Setting FechaFinal to a value with equal
        ''' ticks but a different Kind, Local instead of Utc for example, neither stores it nor
        ''' raises PropertyChanged, so the old Kind stays.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FechaFinal() As Date
            Get
                Return Me.FechaFinalField
            End Get
            Set
                If (Me.FechaFinalField.Equals(value) <> true) Then
                    Me.FechaFinalField = value
                    Me.RaisePropertyChanged("FechaFinal")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' FechaInicio uses the same tick comparison. Nothing here checks that it precedes
        ''' FechaFinal.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FechaInicio() As Date
            Get
                Return Me.FechaInicioField
            End Get
            Set
                If (Me.FechaInicioField.Equals(value) <> true) Then
                    Me.FechaInicioField = value
                    Me.RaisePropertyChanged("FechaInicio")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' IdLorrinix, like the other string properties, accepts Nothing and any text without
        ''' validation.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdLorrinix() As String
            Get
                Return Me.IdLorrinixField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IdLorrinixField, value) <> true) Then
                    Me.IdLorrinixField = value
                    Me.RaisePropertyChanged("IdLorrinix")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdPlantilla() As String
            Get
                Return Me.IdPlantillaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IdPlantillaField, value) <> true) Then
                    Me.IdPlantillaField = value
                    Me.RaisePropertyChanged("IdPlantilla")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdProceso() As String
            Get
                Return Me.IdProcesoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IdProcesoField, value) <> true) Then
                    Me.IdProcesoField = value
                    Me.RaisePropertyChanged("IdProceso")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' NDoc and TDoc are set independently and each raises its own notification, so a caller
        ''' updating both sees two events, one per property.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NDoc() As String
            Get
                Return Me.NDocField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NDocField, value) <> true) Then
                    Me.NDocField = value
                    Me.RaisePropertyChanged("NDoc")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NombreArchivoE() As String
            Get
                Return Me.NombreArchivoEField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NombreArchivoEField, value) <> true) Then
                    Me.NombreArchivoEField = value
                    Me.RaisePropertyChanged("NombreArchivoE")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TDoc() As String
            Get
                Return Me.TDocField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TDocField, value) <> true) Then
                    Me.TDocField = value
                    Me.RaisePropertyChanged("TDoc")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' TipoArchivo is an Integer compared by value, so only a different number raises
        ''' PropertyChanged.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoArchivo() As Integer
            Get
                Return Me.TipoArchivoField
            End Get
            Set
                If (Me.TipoArchivoField.Equals(value) <> true) Then
                    Me.TipoArchivoField = value
                    Me.RaisePropertyChanged("TipoArchivo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoProceso() As String
            Get
                Return Me.TipoProcesoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TipoProcesoField, value) <> true) Then
                    Me.TipoProcesoField = value
                    Me.RaisePropertyChanged("TipoProceso")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoServicio() As String
            Get
                Return Me.TipoServicioField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TipoServicioField, value) <> true) Then
                    Me.TipoServicioField = value
                    Me.RaisePropertyChanged("TipoServicio")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' A field-like event. VB's RaiseEvent does nothing when no handler is attached, so the
        ''' setters need no null check before raising it.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected so a derived class can raise the event for its own members. Each call builds a
        ''' fresh PropertyChangedEventArgs with the given name, which is not checked against any
        ''' property, so a misspelled name notifies a member that does not exist.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
