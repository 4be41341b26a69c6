Option Strict On
Option Explicit On


Namespace SRVKatios7
    
    Partial Public Class SRVKatiosClient
        Inherits System.ServiceModel.ClientBase(Of Fachada.SRVKatios7.ISRVKatios)
        Implements Fachada.SRVKatios7.ISRVKatios

        ''' <summary>
        ''' Every member of this class passes its arguments unchanged and in the same order to
        ''' MyBase.Channel, the ISRVKatios channel that ClientBase creates on first access. Nothing
        ''' here validates, retries or catches, so TimeoutException, CommunicationException and
        ''' FaultException reach the caller directly. After a channel failure the client can be left
        ''' Faulted, and every later call on the same instance then fails too; such an instance has
        ''' to be aborted and replaced, not reused.
        ''' </summary>
        Public Function empresa_getPersonaNGeneralXml(ByVal isIdUsuario As String, ByVal isIdKatios As String, ByVal isConsulta As Boolean) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_getPersonaNGeneralXml
            ' The blocking form holds the calling thread until the reply arrives or the binding's
            ' timeout expires. Called from a Windows Forms event handler, the form stops
            ' repainting for that whole time.
            Return MyBase.Channel.empresa_getPersonaNGeneralXml(isIdUsuario, isIdKatios, isConsulta)
        End Function
        
        ''' <summary>
        ''' The Async variants are not Async methods and contain no Await; they return the channel's
        ''' Task as is. A fault during the call surfaces only when the Task is awaited. An exception
        ''' thrown synchronously, while getting the channel or starting the call, escapes from this
        ''' method before any Task exists.
        ''' </summary>
        Public Function empresa_getPersonaNGeneralXmlAsync(ByVal isIdUsuario As String, ByVal isIdKatios As String, ByVal isConsulta As Boolean) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_getPersonaNGeneralXmlAsync
            ' When this Task is awaited from a Windows Forms handler, the continuation runs on the
            ' UI thread by default, so controls can be updated after the Await.
            Return MyBase.Channel.empresa_getPersonaNGeneralXmlAsync(isIdUsuario, isIdKatios, isConsulta)
        End Function
        
        ''' <summary>
        ''' This returns a typed PJuridica, while empresa_getPersonaNGeneralXml returns a raw
        ''' XElement. Callers of the two read results of different shapes.
        ''' </summary>
        Public Function empresa_getPersonaJGeneral(ByVal isIdUsuario As String, ByVal isIdKatios As String, ByVal isConsulta As Boolean) As Fachada.SRVLorrinix7.PJuridica Implements Fachada.SRVKatios7.ISRVKatios.empresa_getPersonaJGeneral
            ' The PJuridica instance comes straight from the channel call and is returned with no
            ' mapping or defaults added here. A caller that needs a property the reply lacked must
            ' check it itself.
            Return MyBase.Channel.empresa_getPersonaJGeneral(isIdUsuario, isIdKatios, isConsulta)
        End Function
        
        ''' <summary>
        ''' Awaiting this Task yields the same PJuridica as the blocking form. Reading Task.Result
        ''' instead blocks the calling thread, and it wraps any fault in an AggregateException
        ''' rather than rethrowing it directly.
        ''' </summary>
        Public Function empresa_getPersonaJGeneralAsync(ByVal isIdUsuario As String, ByVal isIdKatios As String, ByVal isConsulta As Boolean) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.PJuridica) Implements Fachada.SRVKatios7.ISRVKatios.empresa_getPersonaJGeneralAsync
            ' The three arguments keep the order of empresa_getPersonaJGeneral, so a call can move
            ' between the two forms by adding Await and the Async suffix without reordering
            ' anything.
            Return MyBase.Channel.empresa_getPersonaJGeneralAsync(isIdUsuario, isIdKatios, isConsulta)
        End Function
        
        ''' <summary>
        ''' This returns a String rather than an XElement, as getValorCapturaDinamica and
        ''' getCDinamicos also do.
        ''' </summary>
        Public Function empresa_getTipoPersona(ByVal isIdUsuario As String, ByVal isIdKatios As String) As String Implements Fachada.SRVKatios7.ISRVKatios.empresa_getTipoPersona
            ' The String returned by the channel reaches the caller untouched, with no trimming
            ' and no case change. Any comparison the caller makes therefore sees exactly the text
            ' the channel produced.
            Return MyBase.Channel.empresa_getTipoPersona(isIdUsuario, isIdKatios)
        End Function
        
        ''' <summary>
        ''' Unlike empresa_getPersonaJGeneral, this pair takes no isConsulta flag. Only isIdUsuario
        ''' and isIdKatios are sent.
        ''' </summary>
        Public Function empresa_getTipoPersonaAsync(ByVal isIdUsuario As String, ByVal isIdKatios As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVKatios7.ISRVKatios.empresa_getTipoPersonaAsync
            ' Await unwraps the Task(Of String) to the same String the blocking form returns. A
            ' fault surfaces at the Await, not at this line.
            Return MyBase.Channel.empresa_getTipoPersonaAsync(isIdUsuario, isIdKatios)
        End Function
        
        ''' <summary>
        ''' This takes only isIdKatios and returns an XElement. A caller that reads children with
        ''' Element gets Nothing when the reply has no element of that name, so .Value must not be
        ''' read without a check.
        ''' </summary>
        Public Function get_Asociados(ByVal isIdKatios As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.get_Asociados
            ' The single argument goes to the channel as given, so Nothing is forwarded as Nothing
            ' and is not replaced here.
            Return MyBase.Channel.get_Asociados(isIdKatios)
        End Function
        
        ''' <summary>
        ''' Same argument and result as get_Asociados, wrapped in a Task that completes when the
        ''' reply arrives or the call fails.
        ''' </summary>
        Public Function get_AsociadosAsync(ByVal isIdKatios As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.get_AsociadosAsync
            ' The Task is returned as soon as the channel starts the call. Code after this line in
            ' the caller can run before the reply exists.
            Return MyBase.Channel.get_AsociadosAsync(isIdKatios)
        End Function
        
        ''' <summary>
        ''' Unlike most members of this class, isIdKatios comes last here, after sTDoc and sNDoc. A
        ''' call written by copying a neighbour that puts isIdKatios first still compiles, because
        ''' all three are String.
        ''' </summary>
        Public Function get_AsociadoxID(ByVal sTDoc As String, ByVal sNDoc As String, ByVal isIdKatios As String) As Fachada.SRVLorrinix7.Persona Implements Fachada.SRVKatios7.ISRVKatios.get_AsociadoxID
            ' The result is typed as Persona, unlike get_Asociados, which returns raw XElement.
            ' Code that switches between the two reads the data through properties in one case and
            ' XML navigation in the other.
            Return MyBase.Channel.get_AsociadoxID(sTDoc, sNDoc, isIdKatios)
        End Function
        
        ''' <summary>
        ''' The parameters mirror get_AsociadoxID exactly, with isIdKatios still last. Completing
        ''' the returned Task gives the Persona.
        ''' </summary>
        Public Function get_AsociadoxIDAsync(ByVal sTDoc As String, ByVal sNDoc As String, ByVal isIdKatios As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.Persona) Implements Fachada.SRVKatios7.ISRVKatios.get_AsociadoxIDAsync
            ' The arguments pass in declared order, sTDoc then sNDoc then isIdKatios, so the
            ' ordering rule of the blocking form holds here too.
            Return MyBase.Channel.get_AsociadoxIDAsync(sTDoc, sNDoc, isIdKatios)
        End Function
        
        ''' <summary>
        ''' isIdKatios leads, then isTipo comes before the document pair isTDoc and isNDoc, and
        ''' isPerfil closes the list. All five are Strings, so the compiler catches no transposition
        ''' among them.
        ''' </summary>
        Public Function empresa_UpdTipoPersona(ByVal isIdKatios As String, ByVal isTipo As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isPerfil As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_UpdTipoPersona
            ' The XElement reply is returned unparsed. Whatever outcome the channel encodes in it
            ' has to be read by the caller.
            Return MyBase.Channel.empresa_UpdTipoPersona(isIdKatios, isTipo, isTDoc, isNDoc, isPerfil)
        End Function
        
        ''' <summary>
        ''' Same five Strings in the same order as empresa_UpdTipoPersona. The Task completes with
        ''' the XElement reply.
        ''' </summary>
        Public Function empresa_UpdTipoPersonaAsync(ByVal isIdKatios As String, ByVal isTipo As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_UpdTipoPersonaAsync
            ' Arguments are forwarded in declared order with nothing added or dropped.
            Return MyBase.Channel.empresa_UpdTipoPersonaAsync(isIdKatios, isTipo, isTDoc, isNDoc, isPerfil)
        End Function
        
        ''' <summary>
        ''' The record is identified by isIdUsuario here. empresa_DelArchivoPersona identifies it by
        ''' isTDoc and isNDoc instead, and the trailing isAcceso, isNProducto, isCtivo, isTipo,
        ''' isMemo follow the same order in both.
        ''' </summary>
        Public Function empresa_DelArchivo(ByVal isIdKatios As String, ByVal isIdUsuario As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_DelArchivo
            ' isCtivo is Decimal. Under Option Strict an Integer or Long converts to it
            ' implicitly, because that conversion widens, but a Double needs CDec. For example, a
            ' Double holding 0.1 must be passed as CDec(0.1), which gives 0.1D.
            Return MyBase.Channel.empresa_DelArchivo(isIdKatios, isIdUsuario, isAcceso, isNProducto, isCtivo, isTipo, isMemo)
        End Function
        
        ''' <summary>
        ''' The seven parameters and their types match empresa_DelArchivo one for one. Only the
        ''' result is wrapped in a Task.
        ''' </summary>
        Public Function empresa_DelArchivoAsync(ByVal isIdKatios As String, ByVal isIdUsuario As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_DelArchivoAsync
            ' The Decimal isCtivo travels in fifth position here as in the blocking form.
            Return MyBase.Channel.empresa_DelArchivoAsync(isIdKatios, isIdUsuario, isAcceso, isNProducto, isCtivo, isTipo, isMemo)
        End Function
        
        ''' <summary>
        ''' This uses the same trailing parameters as empresa_DelArchivo, but isTDoc and isNDoc
        ''' replace isIdUsuario and sit before isAcceso.
        ''' </summary>
        Public Function empresa_DelArchivoPersona(ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_DelArchivoPersona
            ' The document pair isTDoc, isNDoc occupies positions two and three, the same order
            ' empresa_AddPersona uses. That keeps the pair consistent for callers that already
            ' hold a type and a number.
            Return MyBase.Channel.empresa_DelArchivoPersona(isIdKatios, isTDoc, isNDoc, isAcceso, isNProducto, isCtivo, isTipo, isMemo)
        End Function
        
        ''' <summary>
        ''' The eight parameters, including Decimal isCtivo in sixth position, match
        ''' empresa_DelArchivoPersona.
        ''' </summary>
        Public Function empresa_DelArchivoPersonaAsync(ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_DelArchivoPersonaAsync
            ' The call is forwarded with the same eight arguments in the same order.
            Return MyBase.Channel.empresa_DelArchivoPersonaAsync(isIdKatios, isTDoc, isNDoc, isAcceso, isNProducto, isCtivo, isTipo, isMemo)
        End Function
        
        ''' <summary>
        ''' isIdKatios is the last of four Strings here. Reordering the arguments to match other
        ''' members compiles silently and sends the wrong values.
        ''' </summary>
        Public Function getValorCapturaDinamica(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNAtributo As String, ByVal isIdKatios As String) As String Implements Fachada.SRVKatios7.ISRVKatios.getValorCapturaDinamica
            ' The String result is handed back unchanged. Callers that need a number or a date
            ' from it must convert it themselves, and under Option Strict that conversion has to
            ' be explicit.
            Return MyBase.Channel.getValorCapturaDinamica(isTDoc, isNDoc, isNAtributo, isIdKatios)
        End Function
        
        ''' <summary>
        ''' This keeps isIdKatios as the fourth and last String, like the blocking form. The Task
        ''' yields a String.
        ''' </summary>
        Public Function getValorCapturaDinamicaAsync(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNAtributo As String, ByVal isIdKatios As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVKatios7.ISRVKatios.getValorCapturaDinamicaAsync
            ' Forwarding keeps the declared order isTDoc, isNDoc, isNAtributo, isIdKatios.
            Return MyBase.Channel.getValorCapturaDinamicaAsync(isTDoc, isNDoc, isNAtributo, isIdKatios)
        End Function
        
        ''' <summary>
        ''' Visual Basic identifiers are case-insensitive, so the capital E in Empresa_Perfileslista
        ''' is only spelling. A call written as empresa_Perfileslista binds to this same method.
        ''' </summary>
        Public Function Empresa_Perfileslista(ByVal isIdKatios As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.Empresa_Perfileslista
            ' Only isIdKatios is sent. The result is the channel's XElement unchanged.
            Return MyBase.Channel.Empresa_Perfileslista(isIdKatios)
        End Function
        
        ''' <summary>
        ''' Same single parameter as Empresa_Perfileslista. Await yields the XElement.
        ''' </summary>
        Public Function Empresa_PerfileslistaAsync(ByVal isIdKatios As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.Empresa_PerfileslistaAsync
            ' The Task from the channel is returned without being awaited or wrapped.
            Return MyBase.Channel.Empresa_PerfileslistaAsync(isIdKatios)
        End Function
        
        ''' <summary>
        ''' empresa_AddTercero and empresa_updTercero have identical signatures. isCantEmpleados and
        ''' isVentas are Decimal, and the remaining eight are Strings whose order the compiler
        ''' cannot check.
        ''' </summary>
        Public Function empresa_AddTercero(ByVal isIdKatios As String, ByVal isIdTercero As String, ByVal isNombre As String, ByVal isIdUsuario As String, ByVal isCantEmpleados As Decimal, ByVal isVentas As Decimal, ByVal isRepresentanteLegal As String, ByVal isIdRepresentante As String, ByVal isEmailRepresentante As String, ByVal isActividad As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_AddTercero
            ' isCantEmpleados and isVentas are Decimal. An Integer count passes implicitly because
            ' the conversion widens, while a Double total needs CDec under Option Strict. The
            ' other eight Strings go out in the order shown.
            Return MyBase.Channel.empresa_AddTercero(isIdKatios, isIdTercero, isNombre, isIdUsuario, isCantEmpleados, isVentas, isRepresentanteLegal, isIdRepresentante, isEmailRepresentante, isActividad)
        End Function
        
        ''' <summary>
        ''' The signature is identical to empresa_AddTercero, including the Decimal fifth and sixth
        ''' parameters, apart from the Task result.
        ''' </summary>
        Public Function empresa_AddTerceroAsync(ByVal isIdKatios As String, ByVal isIdTercero As String, ByVal isNombre As String, ByVal isIdUsuario As String, ByVal isCantEmpleados As Decimal, ByVal isVentas As Decimal, ByVal isRepresentanteLegal As String, ByVal isIdRepresentante As String, ByVal isEmailRepresentante As String, ByVal isActividad As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_AddTerceroAsync
            ' The ten arguments are forwarded in declared order.
            Return MyBase.Channel.empresa_AddTerceroAsync(isIdKatios, isIdTercero, isNombre, isIdUsuario, isCantEmpleados, isVentas, isRepresentanteLegal, isIdRepresentante, isEmailRepresentante, isActividad)
        End Function
        
        ''' <summary>
        ''' All ten parameters are String, with addresses and phones interleaved as Dir1, Tel1,
        ''' Dir2, Tel2. Transposing a pair compiles silently.
        ''' </summary>
        Public Function empresa_AddUsuario(ByVal isIdKatios As String, ByVal isIdUsuario As String, ByVal isNombre As String, ByVal isDir1 As String, ByVal isTel1 As String, ByVal isDir2 As String, ByVal isTel2 As String, ByVal isCelular As String, ByVal isEmail As String, ByVal isFax As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_AddUsuario
            ' The ten Strings are forwarded in declared order. An optional contact field left as
            ' Nothing by the caller stays Nothing, because nothing here substitutes a value.
            Return MyBase.Channel.empresa_AddUsuario(isIdKatios, isIdUsuario, isNombre, isDir1, isTel1, isDir2, isTel2, isCelular, isEmail, isFax)
        End Function
        
        ''' <summary>
        ''' This has the same ten String parameters as empresa_AddUsuario, so the Dir/Tel
        ''' interleaving applies here as well.
        ''' </summary>
        Public Function empresa_AddUsuarioAsync(ByVal isIdKatios As String, ByVal isIdUsuario As String, ByVal isNombre As String, ByVal isDir1 As String, ByVal isTel1 As String, ByVal isDir2 As String, ByVal isTel2 As String, ByVal isCelular As String, ByVal isEmail As String, ByVal isFax As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_AddUsuarioAsync
            ' The Task completes with the XElement reply, or with a fault that is raised when it
            ' is awaited.
            Return MyBase.Channel.empresa_AddUsuarioAsync(isIdKatios, isIdUsuario, isNombre, isDir1, isTel1, isDir2, isTel2, isCelular, isEmail, isFax)
        End Function
        
        ''' <summary>
        ''' All six parameters are String, and isTDoc comes before isNDoc. That is the same pair
        ''' order used by empresa_DelArchivoPersona and empresa_CambioClv.
        ''' </summary>
        Public Function empresa_AddPersona(ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNombre As String, ByVal isCelular As String, ByVal isEmail As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_AddPersona
            ' The XElement returned by the channel goes back unchanged.
            Return MyBase.Channel.empresa_AddPersona(isIdKatios, isTDoc, isNDoc, isNombre, isCelular, isEmail)
        End Function
        
        ''' <summary>
        ''' The six Strings match empresa_AddPersona in order and meaning.
        ''' </summary>
        Public Function empresa_AddPersonaAsync(ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNombre As String, ByVal isCelular As String, ByVal isEmail As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_AddPersonaAsync
            ' Forwarded unchanged, and the Task is returned before the reply arrives.
            Return MyBase.Channel.empresa_AddPersonaAsync(isIdKatios, isTDoc, isNDoc, isNombre, isCelular, isEmail)
        End Function
        
        ''' <summary>
        ''' Because this matches empresa_AddTercero parameter for parameter, switching a call
        ''' between add and update is a change to the method name alone, which the compiler accepts
        ''' either way.
        ''' </summary>
        Public Function empresa_updTercero(ByVal isIdKatios As String, ByVal isIdTercero As String, ByVal isNombre As String, ByVal isIdUsuario As String, ByVal isCantEmpleados As Decimal, ByVal isVentas As Decimal, ByVal isRepresentanteLegal As String, ByVal isIdRepresentante As String, ByVal isEmailRepresentante As String, ByVal isActividad As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_updTercero
            ' Arguments pass through in declared order. Decimal isCantEmpleados and isVentas keep
            ' positions five and six.
            Return MyBase.Channel.empresa_updTercero(isIdKatios, isIdTercero, isNombre, isIdUsuario, isCantEmpleados, isVentas, isRepresentanteLegal, isIdRepresentante, isEmailRepresentante, isActividad)
        End Function
        
        ''' <summary>
        ''' Same ten parameters as empresa_updTercero. Await yields the XElement.
        ''' </summary>
        Public Function empresa_updTerceroAsync(ByVal isIdKatios As String, ByVal isIdTercero As String, ByVal isNombre As String, ByVal isIdUsuario As String, ByVal isCantEmpleados As Decimal, ByVal isVentas As Decimal, ByVal isRepresentanteLegal As String, ByVal isIdRepresentante As String, ByVal isEmailRepresentante As String, ByVal isActividad As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_updTerceroAsync
            ' The channel's Task is returned directly.
            Return MyBase.Channel.empresa_updTerceroAsync(isIdKatios, isIdTercero, isNombre, isIdUsuario, isCantEmpleados, isVentas, isRepresentanteLegal, isIdRepresentante, isEmailRepresentante, isActividad)
        End Function
        
        ''' <summary>
        ''' The parameter is named idKatios here, not isIdKatios. Positional calls are unaffected,
        ''' but a named-argument call written as isIdKatios:= fails to compile against this method,
        ''' and idKatios:= is required.
        ''' </summary>
        Public Function get_prestamos(ByVal idKatios As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.get_prestamos
            ' The single String is forwarded unchanged.
            Return MyBase.Channel.get_prestamos(idKatios)
        End Function
        
        ''' <summary>
        ''' Like get_prestamos, the parameter name is idKatios, which matters only for
        ''' named-argument calls.
        ''' </summary>
        Public Function get_prestamosAsync(ByVal idKatios As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.get_prestamosAsync
            ' The channel's Task is returned without being awaited.
            Return MyBase.Channel.get_prestamosAsync(idKatios)
        End Function
        
        ''' <summary>
        ''' isEstado and isEstadoA are adjacent Strings, so exchanging them compiles. idKatios again
        ''' lacks the is prefix used by most members.
        ''' </summary>
        Public Function get_prestamosDetalle(ByVal idKatios As String, ByVal isDescripcion As String, ByVal isEstado As String, ByVal isEstadoA As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.get_prestamosDetalle
            ' The four arguments are forwarded in the order idKatios, isDescripcion, isEstado,
            ' isEstadoA.
            Return MyBase.Channel.get_prestamosDetalle(idKatios, isDescripcion, isEstado, isEstadoA)
        End Function
        
        ''' <summary>
        ''' Same four Strings as get_prestamosDetalle. The Task yields the XElement.
        ''' </summary>
        Public Function get_prestamosDetalleAsync(ByVal idKatios As String, ByVal isDescripcion As String, ByVal isEstado As String, ByVal isEstadoA As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.get_prestamosDetalleAsync
            ' Forwarded in declared order.
            Return MyBase.Channel.get_prestamosDetalleAsync(idKatios, isDescripcion, isEstado, isEstadoA)
        End Function
        
        ''' <summary>
        ''' All 27 parameters are String, including every ...I/...F pair, so Option Strict does no
        ''' type checking here. A swapped pair or an argument shifted by one position still
        ''' compiles, and any number or date goes out in whatever text form the caller builds.
        ''' </summary>
        Public Function getPrestamosAvanzado(ByVal idkatios As String, ByVal sCompania As String, ByVal sFondeador As String, ByVal sNPagaduria As String, ByVal sTPagaduria As String, ByVal sOficina As String, ByVal sComercial As String, ByVal valorI As String, ByVal valorF As String, ByVal plazoI As String, ByVal plazoF As String, ByVal cuotasPI As String, ByVal cuotasPF As String, ByVal cuotasPPI As String, ByVal cuotasPPF As String, ByVal fCreacionI As String, ByVal fcreacionf As String, ByVal fDesembolsoI As String, ByVal fDesembolsoF As String, ByVal fPagoI As String, ByVal fPagoF As String, ByVal sTipoProd As String, ByVal sEstado As String, ByVal sCalI As String, ByVal sCalF As String, ByVal sValPI As String, ByVal sValPF As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.getPrestamosAvanzado
            ' Named arguments make a call of this size easier to check. Visual Basic matches them
            ' without regard to case, so fCreacionI:= and fcreacionf:= both work as written. A
            ' Decimal turned into one of these Strings with CStr or ToString follows the current
            ' culture, so 1.5D can become the text 1,5 under a culture that uses a comma
            ' separator.
            Return MyBase.Channel.getPrestamosAvanzado(idkatios, sCompania, sFondeador, sNPagaduria, sTPagaduria, sOficina, sComercial, valorI, valorF, plazoI, plazoF, cuotasPI, cuotasPF, cuotasPPI, cuotasPPF, fCreacionI, fcreacionf, fDesembolsoI, fDesembolsoF, fPagoI, fPagoF, sTipoProd, sEstado, sCalI, sCalF, sValPI, sValPF)
        End Function
        
        ''' <summary>
        ''' The parameter list must stay identical to the blocking form and to the ISRVKatios member
        ''' named in Implements, or the class no longer compiles. A new filter therefore goes into
        ''' all three in the same position.
        ''' </summary>
        Public Function getPrestamosAvanzadoAsync(ByVal idkatios As String, ByVal sCompania As String, ByVal sFondeador As String, ByVal sNPagaduria As String, ByVal sTPagaduria As String, ByVal sOficina As String, ByVal sComercial As String, ByVal valorI As String, ByVal valorF As String, ByVal plazoI As String, ByVal plazoF As String, ByVal cuotasPI As String, ByVal cuotasPF As String, ByVal cuotasPPI As String, ByVal cuotasPPF As String, ByVal fCreacionI As String, ByVal fcreacionf As String, ByVal fDesembolsoI As String, ByVal fDesembolsoF As String, ByVal fPagoI As String, ByVal fPagoF As String, ByVal sTipoProd As String, ByVal sEstado As String, ByVal sCalI As String, ByVal sCalF As String, ByVal sValPI As String, ByVal sValPF As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.getPrestamosAvanzadoAsync
            ' The 27 arguments are forwarded in the same order as getPrestamosAvanzado, and the
            ' result is the channel's Task unchanged.
            Return MyBase.Channel.getPrestamosAvanzadoAsync(idkatios, sCompania, sFondeador, sNPagaduria, sTPagaduria, sOficina, sComercial, valorI, valorF, plazoI, plazoF, cuotasPI, cuotasPF, cuotasPPI, cuotasPPF, fCreacionI, fcreacionf, fDesembolsoI, fDesembolsoF, fPagoI, fPagoF, sTipoProd, sEstado, sCalI, sCalF, sValPI, sValPF)
        End Function
        
        ''' <summary>
        ''' All eight parameters are String. The sixth is spelled isCIUDocumento here and
        ''' isCiuDocumento in empresa_AddPersonaFondo. Because identifiers are case-insensitive, a
        ''' named argument written either way matches both methods.
        ''' </summary>
        Public Function empresa_AddFondo(ByVal isIdKatios As String, ByVal isIdUsuario As String, ByVal isNombres As String, ByVal isApellidos As String, ByVal isCelular As String, ByVal isDocumento As String, ByVal isCIUDocumento As String, ByVal isTipoFondo As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_AddFondo
            ' The eight Strings are forwarded in declared order.
            Return MyBase.Channel.empresa_AddFondo(isIdKatios, isIdUsuario, isNombres, isApellidos, isCelular, isDocumento, isCIUDocumento, isTipoFondo)
        End Function
        
        ''' <summary>
        ''' Same eight Strings as empresa_AddFondo. The Task yields the XElement.
        ''' </summary>
        Public Function empresa_AddFondoAsync(ByVal isIdKatios As String, ByVal isIdUsuario As String, ByVal isNombres As String, ByVal isApellidos As String, ByVal isCelular As String, ByVal isDocumento As String, ByVal isCIUDocumento As String, ByVal isTipoFondo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_AddFondoAsync
            ' The channel's Task is returned directly.
            Return MyBase.Channel.empresa_AddFondoAsync(isIdKatios, isIdUsuario, isNombres, isApellidos, isCelular, isDocumento, isCIUDocumento, isTipoFondo)
        End Function
        
        ''' <summary>
        ''' There are 19 positional parameters, and ibExistePersona is the only Boolean, at position
        ''' 14 between sexo and nombre1. isFechaNacimiento is a String, so its format is set by the
        ''' caller. isNombres/isApellidos and nombre1 through apellido2 are all sent as given, and
        ''' nothing here makes them agree.
        ''' </summary>
        Public Function empresa_AddPersonaFondo(ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNdoc As String, ByVal isNombres As String, ByVal isApellidos As String, ByVal isCelular As String, ByVal isDocumento As String, ByVal isFechaNacimiento As String, ByVal isTipoFondo As String, ByVal isCiuDocumento As String, ByVal isTDocConyuge As String, ByVal isNDocConyuge As String, ByVal sexo As String, ByVal ibExistePersona As Boolean, ByVal nombre1 As String, ByVal nombre2 As String, ByVal apellido1 As String, ByVal apellido2 As String, ByVal codigo As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_AddPersonaFondo
            ' ibExistePersona is Boolean, so under Option Strict an Integer flag must go through
            ' CBool. Any nonzero value becomes True, so CBool(2) and CBool(-1) both send True, and
            ' only 0 sends False.
            Return MyBase.Channel.empresa_AddPersonaFondo(isIdKatios, isTDoc, isNdoc, isNombres, isApellidos, isCelular, isDocumento, isFechaNacimiento, isTipoFondo, isCiuDocumento, isTDocConyuge, isNDocConyuge, sexo, ibExistePersona, nombre1, nombre2, apellido1, apellido2, codigo)
        End Function
        
        ''' <summary>
        ''' The 19 parameters match empresa_AddPersonaFondo, with the Boolean still at position 14.
        ''' </summary>
        Public Function empresa_AddPersonaFondoAsync(ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNdoc As String, ByVal isNombres As String, ByVal isApellidos As String, ByVal isCelular As String, ByVal isDocumento As String, ByVal isFechaNacimiento As String, ByVal isTipoFondo As String, ByVal isCiuDocumento As String, ByVal isTDocConyuge As String, ByVal isNDocConyuge As String, ByVal sexo As String, ByVal ibExistePersona As Boolean, ByVal nombre1 As String, ByVal nombre2 As String, ByVal apellido1 As String, ByVal apellido2 As String, ByVal codigo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_AddPersonaFondoAsync
            ' Forwarded in declared order. The Task is returned before the reply arrives.
            Return MyBase.Channel.empresa_AddPersonaFondoAsync(isIdKatios, isTDoc, isNdoc, isNombres, isApellidos, isCelular, isDocumento, isFechaNacimiento, isTipoFondo, isCiuDocumento, isTDocConyuge, isNDocConyuge, sexo, ibExistePersona, nombre1, nombre2, apellido1, apellido2, codigo)
        End Function
        
        ''' <summary>
        ''' isNivel is a String. Under Option Strict an Integer level does not convert implicitly,
        ''' so it must be passed as CStr(level) or level.ToString().
        ''' </summary>
        Public Function empresa_AddPerfil(ByVal isIdKatios As String, ByVal isNomPerfil As String, ByVal isNivel As String, ByVal isAut1 As String, ByVal isAut2 As String, ByVal isTipoPerfil As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_AddPerfil
            ' The six Strings are forwarded unchanged.
            Return MyBase.Channel.empresa_AddPerfil(isIdKatios, isNomPerfil, isNivel, isAut1, isAut2, isTipoPerfil)
        End Function
        
        ''' <summary>
        ''' Same parameters as empresa_AddPerfil. Await yields the XElement.
        ''' </summary>
        Public Function empresa_AddPerfilAsync(ByVal isIdKatios As String, ByVal isNomPerfil As String, ByVal isNivel As String, ByVal isAut1 As String, ByVal isAut2 As String, ByVal isTipoPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_AddPerfilAsync
            ' The channel's Task is returned without being awaited.
            Return MyBase.Channel.empresa_AddPerfilAsync(isIdKatios, isNomPerfil, isNivel, isAut1, isAut2, isTipoPerfil)
        End Function
        
        ''' <summary>
        ''' isNomAnt comes before isNomNew. Both are Strings, so passing them reversed compiles and
        ''' sends the names the other way round.
        ''' </summary>
        Public Function updateFileSystem(ByVal isIdKatios As String, ByVal isNomAnt As String, ByVal isNomNew As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.updateFileSystem
            ' The three Strings are forwarded in the order isIdKatios, isNomAnt, isNomNew.
            Return MyBase.Channel.updateFileSystem(isIdKatios, isNomAnt, isNomNew)
        End Function
        
        ''' <summary>
        ''' This keeps isNomAnt ahead of isNomNew, as in updateFileSystem.
        ''' </summary>
        Public Function updateFileSystemAsync(ByVal isIdKatios As String, ByVal isNomAnt As String, ByVal isNomNew As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.updateFileSystemAsync
            ' Forwarded unchanged. The Task completes with the XElement reply.
            Return MyBase.Channel.updateFileSystemAsync(isIdKatios, isNomAnt, isNomNew)
        End Function
        
        ''' <summary>
        ''' This is the parameter list of empresa_AddPerfil with ixPerfil appended last. Add and
        ''' update calls differ only in that final argument.
        ''' </summary>
        Public Function empresa_updPerfil(ByVal isIdKatios As String, ByVal isNomPerfil As String, ByVal isNivel As String, ByVal isAut1 As String, ByVal isAut2 As String, ByVal isTipoPerfil As String, ByVal ixPerfil As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_updPerfil
            ' ixPerfil is forwarded last, after the six arguments that empresa_AddPerfil also
            ' takes.
            Return MyBase.Channel.empresa_updPerfil(isIdKatios, isNomPerfil, isNivel, isAut1, isAut2, isTipoPerfil, ixPerfil)
        End Function
        
        ''' <summary>
        ''' Same seven Strings as empresa_updPerfil, with ixPerfil last.
        ''' </summary>
        Public Function empresa_updPerfilAsync(ByVal isIdKatios As String, ByVal isNomPerfil As String, ByVal isNivel As String, ByVal isAut1 As String, ByVal isAut2 As String, ByVal isTipoPerfil As String, ByVal ixPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_updPerfilAsync
            ' The channel's Task is returned directly.
            Return MyBase.Channel.empresa_updPerfilAsync(isIdKatios, isNomPerfil, isNivel, isAut1, isAut2, isTipoPerfil, ixPerfil)
        End Function
        
        ''' <summary>
        ''' NombreP comes before isIdKatios. Both are String, so a reversed call compiles.
        ''' </summary>
        Public Function getCDinamicos(ByVal NombreP As String, ByVal isIdKatios As String) As String Implements Fachada.SRVKatios7.ISRVKatios.getCDinamicos
            ' The String reply is returned unchanged. This is one of three members whose result is
            ' a String rather than XML.
            Return MyBase.Channel.getCDinamicos(NombreP, isIdKatios)
        End Function
        
        ''' <summary>
        ''' The parameters are NombreP then isIdKatios, as in getCDinamicos. The Task yields a
        ''' String.
        ''' </summary>
        Public Function getCDinamicosAsync(ByVal NombreP As String, ByVal isIdKatios As String) As System.Threading.Tasks.Task(Of String) Implements Fachada.SRVKatios7.ISRVKatios.getCDinamicosAsync
            ' Forwarded in declared order.
            Return MyBase.Channel.getCDinamicosAsync(NombreP, isIdKatios)
        End Function
        
        ''' <summary>
        ''' There are 26 positional parameters mixing String, Decimal and Integer. isCtivo is String
        ''' here, while empresa_DelArchivo takes isCtivo as Decimal and empresa_GetCtivoxProducto
        ''' returns Decimal, so under Option Strict a value read from one needs an explicit
        ''' conversion before it goes to another. idAdminIncluido is an Integer, not a Boolean.
        ''' </summary>
        Public Function empresa_AddProducto(ByVal isIdKatios As String, ByVal isNombre As String, ByVal isTipo As String, ByVal isCtivo As String, ByVal isMora As Decimal, ByVal isObserv1 As String, ByVal isObserv2 As String, ByVal isCtaIntCorrientes As String, ByVal isCtaIntMora As String, ByVal isCtaSeguro As String, ByVal isCtaOtros As String, ByVal isDocumentos As String, ByVal isCapturas As String, ByVal isEmail As String, ByVal isLinea As String, ByVal isIDAdministrativo As String, ByVal isClasificacion As String, ByVal isCExtras As String, ByVal idSEGFactor As Decimal, ByVal isSEGTApl As String, ByVal idICorrientes As Decimal, ByVal iiFAdministrativos As Integer, ByVal idPorcAdmin As Decimal, ByVal idValorAdmin As Decimal, ByVal idAdminIncluido As Integer, ByVal cDinamicas As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_AddProducto
            ' idAdminIncluido and iiFAdministrativos are Integer. Converting a Boolean with CInt
            ' gives -1 for True in Visual Basic, not 1, so CInt(True) sends -1.
            Return MyBase.Channel.empresa_AddProducto(isIdKatios, isNombre, isTipo, isCtivo, isMora, isObserv1, isObserv2, isCtaIntCorrientes, isCtaIntMora, isCtaSeguro, isCtaOtros, isDocumentos, isCapturas, isEmail, isLinea, isIDAdministrativo, isClasificacion, isCExtras, idSEGFactor, isSEGTApl, idICorrientes, iiFAdministrativos, idPorcAdmin, idValorAdmin, idAdminIncluido, cDinamicas)
        End Function
        
        ''' <summary>
        ''' The 26 parameters match empresa_AddProducto, with the same String, Decimal and Integer
        ''' positions.
        ''' </summary>
        Public Function empresa_AddProductoAsync(ByVal isIdKatios As String, ByVal isNombre As String, ByVal isTipo As String, ByVal isCtivo As String, ByVal isMora As Decimal, ByVal isObserv1 As String, ByVal isObserv2 As String, ByVal isCtaIntCorrientes As String, ByVal isCtaIntMora As String, ByVal isCtaSeguro As String, ByVal isCtaOtros As String, ByVal isDocumentos As String, ByVal isCapturas As String, ByVal isEmail As String, ByVal isLinea As String, ByVal isIDAdministrativo As String, ByVal isClasificacion As String, ByVal isCExtras As String, ByVal idSEGFactor As Decimal, ByVal isSEGTApl As String, ByVal idICorrientes As Decimal, ByVal iiFAdministrativos As Integer, ByVal idPorcAdmin As Decimal, ByVal idValorAdmin As Decimal, ByVal idAdminIncluido As Integer, ByVal cDinamicas As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_AddProductoAsync
            ' Forwarded in declared order. The Task is returned as is.
            Return MyBase.Channel.empresa_AddProductoAsync(isIdKatios, isNombre, isTipo, isCtivo, isMora, isObserv1, isObserv2, isCtaIntCorrientes, isCtaIntMora, isCtaSeguro, isCtaOtros, isDocumentos, isCapturas, isEmail, isLinea, isIDAdministrativo, isClasificacion, isCExtras, idSEGFactor, isSEGTApl, idICorrientes, iiFAdministrativos, idPorcAdmin, idValorAdmin, idAdminIncluido, cDinamicas)
        End Function
        
        ''' <summary>
        ''' This takes the same types in the same order as empresa_AddProducto. Its sixteenth
        ''' parameter is named isIUAdministrativo where the add form has isIDAdministrativo. Only
        ''' the position reaches the channel call, so the name difference has no effect on what is
        ''' sent.
        ''' </summary>
        Public Function empresa_updProducto(ByVal isIdKatios As String, ByVal isNombre As String, ByVal isTipo As String, ByVal isCtivo As String, ByVal isMora As Decimal, ByVal isObserv1 As String, ByVal isObserv2 As String, ByVal isCtaIntCorrientes As String, ByVal isCtaIntMora As String, ByVal isCtaSeguro As String, ByVal isCtaOtros As String, ByVal isDocumentos As String, ByVal isCapturas As String, ByVal isEmail As String, ByVal isLinea As String, ByVal isIUAdministrativo As String, ByVal isClasificacion As String, ByVal isCExtras As String, ByVal idSEGFactor As Decimal, ByVal isSEGTApl As String, ByVal idICorrientes As Decimal, ByVal iiFAdministrativos As Integer, ByVal idPorcAdmin As Decimal, ByVal idValorAdmin As Decimal, ByVal idAdminIncluido As Integer, ByVal cDinamicas As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_updProducto
            ' All 26 arguments are forwarded positionally. The Decimal and Integer parameters sit
            ' in the same places as in empresa_AddProducto, so the conversions needed there apply
            ' here as well.
            Return MyBase.Channel.empresa_updProducto(isIdKatios, isNombre, isTipo, isCtivo, isMora, isObserv1, isObserv2, isCtaIntCorrientes, isCtaIntMora, isCtaSeguro, isCtaOtros, isDocumentos, isCapturas, isEmail, isLinea, isIUAdministrativo, isClasificacion, isCExtras, idSEGFactor, isSEGTApl, idICorrientes, iiFAdministrativos, idPorcAdmin, idValorAdmin, idAdminIncluido, cDinamicas)
        End Function
        
        ''' <summary>
        ''' The parameter list is identical to empresa_updProducto, including the name
        ''' isIUAdministrativo.
        ''' </summary>
        Public Function empresa_updProductoAsync(ByVal isIdKatios As String, ByVal isNombre As String, ByVal isTipo As String, ByVal isCtivo As String, ByVal isMora As Decimal, ByVal isObserv1 As String, ByVal isObserv2 As String, ByVal isCtaIntCorrientes As String, ByVal isCtaIntMora As String, ByVal isCtaSeguro As String, ByVal isCtaOtros As String, ByVal isDocumentos As String, ByVal isCapturas As String, ByVal isEmail As String, ByVal isLinea As String, ByVal isIUAdministrativo As String, ByVal isClasificacion As String, ByVal isCExtras As String, ByVal idSEGFactor As Decimal, ByVal isSEGTApl As String, ByVal idICorrientes As Decimal, ByVal iiFAdministrativos As Integer, ByVal idPorcAdmin As Decimal, ByVal idValorAdmin As Decimal, ByVal idAdminIncluido As Integer, ByVal cDinamicas As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_updProductoAsync
            ' The channel's Task is returned without being awaited.
            Return MyBase.Channel.empresa_updProductoAsync(isIdKatios, isNombre, isTipo, isCtivo, isMora, isObserv1, isObserv2, isCtaIntCorrientes, isCtaIntMora, isCtaSeguro, isCtaOtros, isDocumentos, isCapturas, isEmail, isLinea, isIUAdministrativo, isClasificacion, isCExtras, idSEGFactor, isSEGTApl, idICorrientes, iiFAdministrativos, idPorcAdmin, idValorAdmin, idAdminIncluido, cDinamicas)
        End Function
        
        ''' <summary>
        ''' ixConfig is a single String forwarded without parsing. This method never calls
        ''' empresa_UPDConfiguracionV2.
        ''' </summary>
        Public Function empresa_UPDConfiguracion(ByVal isIdKatios As String, ByVal ixConfig As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_UPDConfiguracion
            ' Only isIdKatios and ixConfig are sent.
            Return MyBase.Channel.empresa_UPDConfiguracion(isIdKatios, ixConfig)
        End Function
        
        ''' <summary>
        ''' Same two Strings as empresa_UPDConfiguracion. The Task yields the XElement.
        ''' </summary>
        Public Function empresa_UPDConfiguracionAsync(ByVal isIdKatios As String, ByVal ixConfig As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_UPDConfiguracionAsync
            ' Forwarded unchanged.
            Return MyBase.Channel.empresa_UPDConfiguracionAsync(isIdKatios, ixConfig)
        End Function
        
        ''' <summary>
        ''' The result is a Decimal, a value type, so this call either returns a number or throws.
        ''' It cannot signal an absent product with Nothing.
        ''' </summary>
        Public Function empresa_GetCtivoxProducto(ByVal isIdKatios As String, ByVal isNombre As String) As Decimal Implements Fachada.SRVKatios7.ISRVKatios.empresa_GetCtivoxProducto
            ' Passing this Decimal on to empresa_AddProducto, whose isCtivo is String, needs CStr
            ' or ToString. That text follows the current culture's decimal separator.
            Return MyBase.Channel.empresa_GetCtivoxProducto(isIdKatios, isNombre)
        End Function
        
        ''' <summary>
        ''' Await yields a Decimal. Reading Task.Result blocks the thread and wraps faults in
        ''' AggregateException.
        ''' </summary>
        Public Function empresa_GetCtivoxProductoAsync(ByVal isIdKatios As String, ByVal isNombre As String) As System.Threading.Tasks.Task(Of Decimal) Implements Fachada.SRVKatios7.ISRVKatios.empresa_GetCtivoxProductoAsync
            ' The channel's Task(Of Decimal) is returned directly.
            Return MyBase.Channel.empresa_GetCtivoxProductoAsync(isIdKatios, isNombre)
        End Function
        
        ''' <summary>
        ''' empresa_CertReferencia, empresa_CertEstudioCredito and empresa_CertUsuario share the
        ''' signature isIdKatios, isIdCertificacion and an XElement result. Calling the wrong one of
        ''' the three compiles.
        ''' </summary>
        Public Function empresa_CertReferencia(ByVal isIdKatios As String, ByVal isIdCertificacion As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_CertReferencia
            ' Both Strings are forwarded unchanged.
            Return MyBase.Channel.empresa_CertReferencia(isIdKatios, isIdCertificacion)
        End Function
        
        ''' <summary>
        ''' Same two Strings as empresa_CertReferencia. The Task yields the XElement.
        ''' </summary>
        Public Function empresa_CertReferenciaAsync(ByVal isIdKatios As String, ByVal isIdCertificacion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_CertReferenciaAsync
            Return MyBase.Channel.empresa_CertReferenciaAsync(isIdKatios, isIdCertificacion)
        End Function
        
        ''' <summary>
        ''' The signature is the same as empresa_CertReferencia, and only the contract operation
        ''' that is invoked differs.
        ''' </summary>
        Public Function empresa_CertEstudioCredito(ByVal isIdKatios As String, ByVal isIdCertificacion As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_CertEstudioCredito
            ' Forwarded unchanged to the channel.
            Return MyBase.Channel.empresa_CertEstudioCredito(isIdKatios, isIdCertificacion)
        End Function
        
        ''' <summary>
        ''' The Task wraps the same XElement the blocking form returns.
        ''' </summary>
        Public Function empresa_CertEstudioCreditoAsync(ByVal isIdKatios As String, ByVal isIdCertificacion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_CertEstudioCreditoAsync
            Return MyBase.Channel.empresa_CertEstudioCreditoAsync(isIdKatios, isIdCertificacion)
        End Function
        
        ''' <summary>
        ''' The third member with the isIdKatios, isIdCertificacion signature.
        ''' </summary>
        Public Function empresa_CertUsuario(ByVal isIdKatios As String, ByVal isIdCertificacion As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_CertUsuario
            ' Forwarded unchanged to the channel.
            Return MyBase.Channel.empresa_CertUsuario(isIdKatios, isIdCertificacion)
        End Function
        
        ''' <summary>
        ''' Await yields the XElement reply.
        ''' </summary>
        Public Function empresa_CertUsuarioAsync(ByVal isIdKatios As String, ByVal isIdCertificacion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_CertUsuarioAsync
            Return MyBase.Channel.empresa_CertUsuarioAsync(isIdKatios, isIdCertificacion)
        End Function
        
        ''' <summary>
        ''' isClaveNueva is forwarded as a plain String, unchanged. Whatever protects it in transit
        ''' comes from the binding this client is configured with, not from this method.
        ''' </summary>
        Public Function empresa_ResetClv(ByVal isIdKatios As String, ByVal isIdKey As String, ByVal isClaveNueva As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_ResetClv
            ' The three Strings go out in the order isIdKatios, isIdKey, isClaveNueva. isIdKey and
            ' isClaveNueva are adjacent Strings, so exchanging them compiles.
            Return MyBase.Channel.empresa_ResetClv(isIdKatios, isIdKey, isClaveNueva)
        End Function
        
        ''' <summary>
        ''' Same three Strings as empresa_ResetClv, with isClaveNueva again last.
        ''' </summary>
        Public Function empresa_ResetClvAsync(ByVal isIdKatios As String, ByVal isIdKey As String, ByVal isClaveNueva As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_ResetClvAsync
            ' The channel's Task is returned without being awaited.
            Return MyBase.Channel.empresa_ResetClvAsync(isIdKatios, isIdKey, isClaveNueva)
        End Function
        
        ''' <summary>
        ''' Both the current and the new password are forwarded unchanged, as the fourth and fifth
        ''' Strings. Swapping them compiles.
        ''' </summary>
        Public Function empresa_CambioClv(ByVal isIdKatios As String, ByVal isTDocUsuario As String, ByVal isNDocUsuario As String, ByVal isClaveActual As String, ByVal isClaveNueva As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_CambioClv
            ' The five Strings are forwarded in declared order, with the document pair before the
            ' two password values.
            Return MyBase.Channel.empresa_CambioClv(isIdKatios, isTDocUsuario, isNDocUsuario, isClaveActual, isClaveNueva)
        End Function
        
        ''' <summary>
        ''' The parameters match empresa_CambioClv, including isClaveActual before isClaveNueva.
        ''' </summary>
        Public Function empresa_CambioClvAsync(ByVal isIdKatios As String, ByVal isTDocUsuario As String, ByVal isNDocUsuario As String, ByVal isClaveActual As String, ByVal isClaveNueva As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_CambioClvAsync
            ' Forwarded unchanged.
            Return MyBase.Channel.empresa_CambioClvAsync(isIdKatios, isTDocUsuario, isNDocUsuario, isClaveActual, isClaveNueva)
        End Function
        
        ''' <summary>
        ''' isIdtrx is a Decimal, as in empresa_DetalleTrx. The two extra arguments idDiarioEnc and
        ''' idTipoEnc are Strings despite their id prefix.
        ''' </summary>
        Public Function empresa_DetalleTrxV3(ByVal isIdKatios As String, ByVal isIdtrx As Decimal, ByVal idDiarioEnc As String, ByVal idTipoEnc As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_DetalleTrxV3
            ' isIdtrx is Decimal, so a Long identifier converts implicitly as a widening
            ' conversion, while a Double needs CDec. idDiarioEnc and idTipoEnc go out as the text
            ' the caller supplies.
            Return MyBase.Channel.empresa_DetalleTrxV3(isIdKatios, isIdtrx, idDiarioEnc, idTipoEnc)
        End Function
        
        ''' <summary>
        ''' Same four parameters as empresa_DetalleTrxV3. The Task yields the XElement.
        ''' </summary>
        Public Function empresa_DetalleTrxV3Async(ByVal isIdKatios As String, ByVal isIdtrx As Decimal, ByVal idDiarioEnc As String, ByVal idTipoEnc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_DetalleTrxV3Async
            ' The channel's Task is returned directly.
            Return MyBase.Channel.empresa_DetalleTrxV3Async(isIdKatios, isIdtrx, idDiarioEnc, idTipoEnc)
        End Function
        
        ''' <summary>
        ''' This takes only isIdKatios and the Decimal isIdtrx, without the two extra Strings of
        ''' empresa_DetalleTrxV3.
        ''' </summary>
        Public Function empresa_DetalleTrx(ByVal isIdKatios As String, ByVal isIdtrx As Decimal) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_DetalleTrx
            ' Both arguments are forwarded unchanged.
            Return MyBase.Channel.empresa_DetalleTrx(isIdKatios, isIdtrx)
        End Function
        
        ''' <summary>
        ''' Same two parameters as empresa_DetalleTrx.
        ''' </summary>
        Public Function empresa_DetalleTrxAsync(ByVal isIdKatios As String, ByVal isIdtrx As Decimal) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_DetalleTrxAsync
            Return MyBase.Channel.empresa_DetalleTrxAsync(isIdKatios, isIdtrx)
        End Function
        
        ''' <summary>
        ''' All three parameters are String, with isConexion before isNomCuenta.
        ''' </summary>
        Public Function empresa_DetalleConexion(ByVal isIdKatios As String, ByVal isConexion As String, ByVal isNomCuenta As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_DetalleConexion
            ' Forwarded in declared order.
            Return MyBase.Channel.empresa_DetalleConexion(isIdKatios, isConexion, isNomCuenta)
        End Function
        
        ''' <summary>
        ''' Same three Strings as empresa_DetalleConexion.
        ''' </summary>
        Public Function empresa_DetalleConexionAsync(ByVal isIdKatios As String, ByVal isConexion As String, ByVal isNomCuenta As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_DetalleConexionAsync
            Return MyBase.Channel.empresa_DetalleConexionAsync(isIdKatios, isConexion, isNomCuenta)
        End Function
        
        ''' <summary>
        ''' The signature isIdKatios, isIdCuenta is the same as empresa_DetalleInfCuenta, so the two
        ''' calls are interchangeable to the compiler.
        ''' </summary>
        Public Function empresa_MovLinea(ByVal isIdKatios As String, ByVal isIdCuenta As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_MovLinea
            ' Both Strings are forwarded unchanged.
            Return MyBase.Channel.empresa_MovLinea(isIdKatios, isIdCuenta)
        End Function
        
        ''' <summary>
        ''' Await yields the XElement reply.
        ''' </summary>
        Public Function empresa_MovLineaAsync(ByVal isIdKatios As String, ByVal isIdCuenta As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_MovLineaAsync
            Return MyBase.Channel.empresa_MovLineaAsync(isIdKatios, isIdCuenta)
        End Function
        
        ''' <summary>
        ''' The second parameter is named tipo, without the is prefix, which matters only when a
        ''' caller uses named arguments.
        ''' </summary>
        Public Function empresa_Procesos(ByVal isIdKatios As String, ByVal tipo As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_Procesos
            ' Forwarded unchanged.
            Return MyBase.Channel.empresa_Procesos(isIdKatios, tipo)
        End Function
        
        ''' <summary>
        ''' Same two Strings as empresa_Procesos.
        ''' </summary>
        Public Function empresa_ProcesosAsync(ByVal isIdKatios As String, ByVal tipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_ProcesosAsync
            Return MyBase.Channel.empresa_ProcesosAsync(isIdKatios, tipo)
        End Function
        
        ''' <summary>
        ''' ixUsuario is one String, and this method does not parse or check it.
        ''' </summary>
        Public Function empresa_UpdUsuariov2(ByVal isIdKatios As String, ByVal ixUsuario As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_UpdUsuariov2
            ' Both Strings are forwarded as they are. Building ixUsuario in the right form is left
            ' to the caller.
            Return MyBase.Channel.empresa_UpdUsuariov2(isIdKatios, ixUsuario)
        End Function
        
        ''' <summary>
        ''' Same two parameters as empresa_UpdUsuariov2.
        ''' </summary>
        Public Function empresa_UpdUsuariov2Async(ByVal isIdKatios As String, ByVal ixUsuario As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_UpdUsuariov2Async
            ' The channel's Task is returned without being awaited.
            Return MyBase.Channel.empresa_UpdUsuariov2Async(isIdKatios, ixUsuario)
        End Function
        
        ''' <summary>
        ''' contratos and direcciones are handed to the channel as they are. Nothing or empty arrays
        ''' are not checked or replaced here.
        ''' </summary>
        Public Function empresa_UpdPersona(ByVal isIdKatios As String, ByVal ixUsuario As String, ByVal contratos() As Fachada.SRVLorrinix7.PContrato, ByVal direcciones() As Fachada.SRVLorrinix7.Direccion) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_UpdPersona
            ' The two arrays are handed over as the references the caller holds. The channel call
            ' receives them in the third and fourth positions, after the two Strings.
            Return MyBase.Channel.empresa_UpdPersona(isIdKatios, ixUsuario, contratos, direcciones)
        End Function
        
        ''' <summary>
        ''' Same four parameters as empresa_UpdPersona, including the PContrato and Direccion
        ''' arrays.
        ''' </summary>
        Public Function empresa_UpdPersonaAsync(ByVal isIdKatios As String, ByVal ixUsuario As String, ByVal contratos() As Fachada.SRVLorrinix7.PContrato, ByVal direcciones() As Fachada.SRVLorrinix7.Direccion) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_UpdPersonaAsync
            ' Forwarded in declared order.
            Return MyBase.Channel.empresa_UpdPersonaAsync(isIdKatios, ixUsuario, contratos, direcciones)
        End Function
        
        ''' <summary>
        ''' This takes a Parametros object, whereas empresa_UPDConfiguracion takes a single String
        ''' ixConfig. They are separate contract operations, and neither calls the other.
        ''' </summary>
        Public Function empresa_UPDConfiguracionV2(ByVal isIdKatios As String, ByVal oParamN As Fachada.SRVLorrinix7.Parametros) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_UPDConfiguracionV2
            ' oParamN is passed as the object reference the caller supplies, and no field of it is
            ' read or set here.
            Return MyBase.Channel.empresa_UPDConfiguracionV2(isIdKatios, oParamN)
        End Function
        
        ''' <summary>
        ''' Same parameters as empresa_UPDConfiguracionV2. Await yields the XElement.
        ''' </summary>
        Public Function empresa_UPDConfiguracionV2Async(ByVal isIdKatios As String, ByVal oParamN As Fachada.SRVLorrinix7.Parametros) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_UPDConfiguracionV2Async
            ' The channel's Task is returned directly.
            Return MyBase.Channel.empresa_UPDConfiguracionV2Async(isIdKatios, oParamN)
        End Function
        
        ''' <summary>
        ''' The two Strings are isIdKatios then isIdUsuario, the same order empresa_DelArchivo uses
        ''' for its first two arguments.
        ''' </summary>
        Public Function empresa_TraerUsuario(ByVal isIdKatios As String, ByVal isIdUsuario As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_TraerUsuario
            ' Forwarded unchanged.
            Return MyBase.Channel.empresa_TraerUsuario(isIdKatios, isIdUsuario)
        End Function
        
        ''' <summary>
        ''' Await yields the XElement reply.
        ''' </summary>
        Public Function empresa_TraerUsuarioAsync(ByVal isIdKatios As String, ByVal isIdUsuario As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_TraerUsuarioAsync
            Return MyBase.Channel.empresa_TraerUsuarioAsync(isIdKatios, isIdUsuario)
        End Function
        
        ''' <summary>
        ''' This is a read that takes only isIdKatios. Its updates go through
        ''' empresa_UPDConfiguracion or empresa_UPDConfiguracionV2.
        ''' </summary>
        Public Function empresa_Configuracion(ByVal isIdKatios As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_Configuracion
            ' The XElement comes back unchanged.
            Return MyBase.Channel.empresa_Configuracion(isIdKatios)
        End Function
        
        ''' <summary>
        ''' Same single parameter as empresa_Configuracion.
        ''' </summary>
        Public Function empresa_ConfiguracionAsync(ByVal isIdKatios As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_ConfiguracionAsync
            Return MyBase.Channel.empresa_ConfiguracionAsync(isIdKatios)
        End Function
        
        ''' <summary>
        ''' The signature matches empresa_MovLinea, so only the method name decides which operation
        ''' runs.
        ''' </summary>
        Public Function empresa_DetalleInfCuenta(ByVal isIdKatios As String, ByVal isIdCuenta As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_DetalleInfCuenta
            ' Forwarded unchanged.
            Return MyBase.Channel.empresa_DetalleInfCuenta(isIdKatios, isIdCuenta)
        End Function
        
        ''' <summary>
        ''' Await yields the XElement reply.
        ''' </summary>
        Public Function empresa_DetalleInfCuentaAsync(ByVal isIdKatios As String, ByVal isIdCuenta As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_DetalleInfCuentaAsync
            Return MyBase.Channel.empresa_DetalleInfCuentaAsync(isIdKatios, isIdCuenta)
        End Function
        
        ''' <summary>
        ''' indice is the only Integer here. IdTrxs is a single String, and nothing in this method
        ''' splits or checks its content.
        ''' </summary>
        Public Function empresa_Diario(ByVal isIdKatios As String, ByVal indice As Integer, ByVal IdTrxs As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_Diario
            ' indice is a 32-bit Integer. Under Option Strict a Long must be converted with CInt,
            ' which throws OverflowException for values beyond the Integer range, for example
            ' CInt(3000000000L).
            Return MyBase.Channel.empresa_Diario(isIdKatios, indice, IdTrxs)
        End Function
        
        ''' <summary>
        ''' Same three parameters as empresa_Diario, with indice as the Integer.
        ''' </summary>
        Public Function empresa_DiarioAsync(ByVal isIdKatios As String, ByVal indice As Integer, ByVal IdTrxs As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_DiarioAsync
            ' The channel's Task is returned without being awaited.
            Return MyBase.Channel.empresa_DiarioAsync(isIdKatios, indice, IdTrxs)
        End Function
        
        ''' <summary>
        ''' F1 and F2 are the only Date parameters in this class, and every other filter is a
        ''' String. Nothing here checks that F1 comes before F2 or that any filter is non-empty.
        ''' </summary>
        Public Function empresa_ListaTrxs(ByVal isIdKatios As String, ByVal F1 As Date, ByVal F2 As Date, ByVal TP As String, ByVal isEstado As String, ByVal isCliente As String, ByVal isCuenta As String, ByVal isFlagFechaDia As String, ByVal isConsecutivos As String, ByVal isSolicitud As String, ByVal isCausal As String, ByVal isUsuarioActivo As String, ByVal isTercero As String, ByVal isComercial As String, ByVal isOficina As String) As System.Xml.Linq.XElement Implements Fachada.SRVKatios7.ISRVKatios.empresa_ListaTrxs
            ' F1 and F2 are Date values and carry a time of day. A value taken from Now includes
            ' the current time, while Today or .Date gives midnight, and each is sent exactly as
            ' given. The thirteen String filters follow in declared order.
            Return MyBase.Channel.empresa_ListaTrxs(isIdKatios, F1, F2, TP, isEstado, isCliente, isCuenta, isFlagFechaDia, isConsecutivos, isSolicitud, isCausal, isUsuarioActivo, isTercero, isComercial, isOficina)
        End Function
        
        ''' <summary>
        ''' The 15 parameters match empresa_ListaTrxs, with the two Dates in positions two and
        ''' three.
        ''' </summary>
        Public Function empresa_ListaTrxsAsync(ByVal isIdKatios As String, ByVal F1 As Date, ByVal F2 As Date, ByVal TP As String, ByVal isEstado As String, ByVal isCliente As String, ByVal isCuenta As String, ByVal isFlagFechaDia As String, ByVal isConsecutivos As String, ByVal isSolicitud As String, ByVal isCausal As String, ByVal isUsuarioActivo As String, ByVal isTercero As String, ByVal isComercial As String, ByVal isOficina As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Fachada.SRVKatios7.ISRVKatios.empresa_ListaTrxsAsync
            ' Forwarded in declared order. The Task completes with the XElement reply or with the
            ' call's fault.
            Return MyBase.Channel.empresa_ListaTrxsAsync(isIdKatios, F1, F2, TP, isEstado, isCliente, isCuenta, isFlagFechaDia, isConsecutivos, isSolicitud, isCausal, isUsuarioActivo, isTercero, isComercial, isOficina)
        End Function
        
    End Class
    
End Namespace
