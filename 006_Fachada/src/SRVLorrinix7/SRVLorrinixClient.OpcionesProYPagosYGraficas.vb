' Forwards operations of the ISRVLorrinix service contract to the WCF channel that ClientBase
' holds, so callers reach the remote service through ordinary method calls. Most operations appear
' twice: a synchronous method that blocks until the reply arrives, and an Async twin that returns
' the channel's Task. Most replies are XElement documents returned exactly as received. A few
' operations exchange typed objects such as ProyPagos, ProyPagosDetalle and CompositeType. The
' only shared state is the base class's channel, which every call goes through. For
' procPagosProYPagos and EvaluarRTA, an extra overload packs plain parameters into a request
' object, sends it through the contract member and copies the reply's fields back into ByRef
' arguments.
Namespace SRVLorrinix7
    
    Partial Public Class SRVLorrinixClient
        Inherits System.ServiceModel.ClientBase(Of Fachada.SRVLorrinix7.ISRVLorrinix)
        Implements Fachada.SRVLorrinix7.ISRVLorrinix
        
        ''' <summary>
        ''' Returns the channel's Task without awaiting it, so no continuation runs in this class
        ''' and the caller decides when to wait. Each Async method in this class follows that shape.
        ''' Each synchronous twin instead holds the calling thread until the reply or an exception
        ''' comes back.
        ''' </summary>
        Public Function obtenerSECOpcionesConfAsync(ByVal isIdLorrinix As String, ByVal sIdAplicacion As String, ByVal sPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.obtenerSECOpcionesConfAsync
            ' MyBase.Channel is the contract proxy kept by ClientBase. Under standard WCF
            ' behaviour, a client that was not opened explicitly is opened on its first call. Once
            ' that channel faults, the client instance cannot be reused and a new client must be
            ' created.
            Return MyBase.Channel.obtenerSECOpcionesConfAsync(isIdLorrinix, sIdAplicacion, sPerfil)
        End Function
        
        ''' <summary>
        ''' Takes the same three Strings in the same positions as obtenerSECOpcionesConf, though the
        ''' names differ: isAplicacion and isPerfil here, sIdAplicacion and sPerfil there. Code can
        ''' switch between the two calls without reordering anything.
        ''' </summary>
        Public Function obtenerSECOpcionesConfGeneral(ByVal isIdLorrinix As String, ByVal isAplicacion As String, ByVal isPerfil As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.obtenerSECOpcionesConfGeneral
            Return MyBase.Channel.obtenerSECOpcionesConfGeneral(isIdLorrinix, isAplicacion, isPerfil)
        End Function
        
        Public Function obtenerSECOpcionesConfGeneralAsync(ByVal isIdLorrinix As String, ByVal isAplicacion As String, ByVal isPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.obtenerSECOpcionesConfGeneralAsync
            Return MyBase.Channel.obtenerSECOpcionesConfGeneralAsync(isIdLorrinix, isAplicacion, isPerfil)
        End Function
        
        ''' <summary>
        ''' Inserts sIdForma between the application and the profile, so this query takes four
        ''' Strings where the Conf and ConfGeneral queries take three. Reusing their argument order
        ''' here would put the profile into the form slot and still compile, because every parameter
        ''' is a String.
        ''' </summary>
        Public Function obtenerSECOpcionesPag(ByVal isIdLorrinix As String, ByVal sIdAplicacion As String, ByVal sIdForma As String, ByVal sPerfil As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.obtenerSECOpcionesPag
            Return MyBase.Channel.obtenerSECOpcionesPag(isIdLorrinix, sIdAplicacion, sIdForma, sPerfil)
        End Function
        
        Public Function obtenerSECOpcionesPagAsync(ByVal isIdLorrinix As String, ByVal sIdAplicacion As String, ByVal sIdForma As String, ByVal sPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.obtenerSECOpcionesPagAsync
            Return MyBase.Channel.obtenerSECOpcionesPagAsync(isIdLorrinix, sIdAplicacion, sIdForma, sPerfil)
        End Function
        
        ''' <summary>
        ''' Five category strings, then sTipo. The company variant below adds isIdLorrinix in front
        ''' and otherwise keeps the same order.
        ''' </summary>
        Public Function obtenerSECOpciones(ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sTipo As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.obtenerSECOpciones
            ' The categories are positional, so a query that uses fewer than five categories still
            ' fills all five slots with something. Whatever the caller passes, including Nothing,
            ' goes to the service as is. The reply is the service's XElement, and it is not parsed
            ' here.
            Return MyBase.Channel.obtenerSECOpciones(sCat1, sCat2, sCat3, sCat4, sCat5, sTipo)
        End Function
        
        Public Function obtenerSECOpcionesAsync(ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sTipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.obtenerSECOpcionesAsync
            Return MyBase.Channel.obtenerSECOpcionesAsync(sCat1, sCat2, sCat3, sCat4, sCat5, sTipo)
        End Function
        
        Public Function obtenerSECOpcionesEmpresa(ByVal isIdLorrinix As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sTipo As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.obtenerSECOpcionesEmpresa
            Return MyBase.Channel.obtenerSECOpcionesEmpresa(isIdLorrinix, sCat1, sCat2, sCat3, sCat4, sCat5, sTipo)
        End Function
        
        ''' <summary>
        ''' The argument list matches obtenerSECOpcionesEmpresa, so the sync and async company calls
        ''' can be swapped without touching the arguments.
        ''' </summary>
        Public Function obtenerSECOpcionesEmpresaAsync(ByVal isIdLorrinix As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sTipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.obtenerSECOpcionesEmpresaAsync
            Return MyBase.Channel.obtenerSECOpcionesEmpresaAsync(isIdLorrinix, sCat1, sCat2, sCat3, sCat4, sCat5, sTipo)
        End Function
        
        ''' <summary>
        ''' Eleven Strings, with sTipo between sCat5 and sEsForma. The company variant below takes
        ''' the same list with isIdLorrinix in front.
        ''' </summary>
        Public Function adicionarSECOpciones(ByVal sIDElemento As String, ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sTipo As String, ByVal sEsForma As String, ByVal sLlave As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.adicionarSECOpciones
            ' The list is sIDElemento, sDescripcion and sValor, then the five categories, then
            ' sTipo, sEsForma and sLlave. It differs from modificarSECOpciones only by sTipo after
            ' sCat5. Moving a call between the two therefore means adding or dropping exactly that
            ' one argument.
            Return MyBase.Channel.adicionarSECOpciones(sIDElemento, sDescripcion, sValor, sCat1, sCat2, sCat3, sCat4, sCat5, sTipo, sEsForma, sLlave)
        End Function
        
        Public Function adicionarSECOpcionesAsync(ByVal sIDElemento As String, ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sTipo As String, ByVal sEsForma As String, ByVal sLlave As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.adicionarSECOpcionesAsync
            Return MyBase.Channel.adicionarSECOpcionesAsync(sIDElemento, sDescripcion, sValor, sCat1, sCat2, sCat3, sCat4, sCat5, sTipo, sEsForma, 
                    sLlave)
        End Function
        
        Public Function adicionarSECOpcionesEmpresa(ByVal isIdLorrinix As String, ByVal sIDElemento As String, ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sTipo As String, ByVal sEsForma As String, ByVal sLlave As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.adicionarSECOpcionesEmpresa
            Return MyBase.Channel.adicionarSECOpcionesEmpresa(isIdLorrinix, sIDElemento, sDescripcion, sValor, sCat1, sCat2, sCat3, sCat4, sCat5, sTipo, sEsForma, 
                    sLlave)
        End Function
        
        Public Function adicionarSECOpcionesEmpresaAsync(ByVal isIdLorrinix As String, ByVal sIDElemento As String, ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sTipo As String, ByVal sEsForma As String, ByVal sLlave As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.adicionarSECOpcionesEmpresaAsync
            Return MyBase.Channel.adicionarSECOpcionesEmpresaAsync(isIdLorrinix, sIDElemento, sDescripcion, sValor, sCat1, sCat2, sCat3, sCat4, sCat5, 
                    sTipo, sEsForma, sLlave)
        End Function
        
        ''' <summary>
        ''' Ten Strings: the adicionarSECOpciones list without sTipo, so sEsForma follows sCat5
        ''' directly. The whole category block is sent again on every update, so callers pass all
        ''' five categories even when only the description or value changes.
        ''' </summary>
        Public Function modificarSECOpciones(ByVal sIDElemento As String, ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sEsForma As String, ByVal sLlave As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.modificarSECOpciones
            Return MyBase.Channel.modificarSECOpciones(sIDElemento, sDescripcion, sValor, sCat1, sCat2, sCat3, sCat4, sCat5, sEsForma, sLlave)
        End Function
        
        Public Function modificarSECOpcionesAsync(ByVal sIDElemento As String, ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sEsForma As String, ByVal sLlave As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.modificarSECOpcionesAsync
            Return MyBase.Channel.modificarSECOpcionesAsync(sIDElemento, sDescripcion, sValor, sCat1, sCat2, sCat3, sCat4, sCat5, sEsForma, sLlave)
        End Function
        
        ''' <summary>
        ''' Eleven Strings: isIdLorrinix, then the modificarSECOpciones list in the same order. That
        ''' is the same count as adicionarSECOpciones, and every parameter is a String. An argument
        ''' list meant for one call therefore compiles against the other, with every value shifted
        ''' one position along.
        ''' </summary>
        Public Function modificarSECOpcionesEmpresa(ByVal isIdLorrinix As String, ByVal sIDElemento As String, ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sEsForma As String, ByVal sLlave As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.modificarSECOpcionesEmpresa
            Return MyBase.Channel.modificarSECOpcionesEmpresa(isIdLorrinix, sIDElemento, sDescripcion, sValor, sCat1, sCat2, sCat3, sCat4, sCat5, sEsForma, 
                    sLlave)
        End Function
        
        Public Function modificarSECOpcionesEmpresaAsync(ByVal isIdLorrinix As String, ByVal sIDElemento As String, ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sEsForma As String, ByVal sLlave As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.modificarSECOpcionesEmpresaAsync
            Return MyBase.Channel.modificarSECOpcionesEmpresaAsync(isIdLorrinix, sIDElemento, sDescripcion, sValor, sCat1, sCat2, sCat3, sCat4, sCat5, 
                    sEsForma, sLlave)
        End Function
        
        ''' <summary>
        ''' Each migration call takes four Strings, with the identifier and isIdLorrinixOrigen in
        ''' the first two slots, but the last two slots differ. Here they are isLorrinixDestino and
        ''' isBDDestino. In migrarCrearLorrinixBDOrigen they are isLorrinixDestino and isParametros,
        ''' and in migrarDatos they are isBDOrigen and isBDDestino. Because all the types match,
        ''' only the names show which value belongs where.
        ''' </summary>
        Public Function migrarCambiarIdLorrinix(ByVal isIdLorrinix As String, ByVal isIdLorrinixOrigen As String, ByVal isLorrinixDestino As String, ByVal isBDDestino As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.migrarCambiarIdLorrinix
            Return MyBase.Channel.migrarCambiarIdLorrinix(isIdLorrinix, isIdLorrinixOrigen, isLorrinixDestino, isBDDestino)
        End Function
        
        Public Function migrarCambiarIdLorrinixAsync(ByVal isIdLorrinix As String, ByVal isIdLorrinixOrigen As String, ByVal isLorrinixDestino As String, ByVal isBDDestino As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.migrarCambiarIdLorrinixAsync
            Return MyBase.Channel.migrarCambiarIdLorrinixAsync(isIdLorrinix, isIdLorrinixOrigen, isLorrinixDestino, isBDDestino)
        End Function
        
        ''' <summary>
        ''' The fourth slot here is isParametros, where the other two migration calls expect a
        ''' database name. It is forwarded untouched, with no parsing or validation on this side.
        ''' </summary>
        Public Function migrarCrearLorrinixBDOrigen(ByVal isIdLorrinix As String, ByVal isIdLorrinixOrigen As String, ByVal isLorrinixDestino As String, ByVal isParametros As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.migrarCrearLorrinixBDOrigen
            Return MyBase.Channel.migrarCrearLorrinixBDOrigen(isIdLorrinix, isIdLorrinixOrigen, isLorrinixDestino, isParametros)
        End Function
        
        Public Function migrarCrearLorrinixBDOrigenAsync(ByVal isIdLorrinix As String, ByVal isIdLorrinixOrigen As String, ByVal isLorrinixDestino As String, ByVal isParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.migrarCrearLorrinixBDOrigenAsync
            Return MyBase.Channel.migrarCrearLorrinixBDOrigenAsync(isIdLorrinix, isIdLorrinixOrigen, isLorrinixDestino, isParametros)
        End Function
        
        ''' <summary>
        ''' The third slot is isBDOrigen, where migrarCambiarIdLorrinix and
        ''' migrarCrearLorrinixBDOrigen take isLorrinixDestino. A database name and a destination
        ''' identifier are both Strings, so putting one in the other's position still compiles.
        ''' </summary>
        Public Function migrarDatos(ByVal isIdLorrinix As String, ByVal isIdLorrinixOrigen As String, ByVal isBDOrigen As String, ByVal isBDDestino As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.migrarDatos
            Return MyBase.Channel.migrarDatos(isIdLorrinix, isIdLorrinixOrigen, isBDOrigen, isBDDestino)
        End Function
        
        Public Function migrarDatosAsync(ByVal isIdLorrinix As String, ByVal isIdLorrinixOrigen As String, ByVal isBDOrigen As String, ByVal isBDDestino As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.migrarDatosAsync
            Return MyBase.Channel.migrarDatosAsync(isIdLorrinix, isIdLorrinixOrigen, isBDOrigen, isBDDestino)
        End Function
        
        ''' <summary>
        ''' Takes only the identifier and returns the service's XElement unchanged.
        ''' </summary>
        Public Function empresa_getCapturasDinamicasEmp(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.empresa_getCapturasDinamicasEmp
            Return MyBase.Channel.empresa_getCapturasDinamicasEmp(isIdLorrinix)
        End Function
        
        Public Function empresa_getCapturasDinamicasEmpAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.empresa_getCapturasDinamicasEmpAsync
            Return MyBase.Channel.empresa_getCapturasDinamicasEmpAsync(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Integer in, String out, with no XElement wrapping. The value is passed on without any
        ''' range check, so zero, negative numbers and Integer.MaxValue all reach the service as
        ''' given.
        ''' </summary>
        Public Function GetData(ByVal value As Integer) As String Implements ISRVLorrinix.GetData
            Return MyBase.Channel.GetData(value)
        End Function
        
        Public Function GetDataAsync(ByVal value As Integer) As System.Threading.Tasks.Task(Of String) Implements ISRVLorrinix.GetDataAsync
            Return MyBase.Channel.GetDataAsync(value)
        End Function
        
        ''' <summary>
        ''' The first parameter is named isIdkatios here, in the position other calls use for
        ''' isIdLorrinix. The detail and header variants take different data types, ProyPagosDetalle
        ''' and ProyPagos.
        ''' </summary>
        Public Function proyPagosDetalle_add(ByVal isIdkatios As String, ByVal proyPagos As Fachada.SRVLorrinix7.ProyPagosDetalle) As System.Xml.Linq.XElement Implements ISRVLorrinix.proyPagosDetalle_add
            ' The ProyPagosDetalle argument is serialized by the channel while this call runs.
            ' Changes the caller makes to that object after the call returns are not seen by the
            ' service. The XElement reply is not inspected here.
            Return MyBase.Channel.proyPagosDetalle_add(isIdkatios, proyPagos)
        End Function
        
        Public Function proyPagosDetalle_addAsync(ByVal isIdkatios As String, ByVal proyPagos As Fachada.SRVLorrinix7.ProyPagosDetalle) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.proyPagosDetalle_addAsync
            Return MyBase.Channel.proyPagosDetalle_addAsync(isIdkatios, proyPagos)
        End Function
        
        Public Function proyPagos_add(ByVal isIdkatios As String, ByVal proyPagos As Fachada.SRVLorrinix7.ProyPagos) As System.Xml.Linq.XElement Implements ISRVLorrinix.proyPagos_add
            ' The header object goes out under the same isIdkatios identifier slot as the detail
            ' call above. Any outcome is reported only inside the returned XElement.
            Return MyBase.Channel.proyPagos_add(isIdkatios, proyPagos)
        End Function
        
        Public Function proyPagos_addAsync(ByVal isIdkatios As String, ByVal proyPagos As Fachada.SRVLorrinix7.ProyPagos) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.proyPagos_addAsync
            Return MyBase.Channel.proyPagos_addAsync(isIdkatios, proyPagos)
        End Function
        
        ''' <summary>
        ''' Here the identifier slot is named isIdLorrinix, although proyPagos_add calls the same
        ''' position isIdkatios. The ProyPagosF object is sent as the caller built it.
        ''' </summary>
        Public Function crearProYPagosF(ByVal isIdLorrinix As String, ByVal iProYPagoF As Fachada.SRVLorrinix7.ProyPagosF) As System.Xml.Linq.XElement Implements ISRVLorrinix.crearProYPagosF
            Return MyBase.Channel.crearProYPagosF(isIdLorrinix, iProYPagoF)
        End Function
        
        Public Function crearProYPagosFAsync(ByVal isIdLorrinix As String, ByVal iProYPagoF As Fachada.SRVLorrinix7.ProyPagosF) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.crearProYPagosFAsync
            Return MyBase.Channel.crearProYPagosFAsync(isIdLorrinix, iProYPagoF)
        End Function
        
        ''' <summary>
        ''' Three Strings, then dValorTotalExcluidas as a Double, then sTipo and isIdPrestamo. The
        ''' Double splits the Strings into two groups. Swapping arguments across it fails to
        ''' compile, but swapping within a group compiles silently. An amount such as 1234.5 travels
        ''' as a binary Double, not as a Decimal.
        ''' </summary>
        Public Function actualizarProYPagosF(ByVal isIdLorrinix As String, ByVal isCtivo As String, ByVal isCodCtivo As String, ByVal dValorTotalExcluidas As Double, ByVal sTipo As String, ByVal isIdPrestamo As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.actualizarProYPagosF
            Return MyBase.Channel.actualizarProYPagosF(isIdLorrinix, isCtivo, isCodCtivo, dValorTotalExcluidas, sTipo, isIdPrestamo)
        End Function
        
        Public Function actualizarProYPagosFAsync(ByVal isIdLorrinix As String, ByVal isCtivo As String, ByVal isCodCtivo As String, ByVal dValorTotalExcluidas As Double, ByVal sTipo As String, ByVal isIdPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.actualizarProYPagosFAsync
            Return MyBase.Channel.actualizarProYPagosFAsync(isIdLorrinix, isCtivo, isCodCtivo, dValorTotalExcluidas, sTipo, isIdPrestamo)
        End Function
        
        ''' <summary>
        ''' The document number comes before the document type here (isNDocFondeador, then
        ''' isTDocFondeador), the reverse of PortalBuscarPersona's isTDoc, isNDoc. fFechaPago is a
        ''' Date and is sent as the caller built it, with no truncation to midnight in this method.
        ''' </summary>
        Public Function obtenerProYPagosF(ByVal isIdLorrinix As String, ByVal isCtivoPrestamo As String, ByVal isNDocFondeador As String, ByVal isTDocFondeador As String, ByVal fFechaPago As Date) As System.Xml.Linq.XElement Implements ISRVLorrinix.obtenerProYPagosF
            Return MyBase.Channel.obtenerProYPagosF(isIdLorrinix, isCtivoPrestamo, isNDocFondeador, isTDocFondeador, fFechaPago)
        End Function
        
        Public Function obtenerProYPagosFAsync(ByVal isIdLorrinix As String, ByVal isCtivoPrestamo As String, ByVal isNDocFondeador As String, ByVal isTDocFondeador As String, ByVal fFechaPago As Date) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.obtenerProYPagosFAsync
            Return MyBase.Channel.obtenerProYPagosFAsync(isIdLorrinix, isCtivoPrestamo, isNDocFondeador, isTDocFondeador, fFechaPago)
        End Function
        
        ''' <summary>
        ''' Uses the same isCtivo and isCodCtivo pair that opens actualizarProYPagosF. A caller can
        ''' feed both calls from one pair of values without reordering.
        ''' </summary>
        Public Function obtenerProYPagosFNoIncluidas(ByVal isIdLorrinix As String, ByVal isCtivo As String, ByVal isCodCtivo As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.obtenerProYPagosFNoIncluidas
            Return MyBase.Channel.obtenerProYPagosFNoIncluidas(isIdLorrinix, isCtivo, isCodCtivo)
        End Function
        
        Public Function obtenerProYPagosFNoIncluidasAsync(ByVal isIdLorrinix As String, ByVal isCtivo As String, ByVal isCodCtivo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.obtenerProYPagosFNoIncluidasAsync
            Return MyBase.Channel.obtenerProYPagosFNoIncluidasAsync(isIdLorrinix, isCtivo, isCodCtivo)
        End Function
        
        Public Function registrar_CambioProYPagosDetalle(ByVal isIdLorrinix As String, ByVal oPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal iProyVentasDetalle As Fachada.SRVLorrinix7.ProyPagosDetalle, ByVal sNDocUsuarioActivo As String, ByVal sTDocUsuarioActivo As String) As Fachada.SRVLorrinix7.ProyPagosDetalle Implements ISRVLorrinix.registrar_CambioProYPagosDetalle
            ' Returns a typed ProyPagosDetalle built from the reply, not an XElement. The argument
            ' iProyVentasDetalle is passed ByVal and the channel does not write back into it.
            ' Callers that need the recorded state must use the return value. The user document
            ' number comes before its type here too.
            Return MyBase.Channel.registrar_CambioProYPagosDetalle(isIdLorrinix, oPrestamo, iProyVentasDetalle, sNDocUsuarioActivo, sTDocUsuarioActivo)
        End Function
        
        Public Function registrar_CambioProYPagosDetalleAsync(ByVal isIdLorrinix As String, ByVal oPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal iProyVentasDetalle As Fachada.SRVLorrinix7.ProyPagosDetalle, ByVal sNDocUsuarioActivo As String, ByVal sTDocUsuarioActivo As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyPagosDetalle) Implements ISRVLorrinix.registrar_CambioProYPagosDetalleAsync
            Return MyBase.Channel.registrar_CambioProYPagosDetalleAsync(isIdLorrinix, oPrestamo, iProyVentasDetalle, sNDocUsuarioActivo, sTDocUsuarioActivo)
        End Function
        
        Public Function get_ProYPagosC(ByVal isIdkatios As String, ByVal isCtivo As String) As Fachada.SRVLorrinix7.ProyPagos Implements ISRVLorrinix.get_ProYPagosC
            ' Returns a typed ProyPagos deserialized from the reply. If the service sends no
            ' object, the caller receives whatever null the reply maps to and must check for it.
            Return MyBase.Channel.get_ProYPagosC(isIdkatios, isCtivo)
        End Function
        
        Public Function get_ProYPagosCAsync(ByVal isIdkatios As String, ByVal isCtivo As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyPagos) Implements ISRVLorrinix.get_ProYPagosCAsync
            Return MyBase.Channel.get_ProYPagosCAsync(isIdkatios, isCtivo)
        End Function
        
        Public Function registrar_CambioProYPagos(ByVal isIdLorrinix As String, ByVal oPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal iProyPagos As Fachada.SRVLorrinix7.ProyPagos) As Fachada.SRVLorrinix7.ProyPagos Implements ISRVLorrinix.registrar_CambioProYPagos
            ' Same shape as the detail variant above, minus the user document pair. It takes the
            ' loan and the header object and returns the header from the reply, not the instance
            ' that was passed in.
            Return MyBase.Channel.registrar_CambioProYPagos(isIdLorrinix, oPrestamo, iProyPagos)
        End Function
        
        Public Function registrar_CambioProYPagosAsync(ByVal isIdLorrinix As String, ByVal oPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal iProyPagos As Fachada.SRVLorrinix7.ProyPagos) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyPagos) Implements ISRVLorrinix.registrar_CambioProYPagosAsync
            Return MyBase.Channel.registrar_CambioProYPagosAsync(isIdLorrinix, oPrestamo, iProyPagos)
        End Function
        
        Public Function GetDataUsingDataContract(ByVal composite As Fachada.SRVLorrinix7.CompositeType) As Fachada.SRVLorrinix7.CompositeType Implements ISRVLorrinix.GetDataUsingDataContract
            ' The CompositeType travels out and a CompositeType comes back from the reply. The
            ' result is a separate object, so reading the argument after the call does not show
            ' any changes the service made.
            Return MyBase.Channel.GetDataUsingDataContract(composite)
        End Function
        
        Public Function GetDataUsingDataContractAsync(ByVal composite As Fachada.SRVLorrinix7.CompositeType) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.CompositeType) Implements ISRVLorrinix.GetDataUsingDataContractAsync
            Return MyBase.Channel.GetDataUsingDataContractAsync(composite)
        End Function
        
        ''' <summary>
        ''' The argument order starts with txtclave, not isIdLorrinix as in most calls of this
        ''' client. All four are Strings, so a swapped order compiles. The XElement reply is
        ''' returned as received, and its content is not checked here.
        ''' </summary>
        Public Function Autenticacion(ByVal txtclave As String, ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.Autenticacion
            ' The key is the first String of the message and leaves in exactly the form the caller
            ' holds it. Nothing in this method hashes, trims or checks it. Any rejection is
            ' expressed only inside the returned XElement or as an exception from the channel.
            Return MyBase.Channel.Autenticacion(txtclave, isIdLorrinix, isTDoc, isNDoc)
        End Function
        
        Public Function AutenticacionAsync(ByVal txtclave As String, ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.AutenticacionAsync
            Return MyBase.Channel.AutenticacionAsync(txtclave, isIdLorrinix, isTDoc, isNDoc)
        End Function
        
        ''' <summary>
        ''' EditorBrowsableState.Advanced hides this request-object form from the default
        ''' IntelliSense view. It is the contract member itself, taking and returning whole message
        ''' objects. The overload that follows lets callers pass plain parameters instead.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function procPagosProYPagos(ByVal request As SRVLorrinix7.procPagosProYPagosRequest) As SRVLorrinix7.procPagosProYPagosResponse Implements ISRVLorrinix.procPagosProYPagos
            Return MyBase.Channel.procPagosProYPagos(request)
        End Function
        
        ''' <summary>
        ''' Packs the ten parameters into a procPagosProYPagosRequest, sends it through the contract
        ''' member above and unpacks the response. The XElement result is returned, and oProyPagos
        ''' is replaced by the response's copy. For example, a caller passing variable p ends with p
        ''' referring to retVal.oProyPagos, not to the object it sent.
        ''' </summary>
        Public Function procPagosProYPagos(ByVal isIdLorrinix As String, ByVal sValor As Decimal, ByVal sPagaduria As String, ByVal sUrlStorage As String, ByVal sModeloVenta As String, ByVal sIUEmpresa As String, ByVal sTDocEmpresa As String, ByVal sCuentaOrigen As String, ByRef oProyPagos As Fachada.SRVLorrinix7.ProyPagos, ByVal fpago As String) As System.Xml.Linq.XElement
            Dim inValue As SRVLorrinix7.procPagosProYPagosRequest = New SRVLorrinix7.procPagosProYPagosRequest()
            inValue.isIdLorrinix = isIdLorrinix
            ' sValor is a Decimal, so an amount such as 1500.25 keeps its exact decimal digits in
            ' the request rather than being rounded through floating point.
            inValue.sValor = sValor
            inValue.sPagaduria = sPagaduria
            inValue.sUrlStorage = sUrlStorage
            inValue.sModeloVenta = sModeloVenta
            inValue.sIUEmpresa = sIUEmpresa
            inValue.sTDocEmpresa = sTDocEmpresa
            inValue.sCuentaOrigen = sCuentaOrigen
            ' This line and the assignment after the reply are the only places the ByRef
            ' oProyPagos is read and written. The request carries the caller's current object out.
            inValue.oProyPagos = oProyPagos
            inValue.fpago = fpago
            ' Casting Me to ISRVLorrinix calls the interface member, which is the request overload
            ' above and forwards to the channel. This plain-parameter overload has no Implements
            ' clause, so it is not part of the contract.
            Dim retVal As SRVLorrinix7.procPagosProYPagosResponse = CType(Me,ISRVLorrinix).procPagosProYPagos(inValue)
            ' The ByRef value is written before the return, so the caller sees the new object as
            ' soon as it gets the XElement. If the call throws, neither this line nor the return
            ' runs, and the caller's variable keeps its old reference.
            oProyPagos = retVal.oProyPagos
            Return retVal.procPagosProYPagosResult
        End Function
        
        Public Function procPagosProYPagosAsync(ByVal request As SRVLorrinix7.procPagosProYPagosRequest) As System.Threading.Tasks.Task(Of SRVLorrinix7.procPagosProYPagosResponse) Implements ISRVLorrinix.procPagosProYPagosAsync
            ' The async form only takes and returns the request and response objects. Callers read
            ' procPagosProYPagosResult and oProyPagos from the completed response themselves; no
            ' ByRef unpacking happens.
            Return MyBase.Channel.procPagosProYPagosAsync(request)
        End Function
        
        Public Function validacionProYPagos(ByVal idLorrinix As String, ByVal idPrestamo As String, ByVal sProcesos As String, ByVal sCtivo As String) As String Implements ISRVLorrinix.validacionProYPagos
            ' Returns a plain String rather than an XElement. The four Strings are positional,
            ' with the identifier first under the name idLorrinix.
            Return MyBase.Channel.validacionProYPagos(idLorrinix, idPrestamo, sProcesos, sCtivo)
        End Function
        
        Public Function validacionProYPagosAsync(ByVal idLorrinix As String, ByVal idPrestamo As String, ByVal sProcesos As String, ByVal sCtivo As String) As System.Threading.Tasks.Task(Of String) Implements ISRVLorrinix.validacionProYPagosAsync
            Return MyBase.Channel.validacionProYPagosAsync(idLorrinix, idPrestamo, sProcesos, sCtivo)
        End Function
        
        Public Function PortalBuscarPersona(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.PortalBuscarPersona
            ' The document type comes before the number here, the order that cargarGraficasNiv1
            ' and Autenticacion also use after the identifier.
            Return MyBase.Channel.PortalBuscarPersona(isIdLorrinix, isTDoc, isNDoc)
        End Function
        
        Public Function PortalBuscarPersonaAsync(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.PortalBuscarPersonaAsync
            Return MyBase.Channel.PortalBuscarPersonaAsync(isIdLorrinix, isTDoc, isNDoc)
        End Function
        
        Public Function PortalBuscarUsuario(ByVal isIdLorrinix As String, ByVal isIdUsuario As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.PortalBuscarUsuario
            ' Looks up by a single user identifier instead of the type and number pair used by
            ' PortalBuscarPersona.
            Return MyBase.Channel.PortalBuscarUsuario(isIdLorrinix, isIdUsuario)
        End Function
        
        Public Function PortalBuscarUsuarioAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.PortalBuscarUsuarioAsync
            Return MyBase.Channel.PortalBuscarUsuarioAsync(isIdLorrinix, isIdUsuario)
        End Function
        
        ''' <summary>
        ''' valorBusqueda comes before idLorrinix, the reverse of most calls here. Both are Strings,
        ''' so the compiler cannot catch a swap.
        ''' </summary>
        Public Function traerUsuariosNomApeCC(ByVal valorBusqueda As String, ByVal idLorrinix As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.traerUsuariosNomApeCC
            Return MyBase.Channel.traerUsuariosNomApeCC(valorBusqueda, idLorrinix)
        End Function
        
        Public Function traerUsuariosNomApeCCAsync(ByVal valorBusqueda As String, ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.traerUsuariosNomApeCCAsync
            Return MyBase.Channel.traerUsuariosNomApeCCAsync(valorBusqueda, idLorrinix)
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function EvaluarRTA(ByVal request As SRVLorrinix7.EvaluarRTARequest) As SRVLorrinix7.EvaluarRTAResponse Implements ISRVLorrinix.EvaluarRTA
            Return MyBase.Channel.EvaluarRTA(request)
        End Function
        
        ''' <summary>
        ''' All three Strings are in-out. Each is copied into the request, and after the reply each
        ''' caller variable is overwritten with the response field of the same name. The Boolean
        ''' returned is EvaluarRTAResult. Example: variables g, c and m go out as gxDocumento,
        ''' Codigo and Mensaje, and come back holding retVal's values even when the service did not
        ''' change them.
        ''' </summary>
        Public Function EvaluarRTA(ByRef gxDocumento As String, ByRef Codigo As String, ByRef Mensaje As String) As Boolean
            Dim inValue As SRVLorrinix7.EvaluarRTARequest = New SRVLorrinix7.EvaluarRTARequest()
            inValue.gxDocumento = gxDocumento
            inValue.Codigo = Codigo
            inValue.Mensaje = Mensaje
            ' Uses the same interface cast as procPagosProYPagos, so the call reaches the request
            ' overload and then the channel.
            Dim retVal As SRVLorrinix7.EvaluarRTAResponse = CType(Me,ISRVLorrinix).EvaluarRTA(inValue)
            ' The write-back order is gxDocumento, Codigo, then Mensaje. If the call throws before
            ' here, none of the three caller variables changes.
            gxDocumento = retVal.gxDocumento
            Codigo = retVal.Codigo
            Mensaje = retVal.Mensaje
            Return retVal.EvaluarRTAResult
        End Function
        
        Public Function EvaluarRTAAsync(ByVal request As SRVLorrinix7.EvaluarRTARequest) As System.Threading.Tasks.Task(Of SRVLorrinix7.EvaluarRTAResponse) Implements ISRVLorrinix.EvaluarRTAAsync
            ' As with procPagosProYPagosAsync, the caller gets the whole EvaluarRTAResponse and
            ' reads the three Strings and the Boolean from it. Its own variables are not updated.
            Return MyBase.Channel.EvaluarRTAAsync(request)
        End Function
        
        Public Sub crearNegocio(ByVal isIdLorrinix As String) Implements ISRVLorrinix.crearNegocio
            ' No reply value comes back. Returning normally, or an exception from the channel, is
            ' the only signal the caller gets.
            MyBase.Channel.crearNegocio(isIdLorrinix)
        End Sub
        
        Public Function crearNegocioAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task Implements ISRVLorrinix.crearNegocioAsync
            ' A non-generic Task: awaiting it reports only completion or an exception, never a
            ' result.
            Return MyBase.Channel.crearNegocioAsync(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Each list call from here through actualizarValoresCapturasDinamicasLocal takes only the
        ''' identifier and returns the service's XElement unchanged.
        ''' </summary>
        Public Function trx_Lista(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.trx_Lista
            Return MyBase.Channel.trx_Lista(isIdLorrinix)
        End Function
        
        Public Function trx_ListaAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.trx_ListaAsync
            Return MyBase.Channel.trx_ListaAsync(isIdLorrinix)
        End Function
        
        Public Function trx_CtivosxFondo(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.trx_CtivosxFondo
            Return MyBase.Channel.trx_CtivosxFondo(isIdLorrinix)
        End Function
        
        Public Function trx_CtivosxFondoAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.trx_CtivosxFondoAsync
            Return MyBase.Channel.trx_CtivosxFondoAsync(isIdLorrinix)
        End Function
        
        Public Function predefinida_Lista(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.predefinida_Lista
            Return MyBase.Channel.predefinida_Lista(isIdLorrinix)
        End Function
        
        Public Function predefinida_ListaAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.predefinida_ListaAsync
            Return MyBase.Channel.predefinida_ListaAsync(isIdLorrinix)
        End Function
        
        Public Function tercero_lista(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.tercero_lista
            Return MyBase.Channel.tercero_lista(isIdLorrinix)
        End Function
        
        Public Function tercero_listaAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.tercero_listaAsync
            Return MyBase.Channel.tercero_listaAsync(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Despite being an update call, it takes only the identifier. Anything it changes is
        ''' decided on the service side, and the outcome is reported inside the returned XElement.
        ''' </summary>
        Public Function actualizarValoresCapturasDinamicasLocal(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.actualizarValoresCapturasDinamicasLocal
            Return MyBase.Channel.actualizarValoresCapturasDinamicasLocal(isIdLorrinix)
        End Function
        
        Public Function actualizarValoresCapturasDinamicasLocalAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.actualizarValoresCapturasDinamicasLocalAsync
            Return MyBase.Channel.actualizarValoresCapturasDinamicasLocalAsync(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Shares the (isIdLorrinix, isIdPrestamo) pair with cargarPlanNovedades. The two calls
        ''' accept the same arguments and differ only in which service operation they reach.
        ''' </summary>
        Public Function cargarVXFPrestamo(ByVal isIdLorrinix As String, ByVal isIdPrestamo As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.cargarVXFPrestamo
            Return MyBase.Channel.cargarVXFPrestamo(isIdLorrinix, isIdPrestamo)
        End Function
        
        Public Function cargarVXFPrestamoAsync(ByVal isIdLorrinix As String, ByVal isIdPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.cargarVXFPrestamoAsync
            Return MyBase.Channel.cargarVXFPrestamoAsync(isIdLorrinix, isIdPrestamo)
        End Function
        
        ''' <summary>
        ''' Level one takes the identifier and a document type and number. Level two inserts
        ''' isIdRegional after the identifier. Level three drops the document pair and takes
        ''' isIdOficina instead.
        ''' </summary>
        Public Function cargarGraficasNiv1(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.cargarGraficasNiv1
            Return MyBase.Channel.cargarGraficasNiv1(isIdLorrinix, isTDoc, isNDoc)
        End Function
        
        Public Function cargarGraficasNiv1Async(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.cargarGraficasNiv1Async
            Return MyBase.Channel.cargarGraficasNiv1Async(isIdLorrinix, isTDoc, isNDoc)
        End Function
        
        ''' <summary>
        ''' isIdRegional sits between the identifier and isTDoc. A call adapted from level one needs
        ''' that argument inserted in the second position, not appended at the end.
        ''' </summary>
        Public Function cargarGraficasNiv2(ByVal isIdLorrinix As String, ByVal isIdRegional As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.cargarGraficasNiv2
            Return MyBase.Channel.cargarGraficasNiv2(isIdLorrinix, isIdRegional, isTDoc, isNDoc)
        End Function
        
        Public Function cargarGraficasNiv2Async(ByVal isIdLorrinix As String, ByVal isIdRegional As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.cargarGraficasNiv2Async
            Return MyBase.Channel.cargarGraficasNiv2Async(isIdLorrinix, isIdRegional, isTDoc, isNDoc)
        End Function
        
        ''' <summary>
        ''' Only two Strings: an office identifier in place of the document pair used by the first
        ''' two levels.
        ''' </summary>
        Public Function cargarGraficasNiv3(ByVal isIdLorrinix As String, ByVal isIdOficina As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.cargarGraficasNiv3
            Return MyBase.Channel.cargarGraficasNiv3(isIdLorrinix, isIdOficina)
        End Function
        
        Public Function cargarGraficasNiv3Async(ByVal isIdLorrinix As String, ByVal isIdOficina As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.cargarGraficasNiv3Async
            Return MyBase.Channel.cargarGraficasNiv3Async(isIdLorrinix, isIdOficina)
        End Function
        
        ''' <summary>
        ''' The same argument pair as cargarVXFPrestamo, forwarded unchanged.
        ''' </summary>
        Public Function cargarPlanNovedades(ByVal isIdLorrinix As String, ByVal isIdPrestamo As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.cargarPlanNovedades
            Return MyBase.Channel.cargarPlanNovedades(isIdLorrinix, isIdPrestamo)
        End Function
        
        Public Function cargarPlanNovedadesAsync(ByVal isIdLorrinix As String, ByVal isIdPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.cargarPlanNovedadesAsync
            Return MyBase.Channel.cargarPlanNovedadesAsync(isIdLorrinix, isIdPrestamo)
        End Function
        
        ''' <summary>
        ''' Has the same three-String signature as traerMenuDinamicoSECOpcionesGeneral and
        ''' obtenerSECOpcionesConfGeneral. Calling one in place of another compiles, so only the
        ''' method name selects the operation.
        ''' </summary>
        Public Function traerMenuDinamicoSECOpciones(ByVal isIdLorrinix As String, ByVal isAplicacion As String, ByVal isPerfil As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.traerMenuDinamicoSECOpciones
            Return MyBase.Channel.traerMenuDinamicoSECOpciones(isIdLorrinix, isAplicacion, isPerfil)
        End Function
        
        Public Function traerMenuDinamicoSECOpcionesAsync(ByVal isIdLorrinix As String, ByVal isAplicacion As String, ByVal isPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.traerMenuDinamicoSECOpcionesAsync
            Return MyBase.Channel.traerMenuDinamicoSECOpcionesAsync(isIdLorrinix, isAplicacion, isPerfil)
        End Function
        
        Public Function traerMenuDinamicoSECOpcionesGeneral(ByVal isIdLorrinix As String, ByVal isAplicacion As String, ByVal isPerfil As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.traerMenuDinamicoSECOpcionesGeneral
            Return MyBase.Channel.traerMenuDinamicoSECOpcionesGeneral(isIdLorrinix, isAplicacion, isPerfil)
        End Function
        
        Public Function traerMenuDinamicoSECOpcionesGeneralAsync(ByVal isIdLorrinix As String, ByVal isAplicacion As String, ByVal isPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.traerMenuDinamicoSECOpcionesGeneralAsync
            Return MyBase.Channel.traerMenuDinamicoSECOpcionesGeneralAsync(isIdLorrinix, isAplicacion, isPerfil)
        End Function
        
        ''' <summary>
        ''' The import and export template calls have identical four-String signatures. The method
        ''' name is the only thing that tells them apart, and sValor here is a String, unlike the
        ''' Decimal in procPagosProYPagos.
        ''' </summary>
        Public Function cargarPlantillaImportar(ByVal isIdLorrinix As String, ByVal sIdProceso As String, ByVal sTipo As String, ByVal sValor As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.cargarPlantillaImportar
            Return MyBase.Channel.cargarPlantillaImportar(isIdLorrinix, sIdProceso, sTipo, sValor)
        End Function
        
        Public Function cargarPlantillaImportarAsync(ByVal isIdLorrinix As String, ByVal sIdProceso As String, ByVal sTipo As String, ByVal sValor As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.cargarPlantillaImportarAsync
            Return MyBase.Channel.cargarPlantillaImportarAsync(isIdLorrinix, sIdProceso, sTipo, sValor)
        End Function
        
        Public Function cargarPlantillaExportar(ByVal isIdLorrinix As String, ByVal sIdProceso As String, ByVal sTipo As String, ByVal sValor As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.cargarPlantillaExportar
            Return MyBase.Channel.cargarPlantillaExportar(isIdLorrinix, sIdProceso, sTipo, sValor)
        End Function
        
        Public Function cargarPlantillaExportarAsync(ByVal isIdLorrinix As String, ByVal sIdProceso As String, ByVal sTipo As String, ByVal sValor As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.cargarPlantillaExportarAsync
            Return MyBase.Channel.cargarPlantillaExportarAsync(isIdLorrinix, sIdProceso, sTipo, sValor)
        End Function
        
        ''' <summary>
        ''' The identifier is named idLorrinix here. The Totales object is serialized as passed, and
        ''' the result is only an XElement.
        ''' </summary>
        Public Function insertTotales(ByVal idLorrinix As String, ByVal oTotales As Fachada.SRVLorrinix7.Totales) As System.Xml.Linq.XElement Implements ISRVLorrinix.insertTotales
            Return MyBase.Channel.insertTotales(idLorrinix, oTotales)
        End Function
        
        Public Function insertTotalesAsync(ByVal idLorrinix As String, ByVal oTotales As Fachada.SRVLorrinix7.Totales) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.insertTotalesAsync
            Return MyBase.Channel.insertTotalesAsync(idLorrinix, oTotales)
        End Function
        
        ''' <summary>
        ''' Forty-two parameters, forwarded positionally. The types mix: idCapital is a Double,
        ''' while idInteres, idInteresMora, isCapitalActual, idCtivo and the admin and HV amounts
        ''' are Decimal. isClaIntereses is a Long, and iiPlazo, isCuotasPagadas, iiAprox and
        ''' iiFAdminIncluido are Integers. Long runs of adjacent Strings, such as isAsociado1
        ''' through isAdicionales, compile even when swapped.
        ''' </summary>
        Public Function usuario_CrearPrestamo(ByVal isIdLorrinix As String, ByVal isUsuarioActual As String, ByVal isPrestarDinero As Boolean, ByVal isCliente As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isDescripcion As String, ByVal ifFechaEfectiva As Date, ByVal idCapital As Double, ByVal idInteres As Decimal, ByVal idInteresMora As Decimal, ByVal iiPlazo As Integer, ByVal isTipoPrestamo As String, ByVal isClaIntereses As Long, ByVal idFechaSaldo As Date, ByVal isCuotasPagadas As Integer, ByVal isCapitalActual As Decimal, ByVal ixSolidarios As String, ByVal ixCExtras As String, ByVal isProducto As String, ByVal isLinea As String, ByVal idCtivo As Decimal, ByVal idSEGFactor As Decimal, ByVal isSEGTApl As String, ByVal iiAprox As Integer, ByVal isEmpresa As String, ByVal idValorAdmin As Decimal, ByVal iiFAdminIncluido As Integer, ByVal idHVPTotal As Decimal, ByVal idHVPParcial As Decimal, ByVal idHVAdmin As Decimal, ByVal idHVPLazo As Decimal, ByVal saldoSfd As String, ByVal isAsociado1 As String, ByVal isAsociado2 As String, ByVal isAsociado3 As String, ByVal isSolicitud As String, ByVal isPGCodigo As String, ByVal isOFCodigo As String, ByVal isComercial As String, ByVal isKAsociada As String, ByVal isAdicionales As String) As System.Xml.Linq.XElement Implements ISRVLorrinix.usuario_CrearPrestamo
            ' The forwarded list repeats the parameter order one for one. Adding or moving a
            ' parameter means changing both the signature and this call, and likewise in the Async
            ' twin.
            Return MyBase.Channel.usuario_CrearPrestamo(isIdLorrinix, isUsuarioActual, isPrestarDinero, isCliente, isTDoc, isNDoc, isDescripcion, ifFechaEfectiva, idCapital, idInteres, 
                    idInteresMora, iiPlazo, isTipoPrestamo, isClaIntereses, idFechaSaldo, isCuotasPagadas, isCapitalActual, ixSolidarios, ixCExtras, isProducto, isLinea, 
                    idCtivo, idSEGFactor, isSEGTApl, iiAprox, isEmpresa, idValorAdmin, iiFAdminIncluido, idHVPTotal, idHVPParcial, idHVAdmin, idHVPLazo, 
                    saldoSfd, isAsociado1, isAsociado2, isAsociado3, isSolicitud, isPGCodigo, isOFCodigo, isComercial, isKAsociada, isAdicionales)
        End Function
        
        Public Function usuario_CrearPrestamoAsync(ByVal isIdLorrinix As String, ByVal isUsuarioActual As String, ByVal isPrestarDinero As Boolean, ByVal isCliente As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isDescripcion As String, ByVal ifFechaEfectiva As Date, ByVal idCapital As Double, ByVal idInteres As Decimal, ByVal idInteresMora As Decimal, ByVal iiPlazo As Integer, ByVal isTipoPrestamo As String, ByVal isClaIntereses As Long, ByVal idFechaSaldo As Date, ByVal isCuotasPagadas As Integer, ByVal isCapitalActual As Decimal, ByVal ixSolidarios As String, ByVal ixCExtras As String, ByVal isProducto As String, ByVal isLinea As String, ByVal idCtivo As Decimal, ByVal idSEGFactor As Decimal, ByVal isSEGTApl As String, ByVal iiAprox As Integer, ByVal isEmpresa As String, ByVal idValorAdmin As Decimal, ByVal iiFAdminIncluido As Integer, ByVal idHVPTotal As Decimal, ByVal idHVPParcial As Decimal, ByVal idHVAdmin As Decimal, ByVal idHVPLazo As Decimal, ByVal saldoSfd As String, ByVal isAsociado1 As String, ByVal isAsociado2 As String, ByVal isAsociado3 As String, ByVal isSolicitud As String, ByVal isPGCodigo As String, ByVal isOFCodigo As String, ByVal isComercial As String, ByVal isKAsociada As String, ByVal isAdicionales As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements ISRVLorrinix.usuario_CrearPrestamoAsync
            ' Mirrors the synchronous call argument for argument. The two signatures must change
            ' together or they will no longer match their interface members.
            Return MyBase.Channel.usuario_CrearPrestamoAsync(isIdLorrinix, isUsuarioActual, isPrestarDinero, isCliente, isTDoc, isNDoc, isDescripcion, ifFechaEfectiva, idCapital, idInteres, 
                    idInteresMora, iiPlazo, isTipoPrestamo, isClaIntereses, idFechaSaldo, isCuotasPagadas, isCapitalActual, ixSolidarios, ixCExtras, isProducto, isLinea, 
                    idCtivo, idSEGFactor, isSEGTApl, iiAprox, isEmpresa, idValorAdmin, iiFAdminIncluido, idHVPTotal, idHVPParcial, idHVAdmin, idHVPLazo, 
                    saldoSfd, isAsociado1, isAsociado2, isAsociado3, isSolicitud, isPGCodigo, isOFCodigo, isComercial, isKAsociada, isAdicionales)
        End Function
    End Class
End Namespace
