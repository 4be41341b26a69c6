' Declares the client-side WCF contract for a remote loans service, and a proxy built from it
' turns each method call into one SOAP request and waits for its reply. Every operation is
' declared twice, once as a blocking call and once returning a Task, and both share the same
' Action and ReplyAction, so they send the same message on the wire. Except for
' prestamo_getAmortizacionCliente and reprocesar_getTrxVenta, each operation takes as its first
' argument an identifier string named isIdkatios, isIdLorrinix, idkatios or idLorrinix. Most
' replies come back as an XElement or a String, so reading their content is left to the caller.
Namespace SRVPrestamos
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="SRVPrestamos.ISRVPrestamos")>  _
    Public Interface ISRVPrestamos
        
        ''' <summary>
        ''' The reply is a bare String, so the contract gives it no structure and the caller has to
        ''' interpret it. Both inputs are also plain strings, which means a swapped loan id and
        ''' identifier still compile and are sent unchanged.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/Venta_GetProyectoVentaCP", ReplyAction:="http://tempuri.org/ISRVPrestamos/Venta_GetProyectoVentaCPResponse")>  _
        Function Venta_GetProyectoVentaCP(ByVal isIdkatios As String, ByVal IdPrestamo As String) As String
        
        ''' <summary>
        ''' The Task variant posts the same Action as the blocking call and completes when the reply
        ''' message arrives. A SOAP fault or a communication error does not throw at the call site;
        ''' it surfaces when the Task is awaited or its Result is read.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/Venta_GetProyectoVentaCP", ReplyAction:="http://tempuri.org/ISRVPrestamos/Venta_GetProyectoVentaCPResponse")>  _
        Function Venta_GetProyectoVentaCPAsync(ByVal isIdkatios As String, ByVal IdPrestamo As String) As System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' Takes a project id rather than a loan id, and returns a String. The server tells the
        ''' operations apart only by the Action URI, never by the parameter names.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/validarProcesamiento", ReplyAction:="http://tempuri.org/ISRVPrestamos/validarProcesamientoResponse")>  _
        Function validarProcesamiento(ByVal isIdLorrinix As String, ByVal idProyecto As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/validarProcesamiento", ReplyAction:="http://tempuri.org/ISRVPrestamos/validarProcesamientoResponse")>  _
        Function validarProcesamientoAsync(ByVal isIdLorrinix As String, ByVal idProyecto As String) As System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' Same shape as Venta_GetProyectoVentaCP, two strings in and a String out, but it binds to
        ''' a different Action. The doubled "get_get" in the name is part of that URI, and the
        ''' service must match it character for character.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_getProyectoVenta", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_getProyectoVentaResponse")>  _
        Function get_getProyectoVenta(ByVal isIdLorrinix As String, ByVal idPrestamo As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_getProyectoVenta", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_getProyectoVentaResponse")>  _
        Function get_getProyectoVentaAsync(ByVal isIdLorrinix As String, ByVal idPrestamo As String) As System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' The reply is returned as an XElement taken from the response body. Callers walk it with
        ''' LINQ to XML, so renaming elements on the service side breaks them at run time rather
        ''' than at compile time.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/validarAjustesCompra", ReplyAction:="http://tempuri.org/ISRVPrestamos/validarAjustesCompraResponse")>  _
        Function validarAjustesCompra(ByVal isIdkatios As String, ByVal idProyecto As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/validarAjustesCompra", ReplyAction:="http://tempuri.org/ISRVPrestamos/validarAjustesCompraResponse")>  _
        Function validarAjustesCompraAsync(ByVal isIdkatios As String, ByVal idProyecto As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Takes three strings in positional order: identifier, idprestamo, then idProyecto.
        ''' Because all three share the String type, passing the loan and project ids in swapped
        ''' order compiles and reaches the service unchanged.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_VentaPrestamo", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_VentaPrestamoResponse")>  _
        Function get_VentaPrestamo(ByVal isIdkatios As String, ByVal idprestamo As String, ByVal idProyecto As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_VentaPrestamo", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_VentaPrestamoResponse")>  _
        Function get_VentaPrestamoAsync(ByVal isIdkatios As String, ByVal idprestamo As String, ByVal idProyecto As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' fecha is a Date, which the DataContractSerializer writes as xs:dateTime. The Kind of the
        ''' value (Local, Utc or Unspecified) decides whether and which offset is written, so the
        ''' same clock time can arrive differently. ctivo is a free String.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/Reversar_Ajustar", ReplyAction:="http://tempuri.org/ISRVPrestamos/Reversar_AjustarResponse")>  _
        Function Reversar_Ajustar(ByVal isIdkatios As String, ByVal fecha As Date, ByVal ctivo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/Reversar_Ajustar", ReplyAction:="http://tempuri.org/ISRVPrestamos/Reversar_AjustarResponse")>  _
        Function Reversar_AjustarAsync(ByVal isIdkatios As String, ByVal fecha As Date, ByVal ctivo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' FECHA is a String, not a Date as in Reversar_Ajustar, so the serializer applies no date
        ''' format. Whatever text the caller builds is exactly what the service receives.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/getDTFxFecha", ReplyAction:="http://tempuri.org/ISRVPrestamos/getDTFxFechaResponse")>  _
        Function getDTFxFecha(ByVal isIdLorrinix As String, ByVal FECHA As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/getDTFxFecha", ReplyAction:="http://tempuri.org/ISRVPrestamos/getDTFxFechaResponse")>  _
        Function getDTFxFechaAsync(ByVal isIdLorrinix As String, ByVal FECHA As String) As System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' fecha, Nfon, Tfon and tipo are sent in this order. tipo is an Int32, so any integer
        ''' value passes the contract; only the service decides which values it accepts.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/getVentas", ReplyAction:="http://tempuri.org/ISRVPrestamos/getVentasResponse")>  _
        Function getVentas(ByVal isIdkatios As String, ByVal fecha As Date, ByVal Nfon As String, ByVal Tfon As String, ByVal tipo As Integer) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/getVentas", ReplyAction:="http://tempuri.org/ISRVPrestamos/getVentasResponse")>  _
        Function getVentasAsync(ByVal isIdkatios As String, ByVal fecha As Date, ByVal Nfon As String, ByVal Tfon As String, ByVal tipo As Integer) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' forma is an Integer placed between two strings. Tdoc and ndoc travel as a pair at the
        ''' end of the list, in that order.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/venta_Cancelaciones", ReplyAction:="http://tempuri.org/ISRVPrestamos/venta_CancelacionesResponse")>  _
        Function venta_Cancelaciones(ByVal isIdkatios As String, ByVal xMigracion As String, ByVal forma As Integer, ByVal idProceso As String, ByVal Tdoc As String, ByVal ndoc As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/venta_Cancelaciones", ReplyAction:="http://tempuri.org/ISRVPrestamos/venta_CancelacionesResponse")>  _
        Function venta_CancelacionesAsync(ByVal isIdkatios As String, ByVal xMigracion As String, ByVal forma As Integer, ByVal idProceso As String, ByVal Tdoc As String, ByVal ndoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' The only operation here that returns a bare number. It comes back as a Decimal
        ''' serialized as xs:decimal, which keeps the exact digits the service sent rather than a
        ''' binary floating-point approximation. The date argument sFechaUP is a String whose format
        ''' is left to the caller.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/ValorAlDia", ReplyAction:="http://tempuri.org/ISRVPrestamos/ValorAlDiaResponse")>  _
        Function ValorAlDia(ByVal idkatios As String, ByVal sIdPrestamo As String, ByVal sFechaUP As String, ByVal idProyecto As String) As Decimal
        
        ''' <summary>
        ''' The Task(Of Decimal) variant yields the same scalar. Awaiting it rethrows any fault
        ''' instead of producing a default value of zero.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/ValorAlDia", ReplyAction:="http://tempuri.org/ISRVPrestamos/ValorAlDiaResponse")>  _
        Function ValorAlDiaAsync(ByVal idkatios As String, ByVal sIdPrestamo As String, ByVal sFechaUP As String, ByVal idProyecto As String) As System.Threading.Tasks.Task(Of Decimal)
        
        ''' <summary>
        ''' Takes the identifier and one loan id and returns an XElement; the parameter order
        ''' matches get_getProyectoVenta.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_UtilidadDia", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_UtilidadDiaResponse")>  _
        Function get_UtilidadDia(ByVal idLorrinix As String, ByVal IdPrestamo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_UtilidadDia", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_UtilidadDiaResponse")>  _
        Function get_UtilidadDiaAsync(ByVal idLorrinix As String, ByVal IdPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Takes nine String parameters, so a misplaced argument compiles and is sent unchanged.
        ''' The block sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, and the trailing block
        ''' sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, reappear in this same order in
        ''' prestamo_AddMGR and procesarPagoTrxWeb.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamo_AddVentaMGR", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamo_AddVentaMGRResponse")>  _
        Function prestamo_AddVentaMGR(ByVal isIdkatios As String, ByVal xMigracion As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamo_AddVentaMGR", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamo_AddVentaMGRResponse")>  _
        Function prestamo_AddVentaMGRAsync(ByVal isIdkatios As String, ByVal xMigracion As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Unlike the neighbouring operations, the loan comes first and isIdLorrinix second.
        ''' Copying an argument list from another call here silently swaps them.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamo_getAmortizacionCliente", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamo_getAmortizacionClienteResponse")>  _
        Function prestamo_getAmortizacionCliente(ByVal isPrestamo As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        ''' <summary>
        ''' The Task variant binds to the same Action, so it keeps the same loan-first order as its
        ''' blocking twin.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamo_getAmortizacionCliente", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamo_getAmortizacionClienteResponse")>  _
        Function prestamo_getAmortizacionClienteAsync(ByVal isPrestamo As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Passes the identifier, the three-string user and storage block, and sParametros.
        ''' sParametros is opaque text to the contract.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_OPrestamoPagoTrxCompWeb", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_OPrestamoPagoTrxCompWebResponse")>  _
        Function get_OPrestamoPagoTrxCompWeb(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sParametros As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_OPrestamoPagoTrxCompWeb", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_OPrestamoPagoTrxCompWebResponse")>  _
        Function get_OPrestamoPagoTrxCompWebAsync(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Same list as get_OPrestamoPagoTrxCompWeb with sPrestamos added as the sixth argument;
        ''' the two are separate operations with separate Actions.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_OPrestamoPagoTrxCompWebArchivo", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_OPrestamoPagoTrxCompWebArchivoResponse")>  _
        Function get_OPrestamoPagoTrxCompWebArchivo(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sParametros As String, ByVal sPrestamos As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_OPrestamoPagoTrxCompWebArchivo", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_OPrestamoPagoTrxCompWebArchivoResponse")>  _
        Function get_OPrestamoPagoTrxCompWebArchivoAsync(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sParametros As String, ByVal sPrestamos As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Its signature is identical to get_OPrestamoPagoTrxCompWeb, so only the Action string
        ''' decides which server operation runs. Copying the attribute from the neighbouring pair
        ''' would silently call the wrong one.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_OPrestamoPagoCompRetanqueo", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_OPrestamoPagoCompRetanqueoResponse")>  _
        Function get_OPrestamoPagoCompRetanqueo(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sParametros As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_OPrestamoPagoCompRetanqueo", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_OPrestamoPagoCompRetanqueoResponse")>  _
        Function get_OPrestamoPagoCompRetanqueoAsync(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' xDoc is declared as a String, so its content is sent as escaped text and is not checked
        ''' against any schema on the client.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/getAmortizacion", ReplyAction:="http://tempuri.org/ISRVPrestamos/getAmortizacionResponse")>  _
        Function getAmortizacion(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/getAmortizacion", ReplyAction:="http://tempuri.org/ISRVPrestamos/getAmortizacionResponse")>  _
        Function getAmortizacionAsync(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' The parameter list is identical to getAmortizacion. The two differ only in their Action
        ''' URI and in whatever the service returns for each.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_XMLPrestamo", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_XMLPrestamoResponse")>  _
        Function get_XMLPrestamo(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_XMLPrestamo", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_XMLPrestamoResponse")>  _
        Function get_XMLPrestamoAsync(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' sTipo is a free String passed after the loan id, so the contract fixes no set of allowed
        ''' values.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_OPrestamoXML", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_OPrestamoXMLResponse")>  _
        Function get_OPrestamoXML(ByVal isIdLorrinix As String, ByVal idPrestamo As String, ByVal sTipo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_OPrestamoXML", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_OPrestamoXMLResponse")>  _
        Function get_OPrestamoXMLAsync(ByVal isIdLorrinix As String, ByVal idPrestamo As String, ByVal sTipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' ixPaarametros is an XElement, so it is written into the message as XML markup, unlike
        ''' String parameters, which are escaped as text. The misspelled name is only a parameter
        ''' name; with the default serialization, message parts are named after parameters, so
        ''' renaming it can change what the service receives.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_cuentasPagar", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_cuentasPagarResponse")>  _
        Function get_cuentasPagar(ByVal isIdLorrinix As String, ByVal idPrestamo As String, ByVal ixPaarametros As System.Xml.Linq.XElement) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_cuentasPagar", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_cuentasPagarResponse")>  _
        Function get_cuentasPagarAsync(ByVal isIdLorrinix As String, ByVal idPrestamo As String, ByVal ixPaarametros As System.Xml.Linq.XElement) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Takes twelve arguments, including a Boolean bAplicaTRX in third place and a ProcesosEA
        ''' object in eleventh. WCF serializes ProcesosEA as a data type in the request; sFechaCorte
        ''' is a String, not a Date.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamo_AddMGR", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamo_AddMGRResponse")>  _
        Function prestamo_AddMGR(ByVal isIdkatios As String, ByVal xMigracion As String, ByVal bAplicaTRX As Boolean, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String, ByVal oProceso As ProcesosEA, ByVal sFechaCorte As String) As System.Xml.Linq.XElement
        
        ''' <summary>
        ''' The Task variant carries the same twelve arguments in the same order, and both forms of
        ''' the call share one Action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamo_AddMGR", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamo_AddMGRResponse")>  _
        Function prestamo_AddMGRAsync(ByVal isIdkatios As String, ByVal xMigracion As String, ByVal bAplicaTRX As Boolean, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String, ByVal oProceso As ProcesosEA, ByVal sFechaCorte As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' The list continues after xDoc with sCuotas and sAdministrativos, both plain strings.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamos_Simulacion", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamos_SimulacionResponse")>  _
        Function prestamos_Simulacion(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sCuotas As String, ByVal sAdministrativos As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamos_Simulacion", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamos_SimulacionResponse")>  _
        Function prestamos_SimulacionAsync(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sCuotas As String, ByVal sAdministrativos As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Same list as prestamos_Simulacion, except that the Boolean bIncorporacion sits between
        ''' xDoc and sCuotas. Arguments copied positionally from a Simulacion call will not compile
        ''' here because of that Boolean.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamo_add", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamo_addResponse")>  _
        Function prestamo_add(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal bIncorporacion As Boolean, ByVal sCuotas As String, ByVal sAdministrativos As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamo_add", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamo_addResponse")>  _
        Function prestamo_addAsync(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal bIncorporacion As Boolean, ByVal sCuotas As String, ByVal sAdministrativos As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' dValor is a Double and dFecha a Date, both placed before Memo. The user and storage
        ''' block comes after these values here, not right after the identifier as in most other
        ''' operations.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamos_Desembolso", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamos_DesembolsoResponse")>  _
        Function prestamos_Desembolso(ByVal isIdLorrinix As String, ByVal idPrestamo As String, ByVal dValor As Double, ByVal dFecha As Date, ByVal Memo As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sXMLCategorias As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamos_Desembolso", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamos_DesembolsoResponse")>  _
        Function prestamos_DesembolsoAsync(ByVal isIdLorrinix As String, ByVal idPrestamo As String, ByVal dValor As Double, ByVal dFecha As Date, ByVal Memo As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sXMLCategorias As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Takes the identifier, the loan, nit, and valor as a Double. The parameters are named
        ''' idLorrinix, without the "is" prefix, but they play the same leading role.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamo_DesembolsoCartera", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamo_DesembolsoCarteraResponse")>  _
        Function prestamo_DesembolsoCartera(ByVal idLorrinix As String, ByVal idPrestamo As String, ByVal nit As String, ByVal valor As Double) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamo_DesembolsoCartera", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamo_DesembolsoCarteraResponse")>  _
        Function prestamo_DesembolsoCarteraAsync(ByVal idLorrinix As String, ByVal idPrestamo As String, ByVal nit As String, ByVal valor As Double) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Takes only the identifier and the loan; unlike prestamo_DesembolsoCartera, it carries no
        ''' nit or valor.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/getprestamo_DesembolsoCartera", ReplyAction:="http://tempuri.org/ISRVPrestamos/getprestamo_DesembolsoCarteraResponse")>  _
        Function getprestamo_DesembolsoCartera(ByVal idLorrinix As String, ByVal idPrestamo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/getprestamo_DesembolsoCartera", ReplyAction:="http://tempuri.org/ISRVPrestamos/getprestamo_DesembolsoCarteraResponse")>  _
        Function getprestamo_DesembolsoCarteraAsync(ByVal idLorrinix As String, ByVal idPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' sEstructura and sNoProducto are sent as free strings after the identifier.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/getEstructuraxCapturasD", ReplyAction:="http://tempuri.org/ISRVPrestamos/getEstructuraxCapturasDResponse")>  _
        Function getEstructuraxCapturasD(ByVal idLorrinix As String, ByVal sEstructura As String, ByVal sNoProducto As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/getEstructuraxCapturasD", ReplyAction:="http://tempuri.org/ISRVPrestamos/getEstructuraxCapturasDResponse")>  _
        Function getEstructuraxCapturasDAsync(ByVal idLorrinix As String, ByVal sEstructura As String, ByVal sNoProducto As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Same list as prestamo_add with sXmlDiasIncorporacion appended as a ninth, final String.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamo_upd", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamo_updResponse")>  _
        Function prestamo_upd(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal bIncorporacion As Boolean, ByVal sCuotas As String, ByVal sAdministrativos As String, ByVal sXmlDiasIncorporacion As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamo_upd", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamo_updResponse")>  _
        Function prestamo_updAsync(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal bIncorporacion As Boolean, ByVal sCuotas As String, ByVal sAdministrativos As String, ByVal sXmlDiasIncorporacion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' dfecha (Date) and dValor (Double) follow xDoc. The same Kind rule for Date values
        ''' applies as in Reversar_Ajustar.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/CalcularCuota", ReplyAction:="http://tempuri.org/ISRVPrestamos/CalcularCuotaResponse")>  _
        Function CalcularCuota(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal dfecha As Date, ByVal dValor As Double) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/CalcularCuota", ReplyAction:="http://tempuri.org/ISRVPrestamos/CalcularCuotaResponse")>  _
        Function CalcularCuotaAsync(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal dfecha As Date, ByVal dValor As Double) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Takes the standard five-argument form: the identifier, the user and storage block, and
        ''' xDoc.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamos_updSaldos", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamos_updSaldosResponse")>  _
        Function prestamos_updSaldos(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamos_updSaldos", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamos_updSaldosResponse")>  _
        Function prestamos_updSaldosAsync(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' bFinIncluido is an Integer despite its "b" prefix, so any Int32 passes, not just 0 or 1.
        ''' dValor is a Double.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamosCargos_upd", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamosCargos_updResponse")>  _
        Function prestamosCargos_upd(ByVal isIdkatios As String, ByVal sIdPrestamo As String, ByVal sTipoCargo As String, ByVal sNombre As String, ByVal dValor As Double, ByVal bFinIncluido As Integer, ByVal sMetodo As String, ByVal sCuenta As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamosCargos_upd", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamosCargos_updResponse")>  _
        Function prestamosCargos_updAsync(ByVal isIdkatios As String, ByVal sIdPrestamo As String, ByVal sTipoCargo As String, ByVal sNombre As String, ByVal dValor As Double, ByVal bFinIncluido As Integer, ByVal sMetodo As String, ByVal sCuenta As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Its signature is identical to prestamosCargos_upd. Only the Action separates adding a
        ''' charge from updating one, so the two attributes must not be interchanged.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamosCargos_add", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamosCargos_addResponse")>  _
        Function prestamosCargos_add(ByVal isIdkatios As String, ByVal sIdPrestamo As String, ByVal sTipoCargo As String, ByVal sNombre As String, ByVal dValor As Double, ByVal bFinIncluido As Integer, ByVal sMetodo As String, ByVal sCuenta As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/prestamosCargos_add", ReplyAction:="http://tempuri.org/ISRVPrestamos/prestamosCargos_addResponse")>  _
        Function prestamosCargos_addAsync(ByVal isIdkatios As String, ByVal sIdPrestamo As String, ByVal sTipoCargo As String, ByVal sNombre As String, ByVal dValor As Double, ByVal bFinIncluido As Integer, ByVal sMetodo As String, ByVal sCuenta As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' sParametros follows xDoc, in the same position it holds in the remaining payment
        ''' operations.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_OPrestamoPagoTrxWeb", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_OPrestamoPagoTrxWebResponse")>  _
        Function get_OPrestamoPagoTrxWeb(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_OPrestamoPagoTrxWeb", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_OPrestamoPagoTrxWebResponse")>  _
        Function get_OPrestamoPagoTrxWebAsync(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Same list as get_OPrestamoPagoTrxWeb with sConfigPagos appended as the last argument.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_OPrestamoAmortizacionR", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_OPrestamoAmortizacionRResponse")>  _
        Function get_OPrestamoAmortizacionR(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal sConfigPagos As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_OPrestamoAmortizacionR", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_OPrestamoAmortizacionRResponse")>  _
        Function get_OPrestamoAmortizacionRAsync(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal sConfigPagos As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Takes eleven arguments, with the Boolean bAplicaSF between sParametros and the trailing
        ''' block sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/procesarPagoTrxWeb", ReplyAction:="http://tempuri.org/ISRVPrestamos/procesarPagoTrxWebResponse")>  _
        Function procesarPagoTrxWeb(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal bAplicaSF As Boolean, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/procesarPagoTrxWeb", ReplyAction:="http://tempuri.org/ISRVPrestamos/procesarPagoTrxWebResponse")>  _
        Function procesarPagoTrxWebAsync(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal bAplicaSF As Boolean, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Same list as procesarPagoTrxWeb without bAplicaSF, so sModeloVenta follows sParametros
        ''' directly.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/procesarCausarTRXWeb", ReplyAction:="http://tempuri.org/ISRVPrestamos/procesarCausarTRXWebResponse")>  _
        Function procesarCausarTRXWeb(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/procesarCausarTRXWeb", ReplyAction:="http://tempuri.org/ISRVPrestamos/procesarCausarTRXWebResponse")>  _
        Function procesarCausarTRXWebAsync(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' The triple "l" in Detallle is part of the Action URI, which the service must match
        ''' exactly; correcting the spelling here would stop the call from dispatching. isEstado and
        ''' isEstadoA are separate strings, in that order.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_PRSTSMDetallle", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_PRSTSMDetallleResponse")>  _
        Function get_PRSTSMDetallle(ByVal idLorrinix As String, ByVal isDescripcion As String, ByVal isEstado As String, ByVal isEstadoA As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/get_PRSTSMDetallle", ReplyAction:="http://tempuri.org/ISRVPrestamos/get_PRSTSMDetallleResponse")>  _
        Function get_PRSTSMDetallleAsync(ByVal idLorrinix As String, ByVal isDescripcion As String, ByVal isEstado As String, ByVal isEstadoA As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' dFechaV is a Date, so the caller's choice of Kind affects what the service receives, as
        ''' with Reversar_Ajustar.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/getCuotaVencimiento", ReplyAction:="http://tempuri.org/ISRVPrestamos/getCuotaVencimientoResponse")>  _
        Function getCuotaVencimiento(ByVal isIdLorrinix As String, ByVal sIdPrestamo As String, ByVal dFechaV As Date) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/getCuotaVencimiento", ReplyAction:="http://tempuri.org/ISRVPrestamos/getCuotaVencimientoResponse")>  _
        Function getCuotaVencimientoAsync(ByVal isIdLorrinix As String, ByVal sIdPrestamo As String, ByVal dFechaV As Date) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Both the input and the reply are XElement, so the request is sent as markup and not as
        ''' an escaped string.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/Trx_PagoCuotaFondeador", ReplyAction:="http://tempuri.org/ISRVPrestamos/Trx_PagoCuotaFondeadorResponse")>  _
        Function Trx_PagoCuotaFondeador(ByVal isIdLorrinix As String, ByVal xParametros As System.Xml.Linq.XElement) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/Trx_PagoCuotaFondeador", ReplyAction:="http://tempuri.org/ISRVPrestamos/Trx_PagoCuotaFondeadorResponse")>  _
        Function Trx_PagoCuotaFondeadorAsync(ByVal isIdLorrinix As String, ByVal xParametros As System.Xml.Linq.XElement) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' xProyecto and xPrestamo are passed as Strings after the user and storage block, so their
        ''' content is sent as escaped text.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/SimularVenta", ReplyAction:="http://tempuri.org/ISRVPrestamos/SimularVentaResponse")>  _
        Function SimularVenta(ByVal isIdkatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xProyecto As String, ByVal xPrestamo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/SimularVenta", ReplyAction:="http://tempuri.org/ISRVPrestamos/SimularVentaResponse")>  _
        Function SimularVentaAsync(ByVal isIdkatios As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xProyecto As String, ByVal xPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' The reply is an Object array. The ServiceKnownType entries tell the serializer which
        ''' concrete types may appear in it: Object(), ProcesosEA and ProyVentasDetalle. An element
        ''' of any other type would not deserialize on the client.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/deletePrstms", ReplyAction:="http://tempuri.org/ISRVPrestamos/deletePrstmsResponse"),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(Object())),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(ProcesosEA)),  _
         System.ServiceModel.ServiceKnownTypeAttribute(GetType(ProyVentasDetalle))>  _
        Function deletePrstms(ByVal isIdkatios As String, ByVal idCtivo As String, ByVal descripcion As String) As Object()
        
        ''' <summary>
        ''' The Task variant yields the same Object array once the reply arrives, and each element
        ''' must still be cast to its concrete type.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/deletePrstms", ReplyAction:="http://tempuri.org/ISRVPrestamos/deletePrstmsResponse")>  _
        Function deletePrstmsAsync(ByVal isIdkatios As String, ByVal idCtivo As String, ByVal descripcion As String) As System.Threading.Tasks.Task(Of Object())
        
        ''' <summary>
        ''' Unlike the other operations, this one takes a single request object and returns a
        ''' response object, whose own members define the message body, rather than a list of
        ''' separate arguments.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/reprocesar_getTrxVenta", ReplyAction:="http://tempuri.org/ISRVPrestamos/reprocesar_getTrxVentaResponse")>  _
        Function reprocesar_getTrxVenta(ByVal request As reprocesar_getTrxVentaRequest) As reprocesar_getTrxVentaResponse
        
        ''' <summary>
        ''' The Task variant takes the same request object and yields the response object when the
        ''' reply arrives.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/reprocesar_getTrxVenta", ReplyAction:="http://tempuri.org/ISRVPrestamos/reprocesar_getTrxVentaResponse")>  _
        Function reprocesar_getTrxVentaAsync(ByVal request As reprocesar_getTrxVentaRequest) As System.Threading.Tasks.Task(Of reprocesar_getTrxVentaResponse)
        
        ''' <summary>
        ''' A Sub that still declares a ReplyAction and is not marked IsOneWay. The call therefore
        ''' blocks until the service replies, and server faults reach the caller.
        ''' ioProyectoVentaDetalle is sent as a serialized ProyVentasDetalle.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/reprocesar_AddVenta", ReplyAction:="http://tempuri.org/ISRVPrestamos/reprocesar_AddVentaResponse")>  _
        Sub reprocesar_AddVenta(ByVal isIdkatios As String, ByVal idfechaCompra As String, ByVal ioProyectoVentaDetalle As ProyVentasDetalle, ByVal idCuenta As String)
        
        ''' <summary>
        ''' Returns a non-generic Task, which completes once the empty reply arrives or faults if
        ''' the service fails.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/reprocesar_AddVenta", ReplyAction:="http://tempuri.org/ISRVPrestamos/reprocesar_AddVentaResponse")>  _
        Function reprocesar_AddVentaAsync(ByVal isIdkatios As String, ByVal idfechaCompra As String, ByVal ioProyectoVentaDetalle As ProyVentasDetalle, ByVal idCuenta As String) As System.Threading.Tasks.Task
        
        ''' <summary>
        ''' A Sub with a reply, like reprocesar_AddVenta. Its four values after the identifier
        ''' (sIdPrestamo, sTasa, sFechaUan, sFechaUP) are all Strings, including the rate and both
        ''' dates.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/reCalcularValor", ReplyAction:="http://tempuri.org/ISRVPrestamos/reCalcularValorResponse")>  _
        Sub reCalcularValor(ByVal idkatios As String, ByVal sIdPrestamo As String, ByVal sTasa As String, ByVal sFechaUan As String, ByVal sFechaUP As String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/reCalcularValor", ReplyAction:="http://tempuri.org/ISRVPrestamos/reCalcularValorResponse")>  _
        Function reCalcularValorAsync(ByVal idkatios As String, ByVal sIdPrestamo As String, ByVal sTasa As String, ByVal sFechaUan As String, ByVal sFechaUP As String) As System.Threading.Tasks.Task
        
        ''' <summary>
        ''' Same as reCalcularValor without sFechaUan; the remaining order is loan, sTasa, sFechaUP.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/calcularValor", ReplyAction:="http://tempuri.org/ISRVPrestamos/calcularValorResponse")>  _
        Sub calcularValor(ByVal idkatios As String, ByVal sIdPrestamo As String, ByVal sTasa As String, ByVal sFechaUP As String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/calcularValor", ReplyAction:="http://tempuri.org/ISRVPrestamos/calcularValorResponse")>  _
        Function calcularValorAsync(ByVal idkatios As String, ByVal sIdPrestamo As String, ByVal sTasa As String, ByVal sFechaUP As String) As System.Threading.Tasks.Task
        
        ''' <summary>
        ''' ixTotales is a String here, while get_cuentasPagar's ixPaarametros is an XElement. Text
        ''' passed in ixTotales is escaped, not embedded as markup.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/getValorAlDia", ReplyAction:="http://tempuri.org/ISRVPrestamos/getValorAlDiaResponse")>  _
        Function getValorAlDia(ByVal isIdkatios As String, ByVal ixTotales As String, ByVal nombre As String, ByVal tipo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/getValorAlDia", ReplyAction:="http://tempuri.org/ISRVPrestamos/getValorAlDiaResponse")>  _
        Function getValorAlDiaAsync(ByVal isIdkatios As String, ByVal ixTotales As String, ByVal nombre As String, ByVal tipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Same as getVentas without the trailing tipo argument: identifier, fecha, Nfon, Tfon.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/AjustarVentas", ReplyAction:="http://tempuri.org/ISRVPrestamos/AjustarVentasResponse")>  _
        Function AjustarVentas(ByVal isIdkatios As String, ByVal fecha As Date, ByVal Nfon As String, ByVal Tfon As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/AjustarVentas", ReplyAction:="http://tempuri.org/ISRVPrestamos/AjustarVentasResponse")>  _
        Function AjustarVentasAsync(ByVal isIdkatios As String, ByVal fecha As Date, ByVal Nfon As String, ByVal Tfon As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Takes the identifier and one loan id; the parameter order matches get_UtilidadDia.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/Venta_getAjuste", ReplyAction:="http://tempuri.org/ISRVPrestamos/Venta_getAjusteResponse")>  _
        Function Venta_getAjuste(ByVal isIdkatios As String, ByVal idprestamo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/Venta_getAjuste", ReplyAction:="http://tempuri.org/ISRVPrestamos/Venta_getAjusteResponse")>  _
        Function Venta_getAjusteAsync(ByVal isIdkatios As String, ByVal idprestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Ends with IUEmpresa and TDocIUEmpresa but has none of sModeloVenta, isCuentaOrigen or
        ''' bAplicaSF, unlike procesarPagoTrxWeb.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/procesarPagoAbonos", ReplyAction:="http://tempuri.org/ISRVPrestamos/procesarPagoAbonosResponse")>  _
        Function procesarPagoAbonos(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/procesarPagoAbonos", ReplyAction:="http://tempuri.org/ISRVPrestamos/procesarPagoAbonosResponse")>  _
        Function procesarPagoAbonosAsync(ByVal isIdLorrinix As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' All input beyond isIdLorrinix travels in the sParametros String, so the contract fixes
        ''' nothing about its content.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/procesarDevolucion", ReplyAction:="http://tempuri.org/ISRVPrestamos/procesarDevolucionResponse")>  _
        Function procesarDevolucion(ByVal isIdLorrinix As String, ByVal sParametros As String) As System.Xml.Linq.XElement
        
        ''' <summary>
        ''' The Task variant sends the same two strings and completes with the XElement reply.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVPrestamos/procesarDevolucion", ReplyAction:="http://tempuri.org/ISRVPrestamos/procesarDevolucionResponse")>  _
        Function procesarDevolucionAsync(ByVal isIdLorrinix As String, ByVal sParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
    End Interface
    
End Namespace
