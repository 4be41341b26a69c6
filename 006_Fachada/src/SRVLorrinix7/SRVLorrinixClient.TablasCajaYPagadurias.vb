' Acts as the client-side proxy for a remote service contract covering office lists, several
' reference tables, cash movements, payroll agencies, system users and cause codes. It derives
' from ClientBase, so every member runs through the single channel owned by the instance. A call
' goes from the caller into a member, through MyBase.Channel to the service, and the reply comes
' back as an XElement, a String or a DataSet, depending on the operation. No member keeps its own
' state; the channel's lifetime and faulted state are the only thing calls share. Option Strict
' Off lets callers pass values that need narrowing conversions, so a type mismatch can compile and
' then fail only at run time.
Option Strict Off
Option Explicit On

Imports Motor2
Imports System.Xml.Linq

Namespace SRVLorrinix7
    
    Partial Public Class SRVLorrinixClient
        Inherits System.ServiceModel.ClientBase(Of Fachada.SRVLorrinix7.ISRVLorrinix)
        Implements Fachada.SRVLorrinix7.ISRVLorrinix
        
        ''' <summary>
        ''' This class only relays calls. Each member passes its arguments unchanged and in the same
        ''' order to MyBase.Channel and returns the reply as it arrives, so validation, defaults and
        ''' error handling belong to callers or the service. Each operation comes as a blocking
        ''' method and an Async twin. Both must keep the parameter lists the interface declares,
        ''' because Implements binds each one to an ISRVLorrinix member. The Async form returns the
        ''' channel's Task without awaiting it, so a fault or timeout surfaces only when the caller
        ''' awaits or reads that Task.
        ''' </summary>
        Public Function addOficinasAsync(ByVal idLorrinix As String, ByVal sOficinas As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.addOficinasAsync
            ' ClientBase opens the channel on its first use, so the first call on a new client
            ' also pays for setting up the connection. Every member here goes through this same
            ' channel. Once one call faults it, later calls on the same instance fail too, and the
            ' caller has to abort the client and create a new one.
            Return MyBase.Channel.addOficinasAsync(idLorrinix, sOficinas)
        End Function
        
        Public Function getOficinas(ByVal idLorrinix As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getOficinas
            ' This is the read that pairs with addOficinas and UPDOficinas. Only the id is sent,
            ' and the XElement reply comes back untouched, so the caller does all reading of its
            ' child elements.
            Return MyBase.Channel.getOficinas(idLorrinix)
        End Function
        
        Public Function getOficinasAsync(ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getOficinasAsync
            ' The Task takes no CancellationToken. Once the request is issued, it ends only with a
            ' reply, a fault or the channel's timeout, and dropping the Task does not stop the
            ' call on the service.
            Return MyBase.Channel.getOficinasAsync(idLorrinix)
        End Function
        
        ''' <summary>
        ''' The add and UPD operations share one shape: idLorrinix first, then the whole payload as
        ''' a single string. The payload is passed through verbatim, so its format is whatever the
        ''' service parses; nothing here builds or checks it.
        ''' </summary>
        Public Function UPDOficinas(ByVal idLorrinix As String, ByVal sOficinas As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.UPDOficinas
            ' sOficinas has the same single-string form that addOficinasAsync takes. An add
            ' payload and an update payload travel the same way, so any difference in how they are
            ' handled is decided by the service.
            Return MyBase.Channel.UPDOficinas(idLorrinix, sOficinas)
        End Function
        
        Public Function UPDOficinasAsync(ByVal idLorrinix As String, ByVal sOficinas As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.UPDOficinasAsync
            ' This method needs the same two strings in the same order as UPDOficinas. Change both
            ' together whenever the interface changes, or the Implements clause stops compiling.
            Return MyBase.Channel.UPDOficinasAsync(idLorrinix, sOficinas)
        End Function
        
        Public Function addDTFHistorico(ByVal idLorrinix As String, ByVal sDTFHistorico As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.addDTFHistorico
            ' The DTFHistorico group repeats the Oficinas pattern exactly: add and UPD take the id
            ' plus one payload string, and get takes only the id.
            Return MyBase.Channel.addDTFHistorico(idLorrinix, sDTFHistorico)
        End Function
        
        Public Function addDTFHistoricoAsync(ByVal idLorrinix As String, ByVal sDTFHistorico As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.addDTFHistoricoAsync
            ' sDTFHistorico goes into the Task-based call as it arrives. Any payload error shows
            ' up only when the caller awaits the Task.
            Return MyBase.Channel.addDTFHistoricoAsync(idLorrinix, sDTFHistorico)
        End Function
        
        Public Function getDTFHistorico(ByVal idLorrinix As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getDTFHistorico
            ' This takes only the id, so any narrowing of the history by date or range has to
            ' happen in the reply the caller receives.
            Return MyBase.Channel.getDTFHistorico(idLorrinix)
        End Function
        
        Public Function getDTFHistoricoAsync(ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getDTFHistoricoAsync
            ' This is the Task form of getDTFHistorico, with the same single id argument.
            Return MyBase.Channel.getDTFHistoricoAsync(idLorrinix)
        End Function
        
        Public Function UPDDTFHistorico(ByVal idLorrinix As String, ByVal sDTFHistorico As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.UPDDTFHistorico
            ' An update has the same signature as an add. Calling addDTFHistorico by mistake
            ' compiles and sends the same strings to a different operation.
            Return MyBase.Channel.UPDDTFHistorico(idLorrinix, sDTFHistorico)
        End Function
        
        Public Function UPDDTFHistoricoAsync(ByVal idLorrinix As String, ByVal sDTFHistorico As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.UPDDTFHistoricoAsync
            ' This keeps the two-string order: idLorrinix first, then sDTFHistorico.
            Return MyBase.Channel.UPDDTFHistoricoAsync(idLorrinix, sDTFHistorico)
        End Function
        
        Public Function addUsura(ByVal idLorrinix As String, ByVal sUsura As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.addUsura
            ' sUsura is a plain String, so the compiler cannot check its content. A wrongly built
            ' payload still compiles, and only the service's reply shows the problem.
            Return MyBase.Channel.addUsura(idLorrinix, sUsura)
        End Function
        
        Public Function addUsuraAsync(ByVal idLorrinix As String, ByVal sUsura As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.addUsuraAsync
            ' This forwards the same two strings as addUsura and returns the channel's Task
            ' directly.
            Return MyBase.Channel.addUsuraAsync(idLorrinix, sUsura)
        End Function
        
        Public Function getUsura(ByVal idLorrinix As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getUsura
            ' This lookup takes only the id and returns the service's XElement without change.
            Return MyBase.Channel.getUsura(idLorrinix)
        End Function
        
        Public Function getUsuraAsync(ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getUsuraAsync
            ' This is the Task form of getUsura, with the same single argument.
            Return MyBase.Channel.getUsuraAsync(idLorrinix)
        End Function
        
        Public Function UPDUsura(ByVal idLorrinix As String, ByVal sUsura As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.UPDUsura
            ' This has the same shape as addUsura. Only the method name tells the service whether
            ' the payload is an insert or an update.
            Return MyBase.Channel.UPDUsura(idLorrinix, sUsura)
        End Function
        
        Public Function UPDUsuraAsync(ByVal idLorrinix As String, ByVal sUsura As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.UPDUsuraAsync
            ' Keep the argument order idLorrinix then sUsura, matching UPDUsura.
            Return MyBase.Channel.UPDUsuraAsync(idLorrinix, sUsura)
        End Function
        
        Public Function addPUC(ByVal idLorrinix As String, ByVal sPUC As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.addPUC
            ' sPUC is sent as one string, like the other table payloads. The structured filters
            ' exist only on the read side.
            Return MyBase.Channel.addPUC(idLorrinix, sPUC)
        End Function
        
        Public Function addPUCAsync(ByVal idLorrinix As String, ByVal sPUC As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.addPUCAsync
            ' This forwards the id and the whole sPUC payload unchanged.
            Return MyBase.Channel.addPUCAsync(idLorrinix, sPUC)
        End Function
        
        Public Function getPUC(ByVal idLorrinix As String, ByVal nivel1 As String, ByVal nivel2 As String, ByVal clase As String, ByVal grupo As String, ByVal cuenta As String, ByVal subCuenta As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getPUC
            ' Unlike the other table reads, this one takes six filters after the id: nivel1,
            ' nivel2, clase, grupo, cuenta and subCuenta, all String. Swapping two of them, for
            ' example grupo and cuenta, still compiles and reaches the service as a different
            ' filter. This layer does not decide what an empty or Nothing filter means.
            Return MyBase.Channel.getPUC(idLorrinix, nivel1, nivel2, clase, grupo, cuenta, subCuenta)
        End Function
        
        Public Function getPUCAsync(ByVal idLorrinix As String, ByVal nivel1 As String, ByVal nivel2 As String, ByVal clase As String, ByVal grupo As String, ByVal cuenta As String, ByVal subCuenta As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getPUCAsync
            ' The seven strings go in the same order as in getPUC. When a filter is added to the
            ' interface, both parameter lists and both forwarding calls must change in step.
            Return MyBase.Channel.getPUCAsync(idLorrinix, nivel1, nivel2, clase, grupo, cuenta, subCuenta)
        End Function
        
        Public Function UPDPUC(ByVal idLorrinix As String, ByVal sPUC As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.UPDPUC
            ' Updates send the whole sPUC payload, not the six separate filter values that getPUC
            ' uses.
            Return MyBase.Channel.UPDPUC(idLorrinix, sPUC)
        End Function
        
        Public Function UPDPUCAsync(ByVal idLorrinix As String, ByVal sPUC As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.UPDPUCAsync
            ' This is the Task form of UPDPUC, with the same two strings in the same order.
            Return MyBase.Channel.UPDPUCAsync(idLorrinix, sPUC)
        End Function
        
        Public Function UPDParametros(ByVal idLorrinix As String, ByVal sParamtros As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.UPDParametros
            ' The method names UPDParametros and AddParamtros are spelled differently, and so are
            ' their payload parameters, sParamtros and sParametros. Each name must match its
            ' interface member exactly, so renaming one here without changing the interface breaks
            ' the Implements clause.
            Return MyBase.Channel.UPDParametros(idLorrinix, sParamtros)
        End Function
        
        Public Function UPDParametrosAsync(ByVal idLorrinix As String, ByVal sParamtros As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.UPDParametrosAsync
            ' Named arguments from callers have to use the spelling sParamtros for this pair.
            Return MyBase.Channel.UPDParametrosAsync(idLorrinix, sParamtros)
        End Function
        
        Public Function AddParamtros(ByVal idLorrinix As String, ByVal sParametros As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.AddParamtros
            ' Named arguments from callers have to use the spelling sParametros for this pair,
            ' which differs from the UPD pair.
            Return MyBase.Channel.AddParamtros(idLorrinix, sParametros)
        End Function
        
        Public Function AddParamtrosAsync(ByVal idLorrinix As String, ByVal sParametros As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.AddParamtrosAsync
            ' This forwards the id and the payload unchanged and returns the channel's Task.
            Return MyBase.Channel.AddParamtrosAsync(idLorrinix, sParametros)
        End Function
        
        Public Function FileSystem_lista(ByVal isIdLorrinix As String, ByVal isIdentificador As String, ByVal isTipo As String, ByVal isProducto As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.FileSystem_lista
            ' This takes four String values with the id first: isIdentificador, isTipo and
            ' isProducto follow by position. They all share one type, so the compiler will not
            ' catch a swapped pair.
            Return MyBase.Channel.FileSystem_lista(isIdLorrinix, isIdentificador, isTipo, isProducto)
        End Function
        
        Public Function FileSystem_listaAsync(ByVal isIdLorrinix As String, ByVal isIdentificador As String, ByVal isTipo As String, ByVal isProducto As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.FileSystem_listaAsync
            ' This is the Task form of FileSystem_lista, with the four strings in the same order.
            Return MyBase.Channel.FileSystem_listaAsync(isIdLorrinix, isIdentificador, isTipo, isProducto)
        End Function
        
        ''' <summary>
        ''' Unlike most members, the id comes last here: isAsociado, isTipoA, then isIdLorrinix. All
        ''' three are String, so a call written in the usual id-first order compiles and sends every
        ''' value to the wrong slot. The reply is a plain String, not an XElement.
        ''' </summary>
        Public Function caja_getIdAsociados(ByVal isAsociado As String, ByVal isTipoA As String, ByVal isIdLorrinix As String) As String Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_getIdAsociados
            Return MyBase.Channel.caja_getIdAsociados(isAsociado, isTipoA, isIdLorrinix)
        End Function
        
        Public Function caja_getIdAsociadosAsync(ByVal isAsociado As String, ByVal isTipoA As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_getIdAsociadosAsync
            ' The reply is Task(Of String), matching the String that the blocking form returns.
            ' The arguments keep the same id-last order.
            Return MyBase.Channel.caja_getIdAsociadosAsync(isAsociado, isTipoA, isIdLorrinix)
        End Function
        
        Public Function caja_CRIngresoVentaCargue(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal oNCuenta As Cuenta, ByVal oPrestamo As Prestamos) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_CRIngresoVentaCargue
            ' This takes thirteen arguments. The first eleven match caja_CRIngresoPagoCuota: id,
            ' user, source IP, date, beneficiary, description, category, total, source account and
            ' two data strings. A Cuenta and a Prestamos object follow. Both objects go to the
            ' channel as given, and this method does not replace a Nothing with an empty object.
            Return MyBase.Channel.caja_CRIngresoVentaCargue(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, oNCuenta, oPrestamo)
        End Function
        
        Public Function caja_CRIngresoVentaCargueAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal oNCuenta As Cuenta, ByVal oPrestamo As Prestamos) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_CRIngresoVentaCargueAsync
            ' The two trailing objects are passed by position after isDato2, the same as in the
            ' blocking form.
            Return MyBase.Channel.caja_CRIngresoVentaCargueAsync(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, oNCuenta, oPrestamo)
        End Function
        
        Public Function caja_Transferencia(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal idEmpresaAsociada As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_Transferencia
            ' idTotal is Double while idTasa is Decimal. With Option Strict Off, a Double such as
            ' 1.5 passed for idTasa converts to 1.5D without notice. A String such as "abc"
            ' compiles but throws InvalidCastException at the call, before anything is sent.
            Return MyBase.Channel.caja_Transferencia(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, idEmpresaAsociada)
        End Function
        
        Public Function caja_TransferenciaAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal idEmpresaAsociada As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_TransferenciaAsync
            ' This has fourteen arguments, ending with idEmpresaAsociada, which
            ' caja_TransferenciaM1Async does not take.
            Return MyBase.Channel.caja_TransferenciaAsync(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, idEmpresaAsociada)
        End Function
        
        Public Function caja_TransferenciaM1(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaDestino As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_TransferenciaM1
            ' This differs from caja_Transferencia in two places. The ninth argument is
            ' isCuentaDestino where caja_Transferencia has isCuentaOrigen, and there is no
            ' idEmpresaAsociada, so the list ends at idtrx after thirteen arguments. Code that
            ' switches between the two must give the ninth value its new meaning, not just drop
            ' the last argument.
            Return MyBase.Channel.caja_TransferenciaM1(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaDestino, isDato1, isDato2, idTasa, idtrx)
        End Function
        
        Public Function caja_TransferenciaM1Async(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaDestino As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_TransferenciaM1Async
            ' This is the Task form of caja_TransferenciaM1, and the ninth position is again the
            ' destination account.
            Return MyBase.Channel.caja_TransferenciaM1Async(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaDestino, isDato1, isDato2, idTasa, idtrx)
        End Function
        
        Public Function caja_Administrativo(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal xParametros As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_Administrativo
            ' The Administrativo calls identify the user by isTDocUsu plus isNDocUsu and the
            ' beneficiary by isTDocBen plus isNDocBen. The other caja calls take single
            ' isIdUsuario and isBeneficiario strings instead. After idtrx come isRef2 and
            ' xParametros, for seventeen arguments.
            Return MyBase.Channel.caja_Administrativo(isIdLorrinix, isTDocUsu, isNDocUsu, isIPOrigen, idfecha, isTDocBen, isNDocBen, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, xParametros)
        End Function
        
        Public Function caja_AdministrativoAsync(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal xParametros As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_AdministrativoAsync
            ' This forwards the seventeen arguments in the same positions as caja_Administrativo.
            Return MyBase.Channel.caja_AdministrativoAsync(isIdLorrinix, isTDocUsu, isNDocUsu, isIPOrigen, idfecha, isTDocBen, isNDocBen, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, xParametros)
        End Function
        
        Public Function caja_AdministrativoSolicitud(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioSolicitud As Solicitud, ByVal ibAplicaProceso As Boolean, ByVal xParametros As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_AdministrativoSolicitud
            ' The first sixteen arguments match caja_Administrativo. Then ioSolicitud and
            ' ibAplicaProceso come before xParametros, which stays last. Code converted from a
            ' caja_Administrativo call must put the two new values in before xParametros rather
            ' than add them at the end. With Option Strict Off, a String "True" passed for
            ' ibAplicaProceso converts, while "si" throws InvalidCastException.
            Return MyBase.Channel.caja_AdministrativoSolicitud(isIdLorrinix, isTDocUsu, isNDocUsu, isIPOrigen, idfecha, isTDocBen, isNDocBen, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, ioSolicitud, ibAplicaProceso, xParametros)
        End Function
        
        Public Function caja_AdministrativoSolicitudAsync(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioSolicitud As Solicitud, ByVal ibAplicaProceso As Boolean, ByVal xParametros As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_AdministrativoSolicitudAsync
            ' This forwards nineteen arguments. The Solicitud object goes to the channel as given.
            Return MyBase.Channel.caja_AdministrativoSolicitudAsync(isIdLorrinix, isTDocUsu, isNDocUsu, isIPOrigen, idfecha, isTDocBen, isNDocBen, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, ioSolicitud, ibAplicaProceso, xParametros)
        End Function
        
        Public Function caja_AdministrativoTramite(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal idPrestamo As String, ByVal estado As String, ByVal subestado As String, ByVal xParametros As String, ByVal subestadoAnt As String, ByVal estadoAnt As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_AdministrativoTramite
            ' After the sixteen shared arguments come idPrestamo, estado, subestado, xParametros,
            ' subestadoAnt and estadoAnt. The previous pair is in the reverse order of the current
            ' pair, while getCausalesXEstado takes EstadoAnt before SubEstadoAnt. With current
            ' values E and S and previous values E0 and S0, this call ends E, S, xParametros, S0,
            ' E0, and getCausalesXEstado takes E, S, E0, S0.
            Return MyBase.Channel.caja_AdministrativoTramite(isIdLorrinix, isTDocUsu, isNDocUsu, isIPOrigen, idfecha, isTDocBen, isNDocBen, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, idPrestamo, estado, subestado, xParametros, subestadoAnt, estadoAnt)
        End Function
        
        Public Function caja_AdministrativoTramiteAsync(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal idPrestamo As String, ByVal estado As String, ByVal subestado As String, ByVal xParametros As String, ByVal subestadoAnt As String, ByVal estadoAnt As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_AdministrativoTramiteAsync
            ' This forwards twenty-two arguments, keeping xParametros between subestado and
            ' subestadoAnt, as in the blocking form.
            Return MyBase.Channel.caja_AdministrativoTramiteAsync(isIdLorrinix, isTDocUsu, isNDocUsu, isIPOrigen, idfecha, isTDocBen, isNDocBen, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, idPrestamo, estado, subestado, xParametros, subestadoAnt, estadoAnt)
        End Function
        
        Public Function caja_CRIngresoDesembolso(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isCuentaCredito As String, ByVal isCuentaDestino As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idValorAdicional As Decimal) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_CRIngresoDesembolso
            ' This takes no beneficiary, description, category or total. The accounts come as
            ' isCuentaCredito then isCuentaDestino, and idValorAdicional is Decimal. In
            ' caja_CREgresoDesembolso the credit account comes second, after isCuentaOrigen, so it
            ' sits in a different position in the two calls.
            Return MyBase.Channel.caja_CRIngresoDesembolso(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isCuentaCredito, isCuentaDestino, isDato1, isDato2, idValorAdicional)
        End Function
        
        Public Function caja_CRIngresoDesembolsoAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isCuentaCredito As String, ByVal isCuentaDestino As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idValorAdicional As Decimal) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_CRIngresoDesembolsoAsync
            ' This is the Task form with the same nine arguments. idValorAdicional is still
            ' Decimal.
            Return MyBase.Channel.caja_CRIngresoDesembolsoAsync(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isCuentaCredito, isCuentaDestino, isDato1, isDato2, idValorAdicional)
        End Function
        
        Public Function caja_CREgresoDesembolso(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isCuentaOrigen As String, ByVal isCuentaCredito As String, ByVal isDato1 As String, ByVal isDato2 As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_CREgresoDesembolso
            ' This takes eight arguments, with the credit account in the sixth position after
            ' isCuentaOrigen, and it has no extra value like the ingreso form's idValorAdicional.
            Return MyBase.Channel.caja_CREgresoDesembolso(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isCuentaOrigen, isCuentaCredito, isDato1, isDato2)
        End Function
        
        Public Function caja_CREgresoDesembolsoAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isCuentaOrigen As String, ByVal isCuentaCredito As String, ByVal isDato1 As String, ByVal isDato2 As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_CREgresoDesembolsoAsync
            ' This forwards the eight arguments in the same order as caja_CREgresoDesembolso.
            Return MyBase.Channel.caja_CREgresoDesembolsoAsync(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isCuentaOrigen, isCuentaCredito, isDato1, isDato2)
        End Function
        
        Public Function caja_CRCFPagoCuota(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal isTipo As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_CRCFPagoCuota
            ' The arguments match caja_CRIngresoPagoCuota, with isTipo added at the end, for
            ' twelve in all. isTipo is a free String, and this layer checks none of its values.
            Return MyBase.Channel.caja_CRCFPagoCuota(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, isTipo)
        End Function
        
        Public Function caja_CRCFPagoCuotaAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal isTipo As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_CRCFPagoCuotaAsync
            ' isTipo stays last, after isDato2.
            Return MyBase.Channel.caja_CRCFPagoCuotaAsync(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, isTipo)
        End Function
        
        Public Function caja_CRIngresoPagoCuota(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_CRIngresoPagoCuota
            ' caja_CRIngresoPagoCuota and caja_CREgresoPagoCuota have the same eleven-parameter
            ' signature. Calling one where the other was meant compiles without warning, and only
            ' the method name picks the operation on the service.
            Return MyBase.Channel.caja_CRIngresoPagoCuota(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2)
        End Function
        
        Public Function caja_CRIngresoPagoCuotaAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_CRIngresoPagoCuotaAsync
            ' This is the Task form of the ingreso payment, with the eleven arguments unchanged.
            Return MyBase.Channel.caja_CRIngresoPagoCuotaAsync(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2)
        End Function
        
        Public Function caja_CREgresoPagoCuota(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_CREgresoPagoCuota
            ' This is the same list as the ingreso form. Only the operation name differs.
            Return MyBase.Channel.caja_CREgresoPagoCuota(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2)
        End Function
        
        Public Function caja_CREgresoPagoCuotaAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.caja_CREgresoPagoCuotaAsync
            ' This is the Task form of the egreso payment, with the eleven arguments unchanged.
            Return MyBase.Channel.caja_CREgresoPagoCuotaAsync(isIdLorrinix, isIdUsuario, isIPOrigen, idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2)
        End Function
        
        Public Function empresa_Dinamicas_ContratosxTipo(ByVal idLorrinix As String, ByVal isTipo As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_Dinamicas_ContratosxTipo
            ' isTipo is sent as text, and the service decides which values match contracts.
            Return MyBase.Channel.empresa_Dinamicas_ContratosxTipo(idLorrinix, isTipo)
        End Function
        
        Public Function empresa_Dinamicas_ContratosxTipoAsync(ByVal idLorrinix As String, ByVal isTipo As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_Dinamicas_ContratosxTipoAsync
            ' This is the Task form, with the id first and isTipo second.
            Return MyBase.Channel.empresa_Dinamicas_ContratosxTipoAsync(idLorrinix, isTipo)
        End Function
        
        Public Function empresa_Pagadurias(ByVal idLorrinix As String, ByVal NDoc As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_Pagadurias
            ' This takes NDoc without a TDoc. get_ListaOficinas and the pagaduria calls send the
            ' two values as a pair.
            Return MyBase.Channel.empresa_Pagadurias(idLorrinix, NDoc)
        End Function
        
        Public Function empresa_PagaduriasAsync(ByVal idLorrinix As String, ByVal NDoc As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.empresa_PagaduriasAsync
            ' This is the Task form of empresa_Pagadurias, with the same two strings.
            Return MyBase.Channel.empresa_PagaduriasAsync(idLorrinix, NDoc)
        End Function
        
        ''' <summary>
        ''' pagaduria_UPD takes no idLorrinix. It identifies the agency by tdoc and Ndoc and takes
        ''' idkatios near the end. Here fechanomina and fechanovedad are String, while pagaduria_add
        ''' declares the matching values as Integer, so the same value has to be passed as text here
        ''' and as a number there.
        ''' </summary>
        Public Function pagaduria_UPD(ByVal tdoc As String, ByVal Ndoc As String, ByVal tdoccontacto As String, ByVal ndoccontacto As String, ByVal periodicidad As String, ByVal fechanomina As String, ByVal fechanovedad As String, ByVal proceso As String, ByVal plantilla As String, ByVal nombre As String, ByVal nombrecontacto As String, ByVal idkatios As String, ByVal sSector As String, ByVal sProducto As String) As String Implements Fachada.SRVLorrinix7.ISRVLorrinix.pagaduria_UPD
            ' The reply is a String, not an XElement. This method also lists proceso before
            ' plantilla, while pagaduria_add lists Plantilla before Proceso, so copying values by
            ' position from one call to the other swaps them.
            Return MyBase.Channel.pagaduria_UPD(tdoc, Ndoc, tdoccontacto, ndoccontacto, periodicidad, fechanomina, fechanovedad, proceso, plantilla, nombre, nombrecontacto, idkatios, sSector, sProducto)
        End Function
        
        Public Function pagaduria_UPDAsync(ByVal tdoc As String, ByVal Ndoc As String, ByVal tdoccontacto As String, ByVal ndoccontacto As String, ByVal periodicidad As String, ByVal fechanomina As String, ByVal fechanovedad As String, ByVal proceso As String, ByVal plantilla As String, ByVal nombre As String, ByVal nombrecontacto As String, ByVal idkatios As String, ByVal sSector As String, ByVal sProducto As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVLorrinix7.ISRVLorrinix.pagaduria_UPDAsync
            ' This forwards the fourteen strings in the same order. The reply is Task(Of String).
            Return MyBase.Channel.pagaduria_UPDAsync(tdoc, Ndoc, tdoccontacto, ndoccontacto, periodicidad, fechanomina, fechanovedad, proceso, plantilla, nombre, nombrecontacto, idkatios, sSector, sProducto)
        End Function
        
        Public Function pagaduria_add(ByVal IdLorrinix As String, ByVal TDoc As String, ByVal NDoc As String, ByVal Periodicidad As String, ByVal FechaNomina As Integer, ByVal FechaNovedades As Integer, ByVal Plantilla As String, ByVal Proceso As String, ByVal DIncorporacionLibranza As Integer, ByVal ContactoPrincipal As String, ByVal ContactoNomina As String, ByVal ContactoTesoreria As String, ByVal ContactoNovedades As String, ByVal FechaPTercero As Integer, ByVal FechaCNovedades As Integer, ByVal FechaInconsistencias As Integer, ByVal FechaListadoPagos As Integer, ByVal DVisacionLibranza As String, ByVal OpDescuentoVacaciones As String, ByVal NominaProteccion As String, ByVal NMaxCreditosAsociad As Integer, ByVal PCompraCartera As String, ByVal InfoVLCC As String, ByVal InfoRNCC As String, ByVal Observaciones As String, ByVal NDoccContacto As String, ByVal TDoccContacto As String, ByVal TipoEjecucion As Integer, ByVal Descripcion As String, ByVal CodigoOficina As String, ByVal EmpresasAsociadas As String, ByVal PGContratos As String, ByVal sSector As String, ByVal sProducto As String, ByVal sParamtros As String, ByVal Codigo As String, ByVal PGVariables As String) As String Implements Fachada.SRVLorrinix7.ISRVLorrinix.pagaduria_add
            ' This takes thirty-seven arguments by position, and nine of them are Integer:
            ' FechaNomina, FechaNovedades, DIncorporacionLibranza, FechaPTercero, FechaCNovedades,
            ' FechaInconsistencias, FechaListadoPagos, NMaxCreditosAsociad and TipoEjecucion. With
            ' Option Strict Off, "15" converts to 15 at the call, while "" or "15a" throws
            ' InvalidCastException. The contact document comes as NDoccContacto then
            ' TDoccContacto, the reverse of the agency's TDoc, NDoc order.
            Return MyBase.Channel.pagaduria_add(IdLorrinix, TDoc, NDoc, Periodicidad, FechaNomina, FechaNovedades, Plantilla, Proceso, DIncorporacionLibranza, ContactoPrincipal, ContactoNomina, ContactoTesoreria, ContactoNovedades, FechaPTercero, FechaCNovedades, FechaInconsistencias, FechaListadoPagos, DVisacionLibranza, OpDescuentoVacaciones, NominaProteccion, NMaxCreditosAsociad, PCompraCartera, InfoVLCC, InfoRNCC, Observaciones, NDoccContacto, TDoccContacto, TipoEjecucion, Descripcion, CodigoOficina, EmpresasAsociadas, PGContratos, sSector, sProducto, sParamtros, Codigo, PGVariables)
        End Function
        
        Public Function pagaduria_addAsync(ByVal IdLorrinix As String, ByVal TDoc As String, ByVal NDoc As String, ByVal Periodicidad As String, ByVal FechaNomina As Integer, ByVal FechaNovedades As Integer, ByVal Plantilla As String, ByVal Proceso As String, ByVal DIncorporacionLibranza As Integer, ByVal ContactoPrincipal As String, ByVal ContactoNomina As String, ByVal ContactoTesoreria As String, ByVal ContactoNovedades As String, ByVal FechaPTercero As Integer, ByVal FechaCNovedades As Integer, ByVal FechaInconsistencias As Integer, ByVal FechaListadoPagos As Integer, ByVal DVisacionLibranza As String, ByVal OpDescuentoVacaciones As String, ByVal NominaProteccion As String, ByVal NMaxCreditosAsociad As Integer, ByVal PCompraCartera As String, ByVal InfoVLCC As String, ByVal InfoRNCC As String, ByVal Observaciones As String, ByVal NDoccContacto As String, ByVal TDoccContacto As String, ByVal TipoEjecucion As Integer, ByVal Descripcion As String, ByVal CodigoOficina As String, ByVal EmpresasAsociadas As String, ByVal PGContratos As String, ByVal sSector As String, ByVal sProducto As String, ByVal sParamtros As String, ByVal Codigo As String, ByVal PGVariables As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVLorrinix7.ISRVLorrinix.pagaduria_addAsync
            ' This keeps the same thirty-seven positions as pagaduria_add. A change to one list
            ' has to be made to the other and to the interface.
            Return MyBase.Channel.pagaduria_addAsync(IdLorrinix, TDoc, NDoc, Periodicidad, FechaNomina, FechaNovedades, Plantilla, Proceso, DIncorporacionLibranza, ContactoPrincipal, ContactoNomina, ContactoTesoreria, ContactoNovedades, FechaPTercero, FechaCNovedades, FechaInconsistencias, FechaListadoPagos, DVisacionLibranza, OpDescuentoVacaciones, NominaProteccion, NMaxCreditosAsociad, PCompraCartera, InfoVLCC, InfoRNCC, Observaciones, NDoccContacto, TDoccContacto, TipoEjecucion, Descripcion, CodigoOficina, EmpresasAsociadas, PGContratos, sSector, sProducto, sParamtros, Codigo, PGVariables)
        End Function
        
        Public Function pagaduria_lista(ByVal idLorrinix As String, ByVal Busqueda As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.pagaduria_lista
            ' Busqueda is passed as free text. The service does the matching and returns the
            ' result as an XElement.
            Return MyBase.Channel.pagaduria_lista(idLorrinix, Busqueda)
        End Function
        
        Public Function pagaduria_listaAsync(ByVal idLorrinix As String, ByVal Busqueda As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.pagaduria_listaAsync
            ' This is the Task form, with the id first and Busqueda second.
            Return MyBase.Channel.pagaduria_listaAsync(idLorrinix, Busqueda)
        End Function
        
        Public Function get_PagaduriaBusqueda(ByVal isPagaduria As String, ByVal isIdLorrinix As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_PagaduriaBusqueda
            ' The search value comes first and the id second, the reverse of pagaduria_lista's
            ' idLorrinix, Busqueda order. Both are String, so a call copied from pagaduria_lista
            ' in the same order compiles and sends the id as the search term.
            Return MyBase.Channel.get_PagaduriaBusqueda(isPagaduria, isIdLorrinix)
        End Function
        
        Public Function get_PagaduriaBusquedaAsync(ByVal isPagaduria As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_PagaduriaBusquedaAsync
            ' This keeps the isPagaduria-first order of get_PagaduriaBusqueda.
            Return MyBase.Channel.get_PagaduriaBusquedaAsync(isPagaduria, isIdLorrinix)
        End Function
        
        Public Function getEmpresasPagaduria(ByVal isIdLorrinix As String, ByVal codPagaduria As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getEmpresasPagaduria
            ' The id comes first here, then the agency code.
            Return MyBase.Channel.getEmpresasPagaduria(isIdLorrinix, codPagaduria)
        End Function
        
        Public Function getEmpresasPagaduriaAsync(ByVal isIdLorrinix As String, ByVal codPagaduria As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getEmpresasPagaduriaAsync
            ' This is the Task form, with the id first and codPagaduria second.
            Return MyBase.Channel.getEmpresasPagaduriaAsync(isIdLorrinix, codPagaduria)
        End Function
        
        Public Function get_EmpresasAsociadasPag(ByVal isIdLorrinix As String) As System.Data.DataSet Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_EmpresasAsociadasPag
            ' This returns a System.Data.DataSet rather than an XElement, so callers read tables
            ' and rows. The replies in this class come in three shapes: XElement, String and
            ' DataSet.
            Return MyBase.Channel.get_EmpresasAsociadasPag(isIdLorrinix)
        End Function
        
        Public Function get_EmpresasAsociadasPagAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Data.DataSet) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_EmpresasAsociadasPagAsync
            ' The Task carries the DataSet itself, ready for callers to read once it completes.
            Return MyBase.Channel.get_EmpresasAsociadasPagAsync(isIdLorrinix)
        End Function
        
        Public Function get_PlantillasPagaduria(ByVal isIdLorrinix As String, ByVal isCondicion As String) As System.Data.DataSet Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_PlantillasPagaduria
            ' isCondicion is sent as text, in whatever filter form the service accepts, and the
            ' result comes back as a DataSet.
            Return MyBase.Channel.get_PlantillasPagaduria(isIdLorrinix, isCondicion)
        End Function
        
        Public Function get_PlantillasPagaduriaAsync(ByVal isIdLorrinix As String, ByVal isCondicion As String) As System.Threading.Tasks.Task(Of System.Data.DataSet) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_PlantillasPagaduriaAsync
            ' This is the Task form, with the same two strings.
            Return MyBase.Channel.get_PlantillasPagaduriaAsync(isIdLorrinix, isCondicion)
        End Function
        
        Public Function get_ListaOficinas(ByVal isIdLorrinix As String, ByVal isIdOficina As String, ByVal isTDoc As String, ByVal isNDoc As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ListaOficinas
            ' This takes the id, then an office id, then the TDoc and NDoc pair, all String, so
            ' their positions must be kept.
            Return MyBase.Channel.get_ListaOficinas(isIdLorrinix, isIdOficina, isTDoc, isNDoc)
        End Function
        
        Public Function get_ListaOficinasAsync(ByVal isIdLorrinix As String, ByVal isIdOficina As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_ListaOficinasAsync
            ' This is the Task form of get_ListaOficinas, with the four strings in the same order.
            Return MyBase.Channel.get_ListaOficinasAsync(isIdLorrinix, isIdOficina, isTDoc, isNDoc)
        End Function
        
        Public Function EjecucionComercial(ByVal IdLorrinix As String, ByVal TDoc As String, ByVal NDoc As String, ByVal codOficina As String, ByVal tipoEjecucion As String, ByVal sParametros As String) As String Implements Fachada.SRVLorrinix7.ISRVLorrinix.EjecucionComercial
            ' tipoEjecucion is a String here, while pagaduria_add declares TipoEjecucion as
            ' Integer, so a value of 2 goes as "2" here and as 2 there. The reply is a String.
            Return MyBase.Channel.EjecucionComercial(IdLorrinix, TDoc, NDoc, codOficina, tipoEjecucion, sParametros)
        End Function
        
        Public Function EjecucionComercialAsync(ByVal IdLorrinix As String, ByVal TDoc As String, ByVal NDoc As String, ByVal codOficina As String, ByVal tipoEjecucion As String, ByVal sParametros As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVLorrinix7.ISRVLorrinix.EjecucionComercialAsync
            ' This forwards six strings and returns Task(Of String).
            Return MyBase.Channel.EjecucionComercialAsync(IdLorrinix, TDoc, NDoc, codOficina, tipoEjecucion, sParametros)
        End Function
        
        Public Function Comerciales_lista(ByVal idLorrinix As String, ByVal Busqueda As String, ByVal isIdOficina As String, ByVal bImportaEstado As Boolean) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.Comerciales_lista
            ' bImportaEstado is Boolean. With Option Strict Off, a String such as "False" passed
            ' for it converts, while any text that is not a Boolean throws InvalidCastException at
            ' the call.
            Return MyBase.Channel.Comerciales_lista(idLorrinix, Busqueda, isIdOficina, bImportaEstado)
        End Function
        
        Public Function Comerciales_listaAsync(ByVal idLorrinix As String, ByVal Busqueda As String, ByVal isIdOficina As String, ByVal bImportaEstado As Boolean) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.Comerciales_listaAsync
            ' This is the Task form, with the Boolean last.
            Return MyBase.Channel.Comerciales_listaAsync(idLorrinix, Busqueda, isIdOficina, bImportaEstado)
        End Function
        
        ''' <summary>
        ''' This lookup is keyed by idkatios plus tdoc and ndoc, not by idLorrinix.
        ''' </summary>
        Public Function usuariosSistema_getUsuario(ByVal idkatios As String, ByVal tdoc As String, ByVal ndoc As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.usuariosSistema_getUsuario
            Return MyBase.Channel.usuariosSistema_getUsuario(idkatios, tdoc, ndoc)
        End Function
        
        Public Function usuariosSistema_getUsuarioAsync(ByVal idkatios As String, ByVal tdoc As String, ByVal ndoc As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.usuariosSistema_getUsuarioAsync
            ' This is the Task form, with idkatios, tdoc and ndoc in the same order.
            Return MyBase.Channel.usuariosSistema_getUsuarioAsync(idkatios, tdoc, ndoc)
        End Function
        
        Public Function usuariosSistema_lista(ByVal idLorrinix As String, ByVal Busqueda As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.usuariosSistema_lista
            ' This uses the same idLorrinix, Busqueda pair and order as pagaduria_lista.
            Return MyBase.Channel.usuariosSistema_lista(idLorrinix, Busqueda)
        End Function
        
        Public Function usuariosSistema_listaAsync(ByVal idLorrinix As String, ByVal Busqueda As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.usuariosSistema_listaAsync
            ' This is the Task form of usuariosSistema_lista.
            Return MyBase.Channel.usuariosSistema_listaAsync(idLorrinix, Busqueda)
        End Function
        
        Public Function CRUDUsuariosSistema(ByVal usuSistema As VbusuariosSistema, ByVal tipoOperacion As String, ByVal idLorrinix As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.CRUDUsuariosSistema
            ' The record object comes first, then tipoOperacion as a String, then the id last.
            ' This layer does not check tipoOperacion, so the operation the service performs
            ' depends only on the text sent.
            Return MyBase.Channel.CRUDUsuariosSistema(usuSistema, tipoOperacion, idLorrinix)
        End Function
        
        Public Function CRUDUsuariosSistemaAsync(ByVal usuSistema As VbusuariosSistema, ByVal tipoOperacion As String, ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.CRUDUsuariosSistemaAsync
            ' This forwards the VbusuariosSistema object, the operation text and the id in the
            ' same order.
            Return MyBase.Channel.CRUDUsuariosSistemaAsync(usuSistema, tipoOperacion, idLorrinix)
        End Function
        
        Public Function getCausales(ByVal isIdLorrinix As String) As String Implements Fachada.SRVLorrinix7.ISRVLorrinix.getCausales
            ' This returns a String, while getCausalesXEstado returns an XElement, so the two
            ' cause lookups need different reply handling.
            Return MyBase.Channel.getCausales(isIdLorrinix)
        End Function
        
        Public Function getCausalesAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getCausalesAsync
            ' This is the Task form, whose reply is Task(Of String).
            Return MyBase.Channel.getCausalesAsync(isIdLorrinix)
        End Function
        
        Public Function getCausalesXEstado(ByVal idLorrinix As String, ByVal Estado As String, ByVal SubEstado As String, ByVal EstadoAnt As String, ByVal SubEstadoAnt As String) As Xml.Linq.XElement Implements Fachada.SRVLorrinix7.ISRVLorrinix.getCausalesXEstado
            ' This takes the current state pair before the previous pair, Estado, SubEstado,
            ' EstadoAnt, SubEstadoAnt. caja_AdministrativoTramite orders its previous pair the
            ' other way round.
            Return MyBase.Channel.getCausalesXEstado(idLorrinix, Estado, SubEstado, EstadoAnt, SubEstadoAnt)
        End Function
        
        Public Function getCausalesXEstadoAsync(ByVal idLorrinix As String, ByVal Estado As String, ByVal SubEstado As String, ByVal EstadoAnt As String, ByVal SubEstadoAnt As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement) Implements Fachada.SRVLorrinix7.ISRVLorrinix.getCausalesXEstadoAsync
            ' This is the Task form, with the same five strings in the same order.
            Return MyBase.Channel.getCausalesXEstadoAsync(idLorrinix, Estado, SubEstado, EstadoAnt, SubEstadoAnt)
        End Function
        
        Public Function get_CodigosDane(ByVal idLorrinix As String, ByVal Departamento As String) As System.Data.DataSet Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_CodigosDane
            ' Departamento is the only filter after the id, and the reply is a DataSet.
            Return MyBase.Channel.get_CodigosDane(idLorrinix, Departamento)
        End Function
        
        Public Function get_CodigosDaneAsync(ByVal idLorrinix As String, ByVal Departamento As String) As System.Threading.Tasks.Task(Of System.Data.DataSet) Implements Fachada.SRVLorrinix7.ISRVLorrinix.get_CodigosDaneAsync
            ' This is the Task form, whose reply is Task(Of DataSet).
            Return MyBase.Channel.get_CodigosDaneAsync(idLorrinix, Departamento)
        End Function
        
    End Class
    
End Namespace
