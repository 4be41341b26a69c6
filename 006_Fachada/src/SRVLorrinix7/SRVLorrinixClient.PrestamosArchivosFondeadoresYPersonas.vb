' Implements each operation of the ISRVLorrinix contract as a pass-through on a WCF client, which
' is how callers reach loan, journal-movement, file, funder (fondeador), person and company-setup
' operations on the remote service. Every member hands its arguments, unchanged and in the same
' order, to MyBase.Channel, the typed proxy that ClientBase builds for the contract, and returns
' whatever that proxy returns. Each operation comes as a pair: a blocking form, and an Async form
' that returns the proxy's Task without awaiting it. The only state the methods share is that one
' channel, so a fault in any call affects every later call on the same client instance. No method
' validates, converts or catches anything, so all rules about argument formats and meanings belong
' to the service.
Imports System.ServiceModel


Namespace SRVLorrinix7
    
    Partial Public Class SRVLorrinixClient
        Inherits System.ServiceModel.ClientBase(Of Global.Fachada.SRVLorrinix7.ISRVLorrinix)
        Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix
        
        ''' <summary>
        ''' Blocking call that passes 41 positional arguments to the service and returns its
        ''' XElement reply as is. Most neighbouring parameters share a type, such as the four
        ''' Decimals from idHVPTotal to idHVPLazo or the run of Strings from isAsociado1 to
        ''' isKAsociada. Swapping two of them still compiles and sends the wrong values, so always
        ''' match arguments by name against this signature. The prefixes do not reliably give the
        ''' type: isClaIntereses is Long, isCuotasPagadas is Integer and isCapitalActual is Decimal.
        ''' </summary>
        Public Function usuario_ModPrestamo(ByVal isIdkatios As String, ByVal isUsuarioActual As String, ByVal isPrestarDinero As Boolean, ByVal isUsuario As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isDescripcion As String, ByVal ifFechaEfectiva As Date, ByVal idCapital As Double, ByVal idInteres As Decimal, ByVal idInteresMora As Decimal, ByVal iiPlazo As Integer, ByVal isTipoPrestamo As String, ByVal isClaIntereses As Long, ByVal idFechaSaldo As Date, ByVal isCuotasPagadas As Integer, ByVal isCapitalActual As Decimal, ByVal ixSolidarios As String, ByVal ixCExtras As String, ByVal isProducto As String, ByVal isLinea As String, ByVal idCtivo As Decimal, ByVal idSEGFactor As Decimal, ByVal isSEGTApl As String, ByVal isEmpresa As String, ByVal idIdPrestamo As Long, ByVal idValorAdmin As Decimal, ByVal iiFAdminIncluido As Integer, ByVal idHVPTotal As Decimal, ByVal idHVPParcial As Decimal, ByVal idHVAdmin As Decimal, ByVal idHVPLazo As Decimal, ByVal isAsociado1 As String, ByVal isAsociado2 As String, ByVal isAsociado3 As String, ByVal isSolicitud As String, ByVal isPGCodigo As String, ByVal isOFCodigo As String, ByVal isComercial As String, ByVal isKAsociada As String, ByVal isAdicionales As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.usuario_ModPrestamo
            ' idCapital is the only Double among the amounts. A Decimal the caller passes widens
            ' implicitly to the nearest Double before it is sent, so a value such as 0.1 reaches
            ' the service as a binary approximation, unlike the Decimal fields next to it.
            Return MyBase.Channel.usuario_ModPrestamo(isIdkatios, isUsuarioActual, isPrestarDinero, isUsuario, isTDoc, isNDoc, isDescripcion, ifFechaEfectiva, idCapital, idInteres, idInteresMora, iiPlazo, isTipoPrestamo, isClaIntereses, idFechaSaldo, isCuotasPagadas, isCapitalActual, ixSolidarios, ixCExtras, isProducto, isLinea, idCtivo, idSEGFactor, isSEGTApl, isEmpresa, idIdPrestamo, idValorAdmin, iiFAdminIncluido, idHVPTotal, idHVPParcial, idHVAdmin, idHVPLazo, isAsociado1, isAsociado2, isAsociado3, isSolicitud, isPGCodigo, isOFCodigo, isComercial, isKAsociada, isAdicionales)
        End Function
        
        ''' <summary>
        ''' Same 41 parameters in the same order as the blocking form, because both implement
        ''' members of ISRVLorrinix. A change to one signature must be made to the interface and to
        ''' this twin as well, or the Implements clause stops compiling.
        ''' </summary>
        Public Function usuario_ModPrestamoAsync(ByVal isIdkatios As String, ByVal isUsuarioActual As String, ByVal isPrestarDinero As Boolean, ByVal isUsuario As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isDescripcion As String, ByVal ifFechaEfectiva As Date, ByVal idCapital As Double, ByVal idInteres As Decimal, ByVal idInteresMora As Decimal, ByVal iiPlazo As Integer, ByVal isTipoPrestamo As String, ByVal isClaIntereses As Long, ByVal idFechaSaldo As Date, ByVal isCuotasPagadas As Integer, ByVal isCapitalActual As Decimal, ByVal ixSolidarios As String, ByVal ixCExtras As String, ByVal isProducto As String, ByVal isLinea As String, ByVal idCtivo As Decimal, ByVal idSEGFactor As Decimal, ByVal isSEGTApl As String, ByVal isEmpresa As String, ByVal idIdPrestamo As Long, ByVal idValorAdmin As Decimal, ByVal iiFAdminIncluido As Integer, ByVal idHVPTotal As Decimal, ByVal idHVPParcial As Decimal, ByVal idHVAdmin As Decimal, ByVal idHVPLazo As Decimal, ByVal isAsociado1 As String, ByVal isAsociado2 As String, ByVal isAsociado3 As String, ByVal isSolicitud As String, ByVal isPGCodigo As String, ByVal isOFCodigo As String, ByVal isComercial As String, ByVal isKAsociada As String, ByVal isAdicionales As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.usuario_ModPrestamoAsync
            ' The proxy's Task is returned without being awaited. An exception the proxy raises
            ' before it hands back a task, such as one from a channel that has already faulted,
            ' comes straight out of this method, while errors reported later show up only when the
            ' caller awaits the task.
            Return MyBase.Channel.usuario_ModPrestamoAsync(isIdkatios, isUsuarioActual, isPrestarDinero, isUsuario, isTDoc, isNDoc, isDescripcion, ifFechaEfectiva, idCapital, idInteres, idInteresMora, iiPlazo, isTipoPrestamo, isClaIntereses, idFechaSaldo, isCuotasPagadas, isCapitalActual, ixSolidarios, ixCExtras, isProducto, isLinea, idCtivo, idSEGFactor, isSEGTApl, isEmpresa, idIdPrestamo, idValorAdmin, iiFAdminIncluido, idHVPTotal, idHVPParcial, idHVAdmin, idHVPLazo, isAsociado1, isAsociado2, isAsociado3, isSolicitud, isPGCodigo, isOFCodigo, isComercial, isKAsociada, isAdicionales)
        End Function
        
        ''' <summary>
        ''' Both identifiers are Strings, so the loan id travels as text here even though
        ''' usuario_ModPrestamo takes idIdPrestamo as Long. The caller formats the number, and this
        ''' method does not check it.
        ''' </summary>
        Public Function prestamo_getAmortizacion(ByVal isIdLorrinix As String, ByVal isIdPrestamo As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.prestamo_getAmortizacion
            Return MyBase.Channel.prestamo_getAmortizacion(isIdLorrinix, isIdPrestamo)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of prestamo_getAmortizacion, with the same two String arguments in the
        ''' same order.
        ''' </summary>
        Public Function prestamo_getAmortizacionAsync(ByVal isIdLorrinix As String, ByVal isIdPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.prestamo_getAmortizacionAsync
            Return MyBase.Channel.prestamo_getAmortizacionAsync(isIdLorrinix, isIdPrestamo)
        End Function
        
        ''' <summary>
        ''' Three Strings in a row with no type difference between them, so a transposed isIdUsuario
        ''' and isAplicacion still compiles and produces a different query on the service.
        ''' </summary>
        Public Function prestamo_listado(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isAplicacion As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.prestamo_listado
            Return MyBase.Channel.prestamo_listado(isIdLorrinix, isIdUsuario, isAplicacion)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of prestamo_listado. The returned Task carries the same XElement the
        ''' blocking form would return.
        ''' </summary>
        Public Function prestamo_listadoAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isAplicacion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.prestamo_listadoAsync
            Return MyBase.Channel.prestamo_listadoAsync(isIdLorrinix, isIdUsuario, isAplicacion)
        End Function
        
        ''' <summary>
        ''' Takes only the tenant identifier, so any narrowing of the result is done by the service
        ''' and not by this client.
        ''' </summary>
        Public Function prestamo_listado_Clasificado(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.prestamo_listado_Clasificado
            Return MyBase.Channel.prestamo_listado_Clasificado(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of prestamo_listado_Clasificado, taking only the identifier.
        ''' </summary>
        Public Function prestamo_listado_ClasificadoAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.prestamo_listado_ClasificadoAsync
            Return MyBase.Channel.prestamo_listado_ClasificadoAsync(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' ilIdDiario is the only numeric key, and Fecha is a real Date. The four trailing Strings
        ''' (Memo, Nombre, Dato1, Dato2) are positional and interchangeable at compile time.
        ''' </summary>
        Public Function Movimiento_Actualizar(ByVal isIdLorrinix As String, ByVal ilIdDiario As Long, ByVal Fecha As Date, ByVal Memo As String, ByVal Nombre As String, ByVal Dato1 As String, ByVal Dato2 As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.Movimiento_Actualizar
            Return MyBase.Channel.Movimiento_Actualizar(isIdLorrinix, ilIdDiario, Fecha, Memo, Nombre, Dato1, Dato2)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of Movimiento_Actualizar, with the same seven arguments in the same
        ''' order.
        ''' </summary>
        Public Function Movimiento_ActualizarAsync(ByVal isIdLorrinix As String, ByVal ilIdDiario As Long, ByVal Fecha As Date, ByVal Memo As String, ByVal Nombre As String, ByVal Dato1 As String, ByVal Dato2 As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.Movimiento_ActualizarAsync
            Return MyBase.Channel.Movimiento_ActualizarAsync(isIdLorrinix, ilIdDiario, Fecha, Memo, Nombre, Dato1, Dato2)
        End Function
        
        ''' <summary>
        ''' Takes the same ilIdDiario Long key as Movimiento_Actualizar, so a journal entry is
        ''' addressed identically by both operations.
        ''' </summary>
        Public Function Movimiento_Reversar(ByVal isIdLorrinix As String, ByVal ilIdDiario As Long) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.Movimiento_Reversar
            Return MyBase.Channel.Movimiento_Reversar(isIdLorrinix, ilIdDiario)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of Movimiento_Reversar. The returned Task yields the service's
        ''' XElement reply.
        ''' </summary>
        Public Function Movimiento_ReversarAsync(ByVal isIdLorrinix As String, ByVal ilIdDiario As Long) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.Movimiento_ReversarAsync
            Return MyBase.Channel.Movimiento_ReversarAsync(isIdLorrinix, ilIdDiario)
        End Function
        
        ''' <summary>
        ''' A Sub, so the caller gets no reply. A failure can surface only as an exception thrown
        ''' out of the proxy call. The MemoryStream is handed to the proxy as is, and this method
        ''' neither rewinds it nor disposes it.
        ''' </summary>
        Public Sub archivosUsuario(ByVal archivo As System.IO.MemoryStream, ByVal IdLorrinix As String, ByVal Extension As String, ByVal update As Boolean, ByVal nombreArchivo As String, ByVal idUsuario As String, ByVal ultimaFechaMod As Date) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.archivosUsuario
            MyBase.Channel.archivosUsuario(archivo, IdLorrinix, Extension, update, nombreArchivo, idUsuario, ultimaFechaMod)
        End Sub
        
        ''' <summary>
        ''' Returns the non-generic Task, so awaiting it yields no value. Completion without an
        ''' exception is the only success signal.
        ''' </summary>
        Public Function archivosUsuarioAsync(ByVal archivo As System.IO.MemoryStream, ByVal IdLorrinix As String, ByVal Extension As String, ByVal update As Boolean, ByVal nombreArchivo As String, ByVal idUsuario As String, ByVal ultimaFechaMod As Date) As System.Threading.Tasks.Task Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.archivosUsuarioAsync
            Return MyBase.Channel.archivosUsuarioAsync(archivo, IdLorrinix, Extension, update, nombreArchivo, idUsuario, ultimaFechaMod)
        End Function
        
        ''' <summary>
        ''' Same shape as archivosUsuario, except that the content is named by the ruta String
        ''' instead of being sent as a stream, and it lacks the name, user and date arguments.
        ''' </summary>
        Public Sub archivosUsuarioLocal(ByVal ruta As String, ByVal IdLorrinix As String, ByVal Extension As String, ByVal update As Boolean) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.archivosUsuarioLocal
            MyBase.Channel.archivosUsuarioLocal(ruta, IdLorrinix, Extension, update)
        End Sub
        
        ''' <summary>
        ''' Asynchronous twin of archivosUsuarioLocal. It returns a value-less Task, like
        ''' archivosUsuarioAsync.
        ''' </summary>
        Public Function archivosUsuarioLocalAsync(ByVal ruta As String, ByVal IdLorrinix As String, ByVal Extension As String, ByVal update As Boolean) As System.Threading.Tasks.Task Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.archivosUsuarioLocalAsync
            Return MyBase.Channel.archivosUsuarioLocalAsync(ruta, IdLorrinix, Extension, update)
        End Function
        
        ''' <summary>
        ''' Takes the same arguments as archivosUsuario minus the leading stream, in the same order.
        ''' This lets a caller send the descriptive fields with no content by dropping the first
        ''' argument.
        ''' </summary>
        Public Sub datosArchivos(ByVal IdLorrinix As String, ByVal Extension As String, ByVal update As Boolean, ByVal nombreArchivo As String, ByVal idUsuario As String, ByVal ultimaFechaMod As Date) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.datosArchivos
            MyBase.Channel.datosArchivos(IdLorrinix, Extension, update, nombreArchivo, idUsuario, ultimaFechaMod)
        End Sub
        
        ''' <summary>
        ''' Asynchronous form of datosArchivos. Only a thrown or faulted outcome tells the caller
        ''' anything.
        ''' </summary>
        Public Function datosArchivosAsync(ByVal IdLorrinix As String, ByVal Extension As String, ByVal update As Boolean, ByVal nombreArchivo As String, ByVal idUsuario As String, ByVal ultimaFechaMod As Date) As System.Threading.Tasks.Task Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.datosArchivosAsync
            Return MyBase.Channel.datosArchivosAsync(IdLorrinix, Extension, update, nombreArchivo, idUsuario, ultimaFechaMod)
        End Function
        
        ''' <summary>
        ''' Argument order is user first, then tenant identifier. getXMLArchivos below takes the
        ''' identifier alone.
        ''' </summary>
        Public Function getXMLArchivosUsuario(ByVal Usuario As String, ByVal idLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getXMLArchivosUsuario
            Return MyBase.Channel.getXMLArchivosUsuario(Usuario, idLorrinix)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of getXMLArchivosUsuario, with the same two Strings in the same order.
        ''' </summary>
        Public Function getXMLArchivosUsuarioAsync(ByVal Usuario As String, ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getXMLArchivosUsuarioAsync
            Return MyBase.Channel.getXMLArchivosUsuarioAsync(Usuario, idLorrinix)
        End Function
        
        ''' <summary>
        ''' Takes only the identifier, with no user filter, in contrast to getXMLArchivosUsuario.
        ''' </summary>
        Public Function getXMLArchivos(ByVal IdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getXMLArchivos
            Return MyBase.Channel.getXMLArchivos(IdLorrinix)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of getXMLArchivos.
        ''' </summary>
        Public Function getXMLArchivosAsync(ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getXMLArchivosAsync
            Return MyBase.Channel.getXMLArchivosAsync(IdLorrinix)
        End Function
        
        ''' <summary>
        ''' A Sub with four Strings, and the tenant identifier comes last. Because nothing is
        ''' returned, a logging failure is visible only as an exception from the proxy. Calling it
        ''' from an error handler can therefore throw again.
        ''' </summary>
        Public Sub agregarLog(ByVal Observacion As String, ByVal Tipo As String, ByVal DescripcionErr As String, ByVal IdLorrinix As String) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.agregarLog
            MyBase.Channel.agregarLog(Observacion, Tipo, DescripcionErr, IdLorrinix)
        End Sub
        
        ''' <summary>
        ''' Asynchronous twin of agregarLog. An unobserved faulted Task here loses the error
        ''' silently unless the caller awaits or inspects it.
        ''' </summary>
        Public Function agregarLogAsync(ByVal Observacion As String, ByVal Tipo As String, ByVal DescripcionErr As String, ByVal IdLorrinix As String) As System.Threading.Tasks.Task Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.agregarLogAsync
            Return MyBase.Channel.agregarLogAsync(Observacion, Tipo, DescripcionErr, IdLorrinix)
        End Function
        
        ''' <summary>
        ''' Five positional Strings with no tenant identifier among them, unlike most operations in
        ''' this client.
        ''' </summary>
        Public Sub moverArchivos(ByVal foldError As String, ByVal usuario As String, ByVal ruta As String, ByVal Extension As String, ByVal nombreArchivo As String) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.moverArchivos
            MyBase.Channel.moverArchivos(foldError, usuario, ruta, Extension, nombreArchivo)
        End Sub
        
        ''' <summary>
        ''' Asynchronous form of moverArchivos, returning a value-less Task.
        ''' </summary>
        Public Function moverArchivosAsync(ByVal foldError As String, ByVal usuario As String, ByVal ruta As String, ByVal Extension As String, ByVal nombreArchivo As String) As System.Threading.Tasks.Task Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.moverArchivosAsync
            Return MyBase.Channel.moverArchivosAsync(foldError, usuario, ruta, Extension, nombreArchivo)
        End Function
        
        ''' <summary>
        ''' All 17 parameters are Strings, including Fecha and FechaMod. Dates must already be
        ''' formatted as the service expects, because no conversion happens here.
        ''' </summary>
        Public Function insertUpdateArchivo(ByVal NDoc As String, ByVal IdLorrinix As String, ByVal Tipo As String, ByVal Memo As String, ByVal Fecha As String, ByVal Path As String, ByVal NInterno As String, ByVal Extension As String, ByVal TDoc As String, ByVal FechaMod As String, ByVal Nombre As String, ByVal Tag As String, ByVal TipoProd As String, ByVal IdProducto As String, ByVal Origen As String, ByVal tipoEjecucion As String, ByVal isKAsociada As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.insertUpdateArchivo
            Return MyBase.Channel.insertUpdateArchivo(NDoc, IdLorrinix, Tipo, Memo, Fecha, Path, NInterno, Extension, TDoc, FechaMod, Nombre, Tag, TipoProd, IdProducto, Origen, tipoEjecucion, isKAsociada)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of insertUpdateArchivo, with the same 17 Strings.
        ''' </summary>
        Public Function insertUpdateArchivoAsync(ByVal NDoc As String, ByVal IdLorrinix As String, ByVal Tipo As String, ByVal Memo As String, ByVal Fecha As String, ByVal Path As String, ByVal NInterno As String, ByVal Extension As String, ByVal TDoc As String, ByVal FechaMod As String, ByVal Nombre As String, ByVal Tag As String, ByVal TipoProd As String, ByVal IdProducto As String, ByVal Origen As String, ByVal tipoEjecucion As String, ByVal isKAsociada As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.insertUpdateArchivoAsync
            Return MyBase.Channel.insertUpdateArchivoAsync(NDoc, IdLorrinix, Tipo, Memo, Fecha, Path, NInterno, Extension, TDoc, FechaMod, Nombre, Tag, TipoProd, IdProducto, Origen, tipoEjecucion, isKAsociada)
        End Function
        
        ''' <summary>
        ''' Same 17 arguments as insertUpdateArchivo in the same order, plus isCodArchivo appended
        ''' as the 18th. An existing insertUpdateArchivo call converts by adding that last argument.
        ''' </summary>
        Public Function actualizarArchivo(ByVal NDoc As String, ByVal IdLorrinix As String, ByVal Tipo As String, ByVal Memo As String, ByVal Fecha As String, ByVal Path As String, ByVal NInterno As String, ByVal Extension As String, ByVal TDoc As String, ByVal FechaMod As String, ByVal Nombre As String, ByVal Tag As String, ByVal TipoProd As String, ByVal IdProducto As String, ByVal Origen As String, ByVal tipoEjecucion As String, ByVal isKAsociada As String, ByVal isCodArchivo As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.actualizarArchivo
            Return MyBase.Channel.actualizarArchivo(NDoc, IdLorrinix, Tipo, Memo, Fecha, Path, NInterno, Extension, TDoc, FechaMod, Nombre, Tag, TipoProd, IdProducto, Origen, tipoEjecucion, isKAsociada, isCodArchivo)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of actualizarArchivo, with isCodArchivo last, as in the blocking form.
        ''' </summary>
        Public Function actualizarArchivoAsync(ByVal NDoc As String, ByVal IdLorrinix As String, ByVal Tipo As String, ByVal Memo As String, ByVal Fecha As String, ByVal Path As String, ByVal NInterno As String, ByVal Extension As String, ByVal TDoc As String, ByVal FechaMod As String, ByVal Nombre As String, ByVal Tag As String, ByVal TipoProd As String, ByVal IdProducto As String, ByVal Origen As String, ByVal tipoEjecucion As String, ByVal isKAsociada As String, ByVal isCodArchivo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.actualizarArchivoAsync
            Return MyBase.Channel.actualizarArchivoAsync(NDoc, IdLorrinix, Tipo, Memo, Fecha, Path, NInterno, Extension, TDoc, FechaMod, Nombre, Tag, TipoProd, IdProducto, Origen, tipoEjecucion, isKAsociada, isCodArchivo)
        End Function
        
        ''' <summary>
        ''' Inserts isPathLocal and carpetaRaiz right after isPath and has no isKAsociada. Every
        ''' argument after isPath therefore shifts two places compared with insertUpdateArchivo:
        ''' NInterno is 7th there but isNInterno is 9th here. All 18 are Strings, so a call copied
        ''' from the other method compiles and sends misplaced values.
        ''' </summary>
        Public Function insertUpdateArchivoLocal(ByVal isNDoc As String, ByVal isIdLorrinix As String, ByVal isTipo As String, ByVal isMemo As String, ByVal isFecha As String, ByVal isPath As String, ByVal isPathLocal As String, ByVal carpetaRaiz As String, ByVal isNInterno As String, ByVal isExtension As String, ByVal isTDoc As String, ByVal isFechaMod As String, ByVal isNombre As String, ByVal isTag As String, ByVal isTipoProd As String, ByVal isIdProducto As String, ByVal isOrigen As String, ByVal isTipoEjecucion As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.insertUpdateArchivoLocal
            Return MyBase.Channel.insertUpdateArchivoLocal(isNDoc, isIdLorrinix, isTipo, isMemo, isFecha, isPath, isPathLocal, carpetaRaiz, isNInterno, isExtension, isTDoc, isFechaMod, isNombre, isTag, isTipoProd, isIdProducto, isOrigen, isTipoEjecucion)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of insertUpdateArchivoLocal, with the same two extra path arguments
        ''' after isPath.
        ''' </summary>
        Public Function insertUpdateArchivoLocalAsync(ByVal isNDoc As String, ByVal isIdLorrinix As String, ByVal isTipo As String, ByVal isMemo As String, ByVal isFecha As String, ByVal isPath As String, ByVal isPathLocal As String, ByVal carpetaRaiz As String, ByVal isNInterno As String, ByVal isExtension As String, ByVal isTDoc As String, ByVal isFechaMod As String, ByVal isNombre As String, ByVal isTag As String, ByVal isTipoProd As String, ByVal isIdProducto As String, ByVal isOrigen As String, ByVal isTipoEjecucion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.insertUpdateArchivoLocalAsync
            Return MyBase.Channel.insertUpdateArchivoLocalAsync(isNDoc, isIdLorrinix, isTipo, isMemo, isFecha, isPath, isPathLocal, carpetaRaiz, isNInterno, isExtension, isTDoc, isFechaMod, isNombre, isTag, isTipoProd, isIdProducto, isOrigen, isTipoEjecucion)
        End Function
        
        ''' <summary>
        ''' Takes the person's document number first, then the tenant identifier, then
        ''' isTipoEntidad.
        ''' </summary>
        Public Function getArchivosPersona(ByVal nDoc As String, ByVal idLorrinix As String, ByVal isTipoEntidad As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getArchivosPersona
            Return MyBase.Channel.getArchivosPersona(nDoc, idLorrinix, isTipoEntidad)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of getArchivosPersona.
        ''' </summary>
        Public Function getArchivosPersonaAsync(ByVal nDoc As String, ByVal idLorrinix As String, ByVal isTipoEntidad As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getArchivosPersonaAsync
            Return MyBase.Channel.getArchivosPersonaAsync(nDoc, idLorrinix, isTipoEntidad)
        End Function
        
        ''' <summary>
        ''' Same four-String shape and order as getArchivosProyecto: the subject id first, the
        ''' identifier second, the entity type third and isKasociada last.
        ''' </summary>
        Public Function getArchivosProducto(ByVal IdProducto As String, ByVal idLorrinix As String, ByVal isTipoEntidad As String, ByVal isKasociada As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getArchivosProducto
            Return MyBase.Channel.getArchivosProducto(IdProducto, idLorrinix, isTipoEntidad, isKasociada)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of getArchivosProducto.
        ''' </summary>
        Public Function getArchivosProductoAsync(ByVal IdProducto As String, ByVal idLorrinix As String, ByVal isTipoEntidad As String, ByVal isKasociada As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getArchivosProductoAsync
            Return MyBase.Channel.getArchivosProductoAsync(IdProducto, idLorrinix, isTipoEntidad, isKasociada)
        End Function
        
        ''' <summary>
        ''' Differs from getArchivosProducto only in the operation called and the first argument's
        ''' name. Passing a product id here compiles, so the choice of method alone decides what the
        ''' service looks up.
        ''' </summary>
        Public Function getArchivosProyecto(ByVal IdProyecto As String, ByVal idLorrinix As String, ByVal isEntidad As String, ByVal isKasociada As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getArchivosProyecto
            Return MyBase.Channel.getArchivosProyecto(IdProyecto, idLorrinix, isEntidad, isKasociada)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of getArchivosProyecto.
        ''' </summary>
        Public Function getArchivosProyectoAsync(ByVal IdProyecto As String, ByVal idLorrinix As String, ByVal isEntidad As String, ByVal isKasociada As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getArchivosProyectoAsync
            Return MyBase.Channel.getArchivosProyectoAsync(IdProyecto, idLorrinix, isEntidad, isKasociada)
        End Function
        
        ''' <summary>
        ''' The archive is addressed by idCodigoArchivo, the same code actualizarArchivo takes as
        ''' isCodArchivo.
        ''' </summary>
        Public Function borrarArchivo(ByVal idLorrinix As String, ByVal idCodigoArchivo As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.borrarArchivo
            Return MyBase.Channel.borrarArchivo(idLorrinix, idCodigoArchivo)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of borrarArchivo. The returned Task yields the service's XElement
        ''' reply.
        ''' </summary>
        Public Function borrarArchivoAsync(ByVal idLorrinix As String, ByVal idCodigoArchivo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.borrarArchivoAsync
            Return MyBase.Channel.borrarArchivoAsync(idLorrinix, idCodigoArchivo)
        End Function
        
        ''' <summary>
        ''' Returns a plain String, not an XElement, so any structure in the reply must be parsed by
        ''' the caller. Tipo is an Integer sitting between two Strings.
        ''' </summary>
        Public Function empresa_SolicitudesPersona(ByVal idLorrinix As String, ByVal Tipo As Integer, ByVal NDoc As String) As String Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_SolicitudesPersona
            Return MyBase.Channel.empresa_SolicitudesPersona(idLorrinix, Tipo, NDoc)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of empresa_SolicitudesPersona, returning Task(Of String).
        ''' </summary>
        Public Function empresa_SolicitudesPersonaAsync(ByVal idLorrinix As String, ByVal Tipo As Integer, ByVal NDoc As String) As System.Threading.Tasks.Task(Of String) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_SolicitudesPersonaAsync
            Return MyBase.Channel.empresa_SolicitudesPersonaAsync(idLorrinix, Tipo, NDoc)
        End Function
        
        ''' <summary>
        ''' Despite the "is" prefix, isCtivo is Decimal and isFecha and isFechaMod are Dates. The
        ''' other ten parameters are Strings. The arguments go to the proxy positionally, 13 in all.
        ''' </summary>
        Public Function empresa_AddArchivoFTP(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String, ByVal isNumero As String, ByVal isFecha As Date, ByVal isUbicacion As String, ByVal isNinterno As String, ByVal isExtension As String, ByVal isFechaMod As Date) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddArchivoFTP
            Return MyBase.Channel.empresa_AddArchivoFTP(isIdLorrinix, isIdUsuario, isAcceso, isNProducto, isCtivo, isTipo, isMemo, isNumero, isFecha, isUbicacion, isNinterno, isExtension, isFechaMod)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of empresa_AddArchivoFTP, with the same mix of Decimal, Date and
        ''' String types.
        ''' </summary>
        Public Function empresa_AddArchivoFTPAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String, ByVal isNumero As String, ByVal isFecha As Date, ByVal isUbicacion As String, ByVal isNinterno As String, ByVal isExtension As String, ByVal isFechaMod As Date) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_AddArchivoFTPAsync
            Return MyBase.Channel.empresa_AddArchivoFTPAsync(isIdLorrinix, isIdUsuario, isAcceso, isNProducto, isCtivo, isTipo, isMemo, isNumero, isFecha, isUbicacion, isNinterno, isExtension, isFechaMod)
        End Function
        
        ''' <summary>
        ''' isFechaMod is a Date here, while the insertUpdateArchivo family passes FechaMod as a
        ''' String. Callers switching between the two groups must convert.
        ''' </summary>
        Public Function empresa_UpdateArchivo(ByVal isIdLorrinix As String, ByVal isMemo As String, ByVal isExtension As String, ByVal isIdUsuario As String, ByVal isTipo As String, ByVal isFechaMod As Date) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_UpdateArchivo
            Return MyBase.Channel.empresa_UpdateArchivo(isIdLorrinix, isMemo, isExtension, isIdUsuario, isTipo, isFechaMod)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of empresa_UpdateArchivo.
        ''' </summary>
        Public Function empresa_UpdateArchivoAsync(ByVal isIdLorrinix As String, ByVal isMemo As String, ByVal isExtension As String, ByVal isIdUsuario As String, ByVal isTipo As String, ByVal isFechaMod As Date) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_UpdateArchivoAsync
            Return MyBase.Channel.empresa_UpdateArchivoAsync(isIdLorrinix, isMemo, isExtension, isIdUsuario, isTipo, isFechaMod)
        End Function
        
        ''' <summary>
        ''' The Boolean result is the only indication of outcome the service gives. A False does not
        ''' throw, so callers must test it rather than rely on exceptions.
        ''' </summary>
        Public Function putStreamCloud(ByVal stream As System.IO.MemoryStream, ByVal path As String, ByVal NombreArchivo As String) As Boolean Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.putStreamCloud
            Return MyBase.Channel.putStreamCloud(stream, path, NombreArchivo)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of putStreamCloud. The Task's Boolean has the same meaning as the
        ''' blocking result.
        ''' </summary>
        Public Function putStreamCloudAsync(ByVal stream As System.IO.MemoryStream, ByVal path As String, ByVal NombreArchivo As String) As System.Threading.Tasks.Task(Of Boolean) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.putStreamCloudAsync
            Return MyBase.Channel.putStreamCloudAsync(stream, path, NombreArchivo)
        End Function
        
        ''' <summary>
        ''' Returns the MemoryStream the proxy produces. This client keeps no reference to it, so
        ''' the caller holds it alone. A Nothing reply is passed through unchecked.
        ''' </summary>
        Public Function getStreamCloud(ByVal path As String, ByVal NombreArchivo As String) As System.IO.MemoryStream Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getStreamCloud
            Return MyBase.Channel.getStreamCloud(path, NombreArchivo)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of getStreamCloud. The caller still owns the stream the Task yields.
        ''' </summary>
        Public Function getStreamCloudAsync(ByVal path As String, ByVal NombreArchivo As String) As System.Threading.Tasks.Task(Of System.IO.MemoryStream) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getStreamCloudAsync
            Return MyBase.Channel.getStreamCloudAsync(path, NombreArchivo)
        End Function
        
        ''' <summary>
        ''' fecha is a String, so the cut-off format is whatever the service parses. This client
        ''' applies no culture or date conversion.
        ''' </summary>
        Public Function getFilesSync(ByVal idkatios As String, ByVal fecha As String, ByVal Origen As String, ByVal tipoEjecucion As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getFilesSync
            Return MyBase.Channel.getFilesSync(idkatios, fecha, Origen, tipoEjecucion)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of getFilesSync, with the same four Strings in the same order.
        ''' </summary>
        Public Function getFilesSyncAsync(ByVal idkatios As String, ByVal fecha As String, ByVal Origen As String, ByVal tipoEjecucion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getFilesSyncAsync
            Return MyBase.Channel.getFilesSyncAsync(idkatios, fecha, Origen, tipoEjecucion)
        End Function
        
        ''' <summary>
        ''' Takes a path instead of the date, origin and execution-type filters that getFilesSync
        ''' uses.
        ''' </summary>
        Public Function getFilesSyncDem(ByVal idkatios As String, ByVal path As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getFilesSyncDem
            Return MyBase.Channel.getFilesSyncDem(idkatios, path)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of getFilesSyncDem.
        ''' </summary>
        Public Function getFilesSyncDemAsync(ByVal idkatios As String, ByVal path As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getFilesSyncDemAsync
            Return MyBase.Channel.getFilesSyncDemAsync(idkatios, path)
        End Function
        
        ''' <summary>
        ''' Returns a String. nDocFond comes before tDocF, the reverse of the tdoc-then-Ndoc order
        ''' that fondeador_add and fondeador_UPD use.
        ''' </summary>
        Public Function getRemesaFondeador(ByVal isIdLorrinix As String, ByVal nDocFond As String, ByVal tDocF As String) As String Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getRemesaFondeador
            Return MyBase.Channel.getRemesaFondeador(isIdLorrinix, nDocFond, tDocF)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of getRemesaFondeador, returning Task(Of String).
        ''' </summary>
        Public Function getRemesaFondeadorAsync(ByVal isIdLorrinix As String, ByVal nDocFond As String, ByVal tDocF As String) As System.Threading.Tasks.Task(Of String) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getRemesaFondeadorAsync
            Return MyBase.Channel.getRemesaFondeadorAsync(isIdLorrinix, nDocFond, tDocF)
        End Function
        
        ''' <summary>
        ''' Has exactly the same 30 parameters, in the same order, as fondeador_add. Only the remote
        ''' operation differs, so the method name alone decides whether an existing record or a new
        ''' one is targeted. Twenty-eight of the parameters are Strings, including numeric-looking
        ''' ones such as tasa and fdSaldo, so their formatting, such as the decimal separator, is
        ''' the caller's job.
        ''' </summary>
        Public Function fondeador_UPD(ByVal tdoc As String, ByVal Ndoc As String, ByVal anualidad As String, ByVal tasa As String, ByVal freserva As String, ByVal habiles As String, ByVal idcuentafr As String, ByVal aplicaiva As String, ByVal iseguro As String, ByVal nombre As String, ByVal cargo As String, ByVal mail As String, ByVal idkatios As String, ByVal FRAval As String, ByVal cuenta As String, ByVal metodologia As String, ByVal fecha As Date, ByVal freserva2 As String, ByVal idCuentaFR2 As String, ByVal fdSaldo As String, ByVal aplicaXMilContable As String, ByVal idtf As String, ByVal FDPlantillas As String, ByVal FDPlantillasN1 As String, ByVal DFechaLimite As String, ByVal sTipoCtivo As String, ByVal sValidaciones As String, ByVal sCondOperaciones As String, ByVal sARecompraParcial As Boolean, ByVal sParametros As String) As String Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.fondeador_UPD
            ' fecha (17th) is the only Date and sARecompraParcial (29th) the only Boolean. Every
            ' other position takes a String, so a shifted argument compiles unless it lands on one
            ' of those two.
            Return MyBase.Channel.fondeador_UPD(tdoc, Ndoc, anualidad, tasa, freserva, habiles, idcuentafr, aplicaiva, iseguro, nombre, cargo, mail, idkatios, FRAval, cuenta, metodologia, fecha, freserva2, idCuentaFR2, fdSaldo, aplicaXMilContable, idtf, FDPlantillas, FDPlantillasN1, DFechaLimite, sTipoCtivo, sValidaciones, sCondOperaciones, sARecompraParcial, sParametros)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of fondeador_UPD, with the identical 30-parameter list.
        ''' </summary>
        Public Function fondeador_UPDAsync(ByVal tdoc As String, ByVal Ndoc As String, ByVal anualidad As String, ByVal tasa As String, ByVal freserva As String, ByVal habiles As String, ByVal idcuentafr As String, ByVal aplicaiva As String, ByVal iseguro As String, ByVal nombre As String, ByVal cargo As String, ByVal mail As String, ByVal idkatios As String, ByVal FRAval As String, ByVal cuenta As String, ByVal metodologia As String, ByVal fecha As Date, ByVal freserva2 As String, ByVal idCuentaFR2 As String, ByVal fdSaldo As String, ByVal aplicaXMilContable As String, ByVal idtf As String, ByVal FDPlantillas As String, ByVal FDPlantillasN1 As String, ByVal DFechaLimite As String, ByVal sTipoCtivo As String, ByVal sValidaciones As String, ByVal sCondOperaciones As String, ByVal sARecompraParcial As Boolean, ByVal sParametros As String) As System.Threading.Tasks.Task(Of String) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.fondeador_UPDAsync
            ' The returned Task(Of String) carries the same reply text the blocking form would
            ' return.
            Return MyBase.Channel.fondeador_UPDAsync(tdoc, Ndoc, anualidad, tasa, freserva, habiles, idcuentafr, aplicaiva, iseguro, nombre, cargo, mail, idkatios, FRAval, cuenta, metodologia, fecha, freserva2, idCuentaFR2, fdSaldo, aplicaXMilContable, idtf, FDPlantillas, FDPlantillasN1, DFechaLimite, sTipoCtivo, sValidaciones, sCondOperaciones, sARecompraParcial, sParametros)
        End Function
        
        ''' <summary>
        ''' Same 30 parameters as fondeador_UPD. One argument-building routine can feed either
        ''' method, but calling the wrong one still compiles.
        ''' </summary>
        Public Function fondeador_add(ByVal tdoc As String, ByVal Ndoc As String, ByVal anualidad As String, ByVal tasa As String, ByVal freserva As String, ByVal habiles As String, ByVal idcuentafr As String, ByVal aplicaiva As String, ByVal iseguro As String, ByVal nombre As String, ByVal cargo As String, ByVal mail As String, ByVal idkatios As String, ByVal FRAval As String, ByVal cuenta As String, ByVal metodologia As String, ByVal fecha As Date, ByVal freserva2 As String, ByVal idCuentaFR2 As String, ByVal fdSaldo As String, ByVal aplicaXMilContable As String, ByVal idtf As String, ByVal FDPlantillas As String, ByVal FDPlantillasN1 As String, ByVal DFechaLimite As String, ByVal sTipoCtivo As String, ByVal sValidaciones As String, ByVal sCondOperaciones As String, ByVal sARecompraParcial As Boolean, ByVal sParametros As String) As String Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.fondeador_add
            Return MyBase.Channel.fondeador_add(tdoc, Ndoc, anualidad, tasa, freserva, habiles, idcuentafr, aplicaiva, iseguro, nombre, cargo, mail, idkatios, FRAval, cuenta, metodologia, fecha, freserva2, idCuentaFR2, fdSaldo, aplicaXMilContable, idtf, FDPlantillas, FDPlantillasN1, DFechaLimite, sTipoCtivo, sValidaciones, sCondOperaciones, sARecompraParcial, sParametros)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of fondeador_add.
        ''' </summary>
        Public Function fondeador_addAsync(ByVal tdoc As String, ByVal Ndoc As String, ByVal anualidad As String, ByVal tasa As String, ByVal freserva As String, ByVal habiles As String, ByVal idcuentafr As String, ByVal aplicaiva As String, ByVal iseguro As String, ByVal nombre As String, ByVal cargo As String, ByVal mail As String, ByVal idkatios As String, ByVal FRAval As String, ByVal cuenta As String, ByVal metodologia As String, ByVal fecha As Date, ByVal freserva2 As String, ByVal idCuentaFR2 As String, ByVal fdSaldo As String, ByVal aplicaXMilContable As String, ByVal idtf As String, ByVal FDPlantillas As String, ByVal FDPlantillasN1 As String, ByVal DFechaLimite As String, ByVal sTipoCtivo As String, ByVal sValidaciones As String, ByVal sCondOperaciones As String, ByVal sARecompraParcial As Boolean, ByVal sParametros As String) As System.Threading.Tasks.Task(Of String) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.fondeador_addAsync
            Return MyBase.Channel.fondeador_addAsync(tdoc, Ndoc, anualidad, tasa, freserva, habiles, idcuentafr, aplicaiva, iseguro, nombre, cargo, mail, idkatios, FRAval, cuenta, metodologia, fecha, freserva2, idCuentaFR2, fdSaldo, aplicaXMilContable, idtf, FDPlantillas, FDPlantillasN1, DFechaLimite, sTipoCtivo, sValidaciones, sCondOperaciones, sARecompraParcial, sParametros)
        End Function
        
        ''' <summary>
        ''' Returns the list as XElement, while get_Fondeadores returns typed Fondeador objects for
        ''' the same tenant identifier.
        ''' </summary>
        Public Function fondeadores_lista(ByVal idLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.fondeadores_lista
            Return MyBase.Channel.fondeadores_lista(idLorrinix)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of fondeadores_lista.
        ''' </summary>
        Public Function fondeadores_listaAsync(ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.fondeadores_listaAsync
            Return MyBase.Channel.fondeadores_listaAsync(idLorrinix)
        End Function
        
        ''' <summary>
        ''' The array is returned exactly as the proxy deserializes it, so it can be Nothing or
        ''' empty, and callers should handle both.
        ''' </summary>
        Public Function get_Fondeadores(ByVal isIdLorrinix As String) As Global.Fachada.SRVLorrinix7.Fondeador() Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_Fondeadores
            Return MyBase.Channel.get_Fondeadores(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of get_Fondeadores, with the same possibility of a Nothing or empty
        ''' array in the Task.
        ''' </summary>
        Public Function get_FondeadoresAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of Global.Fachada.SRVLorrinix7.Fondeador()) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_FondeadoresAsync
            Return MyBase.Channel.get_FondeadoresAsync(isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Same (NombreP, isIdLorrinix) signature and String return as get_CtivoFondo. Only the
        ''' method chosen distinguishes the two lookups.
        ''' </summary>
        Public Function get_CtivoFondondeador(ByVal NombreP As String, ByVal isIdLorrinix As String) As String Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_CtivoFondondeador
            Return MyBase.Channel.get_CtivoFondondeador(NombreP, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of get_CtivoFondondeador.
        ''' </summary>
        Public Function get_CtivoFondondeadorAsync(ByVal NombreP As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of String) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_CtivoFondondeadorAsync
            Return MyBase.Channel.get_CtivoFondondeadorAsync(NombreP, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Differs from get_CtivoFondondeador only in the remote operation it calls. Both take the
        ''' name first and the identifier second.
        ''' </summary>
        Public Function get_CtivoFondo(ByVal NombreP As String, ByVal isIdLorrinix As String) As String Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_CtivoFondo
            Return MyBase.Channel.get_CtivoFondo(NombreP, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of get_CtivoFondo.
        ''' </summary>
        Public Function get_CtivoFondoAsync(ByVal NombreP As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of String) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_CtivoFondoAsync
            Return MyBase.Channel.get_CtivoFondoAsync(NombreP, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Returns a single Fondeador looked up by isDocumento. No Nothing check is done here, so
        ''' an unmatched document reaches the caller as whatever the proxy returns.
        ''' </summary>
        Public Function get_FondeadoreXDocumento(ByVal isIdLorrinix As String, ByVal isDocumento As String) As Global.Fachada.SRVLorrinix7.Fondeador Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_FondeadoreXDocumento
            Return MyBase.Channel.get_FondeadoreXDocumento(isIdLorrinix, isDocumento)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of get_FondeadoreXDocumento.
        ''' </summary>
        Public Function get_FondeadoreXDocumentoAsync(ByVal isIdLorrinix As String, ByVal isDocumento As String) As System.Threading.Tasks.Task(Of Global.Fachada.SRVLorrinix7.Fondeador) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_FondeadoreXDocumentoAsync
            Return MyBase.Channel.get_FondeadoreXDocumentoAsync(isIdLorrinix, isDocumento)
        End Function
        
        ''' <summary>
        ''' Takes the same two arguments as get_FondeadoreXDocumento but returns XElement instead of
        ''' a typed object.
        ''' </summary>
        Public Function getPlantillasFondeador(ByVal isIdLorrinix As String, ByVal isDocumento As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getPlantillasFondeador
            Return MyBase.Channel.getPlantillasFondeador(isIdLorrinix, isDocumento)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of getPlantillasFondeador.
        ''' </summary>
        Public Function getPlantillasFondeadorAsync(ByVal isIdLorrinix As String, ByVal isDocumento As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getPlantillasFondeadorAsync
            Return MyBase.Channel.getPlantillasFondeadorAsync(isIdLorrinix, isDocumento)
        End Function
        
        ''' <summary>
        ''' The order is tenant id, tdoc, ndoc. persona_Lista below takes isTDoc, isNDoc,
        ''' isIdLorrinix, so switching between the two needs the arguments reordered.
        ''' </summary>
        Public Function personas_Lista(ByVal isIdLorrinix As String, ByVal tdoc As String, ByVal ndoc As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.personas_Lista
            ' Arguments pass through untouched, so a call built for persona_Lista must be
            ' reordered before it comes here.
            Return MyBase.Channel.personas_Lista(isIdLorrinix, tdoc, ndoc)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of personas_Lista, with the identifier first.
        ''' </summary>
        Public Function personas_ListaAsync(ByVal isIdLorrinix As String, ByVal tdoc As String, ByVal ndoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.personas_ListaAsync
            Return MyBase.Channel.personas_ListaAsync(isIdLorrinix, tdoc, ndoc)
        End Function
        
        ''' <summary>
        ''' The tenant identifier comes last here, unlike personas_Lista, persona_Solicitud and
        ''' get_PersonaxIDGeneralN, which all put it first.
        ''' </summary>
        Public Function persona_Lista(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.persona_Lista
            Return MyBase.Channel.persona_Lista(isTDoc, isNDoc, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of persona_Lista, with the identifier last.
        ''' </summary>
        Public Function persona_ListaAsync(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.persona_ListaAsync
            Return MyBase.Channel.persona_ListaAsync(isTDoc, isNDoc, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' All four parameters are Strings despite the "ii" prefix on the first three. The tenant
        ''' identifier comes last.
        ''' </summary>
        Public Function empresa_Fasecolda(ByVal iiCiudad As String, ByVal iiMarca As String, ByVal iiModelo As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_Fasecolda
            Return MyBase.Channel.empresa_Fasecolda(iiCiudad, iiMarca, iiModelo, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of empresa_Fasecolda.
        ''' </summary>
        Public Function empresa_FasecoldaAsync(ByVal iiCiudad As String, ByVal iiMarca As String, ByVal iiModelo As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_FasecoldaAsync
            Return MyBase.Channel.empresa_FasecoldaAsync(iiCiudad, iiMarca, iiModelo, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' isLlave is the only Boolean. isValor comes before the tenant identifier, the reverse of
        ''' most lookups here.
        ''' </summary>
        Public Function getPersonasCTA(ByVal isValor As String, ByVal isIdLorrinix As String, ByVal isLlave As Boolean) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getPersonasCTA
            Return MyBase.Channel.getPersonasCTA(isValor, isIdLorrinix, isLlave)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of getPersonasCTA.
        ''' </summary>
        Public Function getPersonasCTAAsync(ByVal isValor As String, ByVal isIdLorrinix As String, ByVal isLlave As Boolean) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getPersonasCTAAsync
            Return MyBase.Channel.getPersonasCTAAsync(isValor, isIdLorrinix, isLlave)
        End Function
        
        ''' <summary>
        ''' sMaxReg is a String, so any numeric limit must be formatted by the caller. The
        ''' identifier comes last.
        ''' </summary>
        Public Function empresa_insertEstructura(ByVal sCodigo As String, ByVal sDesc As String, ByVal sLabel As String, ByVal sMaxReg As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_insertEstructura
            Return MyBase.Channel.empresa_insertEstructura(sCodigo, sDesc, sLabel, sMaxReg, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of empresa_insertEstructura.
        ''' </summary>
        Public Function empresa_insertEstructuraAsync(ByVal sCodigo As String, ByVal sDesc As String, ByVal sLabel As String, ByVal sMaxReg As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_insertEstructuraAsync
            Return MyBase.Channel.empresa_insertEstructuraAsync(sCodigo, sDesc, sLabel, sMaxReg, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' isIdLorrinix sits seventh, between sOrden and sGrupo, not first or last, so it is easy
        ''' to misplace when copying calls.
        ''' </summary>
        Public Function empresa_insertCaptDinamicas(ByVal sTipo As String, ByVal sNombre As String, ByVal sDesc As String, ByVal sTDato As String, ByVal sOpciones As String, ByVal sOrden As String, ByVal isIdLorrinix As String, ByVal sGrupo As String, ByVal sEstructura As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_insertCaptDinamicas
            Return MyBase.Channel.empresa_insertCaptDinamicas(sTipo, sNombre, sDesc, sTDato, sOpciones, sOrden, isIdLorrinix, sGrupo, sEstructura)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of empresa_insertCaptDinamicas, with isIdLorrinix in the same seventh
        ''' position.
        ''' </summary>
        Public Function empresa_insertCaptDinamicasAsync(ByVal sTipo As String, ByVal sNombre As String, ByVal sDesc As String, ByVal sTDato As String, ByVal sOpciones As String, ByVal sOrden As String, ByVal isIdLorrinix As String, ByVal sGrupo As String, ByVal sEstructura As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_insertCaptDinamicasAsync
            Return MyBase.Channel.empresa_insertCaptDinamicasAsync(sTipo, sNombre, sDesc, sTDato, sOpciones, sOrden, isIdLorrinix, sGrupo, sEstructura)
        End Function
        
        ''' <summary>
        ''' Returns only a Boolean, so the caller learns a yes or no answer and no details. The
        ''' order is identifier, then tdoc, then ndoc.
        ''' </summary>
        Public Function persona_Solicitud(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As Boolean Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.persona_Solicitud
            Return MyBase.Channel.persona_Solicitud(isIdLorrinix, isTDoc, isNDoc)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of persona_Solicitud, returning Task(Of Boolean).
        ''' </summary>
        Public Function persona_SolicitudAsync(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Threading.Tasks.Task(Of Boolean) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.persona_SolicitudAsync
            Return MyBase.Channel.persona_SolicitudAsync(isIdLorrinix, isTDoc, isNDoc)
        End Function
        
        ''' <summary>
        ''' Looks up by tenant identifier, document type and document number, and returns a typed
        ''' PNatural instead of XElement. The value is passed through without a Nothing check.
        ''' </summary>
        Public Function get_PersonaxIDGeneralN(ByVal isIdLorrinix As String, ByVal sTDoc As String, ByVal sNDoc As String) As Global.Fachada.SRVLorrinix7.PNatural Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_PersonaxIDGeneralN
            Return MyBase.Channel.get_PersonaxIDGeneralN(isIdLorrinix, sTDoc, sNDoc)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of get_PersonaxIDGeneralN.
        ''' </summary>
        Public Function get_PersonaxIDGeneralNAsync(ByVal isIdLorrinix As String, ByVal sTDoc As String, ByVal sNDoc As String) As System.Threading.Tasks.Task(Of Global.Fachada.SRVLorrinix7.PNatural) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.get_PersonaxIDGeneralNAsync
            Return MyBase.Channel.get_PersonaxIDGeneralNAsync(isIdLorrinix, sTDoc, sNDoc)
        End Function
        
        ''' <summary>
        ''' Takes the user id first and the tenant identifier second, and returns a String.
        ''' </summary>
        Public Function getNTDocUsuario(ByVal isIdUsuario As String, ByVal isIdLorrinix As String) As String Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getNTDocUsuario
            Return MyBase.Channel.getNTDocUsuario(isIdUsuario, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of getNTDocUsuario.
        ''' </summary>
        Public Function getNTDocUsuarioAsync(ByVal isIdUsuario As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of String) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.getNTDocUsuarioAsync
            Return MyBase.Channel.getNTDocUsuarioAsync(isIdUsuario, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Same (isIdUsuario, isIdLorrinix) order as getNTDocUsuario, but returns XElement.
        ''' </summary>
        Public Function empresa_getUsuarioBusqueda(ByVal isIdUsuario As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_getUsuarioBusqueda
            Return MyBase.Channel.empresa_getUsuarioBusqueda(isIdUsuario, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of empresa_getUsuarioBusqueda.
        ''' </summary>
        Public Function empresa_getUsuarioBusquedaAsync(ByVal isIdUsuario As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_getUsuarioBusquedaAsync
            Return MyBase.Channel.empresa_getUsuarioBusquedaAsync(isIdUsuario, isIdLorrinix)
        End Function
        
        ''' <summary>
        ''' Returns the same PNatural type as get_PersonaxIDGeneralN but keyed by user id instead of
        ''' document, with the isConsulta flag passed straight through.
        ''' </summary>
        Public Function empresa_getPersonaNGeneral(ByVal isIdUsuario As String, ByVal isIdLorrinix As String, ByVal isConsulta As Boolean) As Global.Fachada.SRVLorrinix7.PNatural Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_getPersonaNGeneral
            Return MyBase.Channel.empresa_getPersonaNGeneral(isIdUsuario, isIdLorrinix, isConsulta)
        End Function
        
        ''' <summary>
        ''' Asynchronous twin of empresa_getPersonaNGeneral. Like every Async member here, it
        ''' returns the proxy's Task without awaiting it.
        ''' </summary>
        Public Function empresa_getPersonaNGeneralAsync(ByVal isIdUsuario As String, ByVal isIdLorrinix As String, ByVal isConsulta As Boolean) As System.Threading.Tasks.Task(Of Global.Fachada.SRVLorrinix7.PNatural) Implements Global.Fachada.SRVLorrinix7.ISRVLorrinix.empresa_getPersonaNGeneralAsync
            Return MyBase.Channel.empresa_getPersonaNGeneralAsync(isIdUsuario, isIdLorrinix, isConsulta)
        End Function
    End Class
End Namespace
