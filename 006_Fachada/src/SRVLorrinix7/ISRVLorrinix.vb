Namespace SRVLorrinix7
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="SRVLorrinix7.ISRVLorrinix")>  _
    Public Interface ISRVLorrinix
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddTransaccion", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddTransaccionResponse")>  _
        Function empresa_AddTransaccion(ByVal idLorrinix As String, ByVal oTrx As Fachada.SRVLorrinix7.Transacciones) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddTransaccion", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddTransaccionResponse")>  _
        Function empresa_AddTransaccionAsync(ByVal idLorrinix As String, ByVal oTrx As Fachada.SRVLorrinix7.Transacciones) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_UpdTransaccion", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_UpdTransaccionResponse")>  _
        Function empresa_UpdTransaccion(ByVal idLorrinix As String, ByVal oTrx As Fachada.SRVLorrinix7.Transacciones) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_UpdTransaccion", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_UpdTransaccionResponse")>  _
        Function empresa_UpdTransaccionAsync(ByVal idLorrinix As String, ByVal oTrx As Fachada.SRVLorrinix7.Transacciones) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/UPDPreguntasVT", ReplyAction:="http://tempuri.org/ISRVLorrinix/UPDPreguntasVTResponse")>  _
        Function UPDPreguntasVT(ByVal idLorrinix As String, ByVal sPreguntas As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/UPDPreguntasVT", ReplyAction:="http://tempuri.org/ISRVLorrinix/UPDPreguntasVTResponse")>  _
        Function UPDPreguntasVTAsync(ByVal idLorrinix As String, ByVal sPreguntas As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/buscarNovedades", ReplyAction:="http://tempuri.org/ISRVLorrinix/buscarNovedadesResponse")>  _
        Function buscarNovedades(ByVal idLorrinix As String, ByVal sBusqueda As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/buscarNovedades", ReplyAction:="http://tempuri.org/ISRVLorrinix/buscarNovedadesResponse")>  _
        Function buscarNovedadesAsync(ByVal idLorrinix As String, ByVal sBusqueda As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/updateCompraGeneral", ReplyAction:="http://tempuri.org/ISRVLorrinix/updateCompraGeneralResponse")>  _
        Function updateCompraGeneral(ByVal idLorrinix As String, ByVal sCtivo As String, ByVal sCodCtivo As String, ByVal sParametros As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/updateCompraGeneral", ReplyAction:="http://tempuri.org/ISRVLorrinix/updateCompraGeneralResponse")>  _
        Function updateCompraGeneralAsync(ByVal idLorrinix As String, ByVal sCtivo As String, ByVal sCodCtivo As String, ByVal sParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getFasecodal", ReplyAction:="http://tempuri.org/ISRVLorrinix/getFasecodalResponse")>  _
        Function getFasecodal(ByVal idLorrinix As String, ByVal iiCiudad As String, ByVal iiMarca As String, ByVal iiModelo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getFasecodal", ReplyAction:="http://tempuri.org/ISRVLorrinix/getFasecodalResponse")>  _
        Function getFasecodalAsync(ByVal idLorrinix As String, ByVal iiCiudad As String, ByVal iiMarca As String, ByVal iiModelo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/addFasecolda", ReplyAction:="http://tempuri.org/ISRVLorrinix/addFasecoldaResponse")>  _
        Function addFasecolda(ByVal idLorrinix As String, ByVal sFasecolda As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/addFasecolda", ReplyAction:="http://tempuri.org/ISRVLorrinix/addFasecoldaResponse")>  _
        Function addFasecoldaAsync(ByVal idLorrinix As String, ByVal sFasecolda As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/updFasecolda", ReplyAction:="http://tempuri.org/ISRVLorrinix/updFasecoldaResponse")>  _
        Function updFasecolda(ByVal idLorrinix As String, ByVal sFasecolda As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/updFasecolda", ReplyAction:="http://tempuri.org/ISRVLorrinix/updFasecoldaResponse")>  _
        Function updFasecoldaAsync(ByVal idLorrinix As String, ByVal sFasecolda As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/deleteProyCompraDetalleBatch", ReplyAction:="http://tempuri.org/ISRVLorrinix/deleteProyCompraDetalleBatchResponse")>  _
        Function deleteProyCompraDetalleBatch(ByVal isIdLorrinix As String, ByVal isProyecto As String, ByVal isIdPrestamo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/deleteProyCompraDetalleBatch", ReplyAction:="http://tempuri.org/ISRVLorrinix/deleteProyCompraDetalleBatchResponse")>  _
        Function deleteProyCompraDetalleBatchAsync(ByVal isIdLorrinix As String, ByVal isProyecto As String, ByVal isIdPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/auProyCompra", ReplyAction:="http://tempuri.org/ISRVLorrinix/auProyCompraResponse")>  _
        Function auProyCompra(ByVal isIdLorrinix As String, ByVal isProyecto As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/auProyCompra", ReplyAction:="http://tempuri.org/ISRVLorrinix/auProyCompraResponse")>  _
        Function auProyCompraAsync(ByVal isIdLorrinix As String, ByVal isProyecto As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProyVentasTVenta", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProyVentasTVentaResponse")>  _
        Function get_ProyVentasTVenta(ByVal isIdLorrinix As String, ByVal ioPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal oVentas As Fachada.SRVLorrinix7.Ventas, ByVal iProyVentasDetalle As Fachada.SRVLorrinix7.ProyVentasDetalle) As Fachada.SRVLorrinix7.ProyVentasDetalle
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProyVentasTVenta", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProyVentasTVentaResponse")>  _
        Function get_ProyVentasTVentaAsync(ByVal isIdLorrinix As String, ByVal ioPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal oVentas As Fachada.SRVLorrinix7.Ventas, ByVal iProyVentasDetalle As Fachada.SRVLorrinix7.ProyVentasDetalle) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyVentasDetalle)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/registrar_CambioProYVentasDetalle", ReplyAction:="http://tempuri.org/ISRVLorrinix/registrar_CambioProYVentasDetalleResponse")>  _
        Function registrar_CambioProYVentasDetalle(ByVal isIdLorrinix As String, ByVal oPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal iProyVentasDetalle As Fachada.SRVLorrinix7.ProyVentasDetalle, ByVal sNDocUsuarioActivo As String, ByVal sTDocUsuarioActivo As String) As Fachada.SRVLorrinix7.ProyVentasDetalle
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/registrar_CambioProYVentasDetalle", ReplyAction:="http://tempuri.org/ISRVLorrinix/registrar_CambioProYVentasDetalleResponse")>  _
        Function registrar_CambioProYVentasDetalleAsync(ByVal isIdLorrinix As String, ByVal oPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal iProyVentasDetalle As Fachada.SRVLorrinix7.ProyVentasDetalle, ByVal sNDocUsuarioActivo As String, ByVal sTDocUsuarioActivo As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyVentasDetalle)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/registrar_CambioProYVentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/registrar_CambioProYVentasResponse")>  _
        Function registrar_CambioProYVentas(ByVal isIdLorrinix As String, ByVal oPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal iProyVentas As Fachada.SRVLorrinix7.ProyVentas) As Fachada.SRVLorrinix7.ProyVentas
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/registrar_CambioProYVentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/registrar_CambioProYVentasResponse")>  _
        Function registrar_CambioProYVentasAsync(ByVal isIdLorrinix As String, ByVal oPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal iProyVentas As Fachada.SRVLorrinix7.ProyVentas) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyVentas)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/procesar_Venta", ReplyAction:="http://tempuri.org/ISRVLorrinix/procesar_VentaResponse")>  _
        Function procesar_Venta(ByVal isIdLorrinix As String, ByVal idVenta As String, ByVal NDocUsuarioActivo As String, ByVal TDocUsuarioActivo As String, ByVal oDataProyecto As Fachada.SRVLorrinix7.PProyecto) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/procesar_Venta", ReplyAction:="http://tempuri.org/ISRVLorrinix/procesar_VentaResponse")>  _
        Function procesar_VentaAsync(ByVal isIdLorrinix As String, ByVal idVenta As String, ByVal NDocUsuarioActivo As String, ByVal TDocUsuarioActivo As String, ByVal oDataProyecto As Fachada.SRVLorrinix7.PProyecto) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoProyVentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoProyVentasResponse")>  _
        Function caja_AdministrativoProyVentas(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioSolicitud As Fachada.SRVLorrinix7.ProyVentas, ByVal ibAplicaProceso As Boolean) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoProyVentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoProyVentasResponse")>  _
        Function caja_AdministrativoProyVentasAsync(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioSolicitud As Fachada.SRVLorrinix7.ProyVentas, ByVal ibAplicaProceso As Boolean) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoProyPagosF", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoProyPagosFResponse")>  _
        Function caja_AdministrativoProyPagosF(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioSolicitud As Fachada.SRVLorrinix7.ProyPagosF, ByVal ibAplicaProceso As Boolean) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoProyPagosF", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoProyPagosFResponse")>  _
        Function caja_AdministrativoProyPagosFAsync(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioSolicitud As Fachada.SRVLorrinix7.ProyPagosF, ByVal ibAplicaProceso As Boolean) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoProyectos", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoProyectosResponse")>  _
        Function caja_AdministrativoProyectos(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioProyecto As String, ByVal sIdProceso As String, ByVal ibAplicaProceso As Boolean) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoProyectos", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoProyectosResponse")>  _
        Function caja_AdministrativoProyectosAsync(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioProyecto As String, ByVal sIdProceso As String, ByVal ibAplicaProceso As Boolean) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cargarProyectosNovedades", ReplyAction:="http://tempuri.org/ISRVLorrinix/cargarProyectosNovedadesResponse")>  _
        Function cargarProyectosNovedades(ByVal isIdLorrinix As String, ByVal sValorCombo As String, ByVal sTablero As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cargarProyectosNovedades", ReplyAction:="http://tempuri.org/ISRVLorrinix/cargarProyectosNovedadesResponse")>  _
        Function cargarProyectosNovedadesAsync(ByVal isIdLorrinix As String, ByVal sValorCombo As String, ByVal sTablero As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getLogProcesosAuto", ReplyAction:="http://tempuri.org/ISRVLorrinix/getLogProcesosAutoResponse")>  _
        Function getLogProcesosAuto(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getLogProcesosAuto", ReplyAction:="http://tempuri.org/ISRVLorrinix/getLogProcesosAutoResponse")>  _
        Function getLogProcesosAutoAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDatosTableroControl", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDatosTableroControlResponse")>  _
        Function getDatosTableroControl(ByVal sCodigo As String, ByVal isIdLorrinix As String, ByVal sParametros As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDatosTableroControl", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDatosTableroControlResponse")>  _
        Function getDatosTableroControlAsync(ByVal sCodigo As String, ByVal isIdLorrinix As String, ByVal sParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getVentaxFondoXSubEstado", ReplyAction:="http://tempuri.org/ISRVLorrinix/getVentaxFondoXSubEstadoResponse")>  _
        Function getVentaxFondoXSubEstado(ByVal sSubEstado As String, ByVal isIdLorrinix As String, ByVal fInicial As Date, ByVal fFinal As Date, ByVal Estado As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getVentaxFondoXSubEstado", ReplyAction:="http://tempuri.org/ISRVLorrinix/getVentaxFondoXSubEstadoResponse")>  _
        Function getVentaxFondoXSubEstadoAsync(ByVal sSubEstado As String, ByVal isIdLorrinix As String, ByVal fInicial As Date, ByVal fFinal As Date, ByVal Estado As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cargarProyectosNovedadesDetalle", ReplyAction:="http://tempuri.org/ISRVLorrinix/cargarProyectosNovedadesDetalleResponse")>  _
        Function cargarProyectosNovedadesDetalle(ByVal isIdLorrinix As String, ByVal sCtivo As String, ByVal sCodCtivo As String, ByVal sTablero As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cargarProyectosNovedadesDetalle", ReplyAction:="http://tempuri.org/ISRVLorrinix/cargarProyectosNovedadesDetalleResponse")>  _
        Function cargarProyectosNovedadesDetalleAsync(ByVal isIdLorrinix As String, ByVal sCtivo As String, ByVal sCodCtivo As String, ByVal sTablero As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getTBLResumido", ReplyAction:="http://tempuri.org/ISRVLorrinix/getTBLResumidoResponse")>  _
        Function getTBLResumido(ByVal isIdLorrinix As String, ByVal sParametros As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getTBLResumido", ReplyAction:="http://tempuri.org/ISRVLorrinix/getTBLResumidoResponse")>  _
        Function getTBLResumidoAsync(ByVal isIdLorrinix As String, ByVal sParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ExportarProceso", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ExportarProcesoResponse")>  _
        Function get_ExportarProceso(ByVal isIdLorrinix As String, ByVal sIdproceso As String, ByVal sNomPerfil As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ExportarProceso", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ExportarProcesoResponse")>  _
        Function get_ExportarProcesoAsync(ByVal isIdLorrinix As String, ByVal sIdproceso As String, ByVal sNomPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/updEstadoTRXSinC", ReplyAction:="http://tempuri.org/ISRVLorrinix/updEstadoTRXSinCResponse")>  _
        Function updEstadoTRXSinC(ByVal IdLorrinix As String, ByVal isIdPrestamo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/updEstadoTRXSinC", ReplyAction:="http://tempuri.org/ISRVLorrinix/updEstadoTRXSinCResponse")>  _
        Function updEstadoTRXSinCAsync(ByVal IdLorrinix As String, ByVal isIdPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/personasMGR", ReplyAction:="http://tempuri.org/ISRVLorrinix/personasMGRResponse")>  _
        Function personasMGR(ByVal IdLorrinix As String, ByVal sXMLPersonas As String, ByVal noP As Integer) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/personasMGR", ReplyAction:="http://tempuri.org/ISRVLorrinix/personasMGRResponse")>  _
        Function personasMGRAsync(ByVal IdLorrinix As String, ByVal sXMLPersonas As String, ByVal noP As Integer) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDatosDataCredito", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDatosDataCreditoResponse")>  _
        Function getDatosDataCredito(ByVal isIdkatios As String, ByVal sDataCredito As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDatosDataCredito", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDatosDataCreditoResponse")>  _
        Function getDatosDataCreditoAsync(ByVal isIdkatios As String, ByVal sDataCredito As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/tableroControl_ProcesosEA", ReplyAction:="http://tempuri.org/ISRVLorrinix/tableroControl_ProcesosEAResponse")>  _
        Function tableroControl_ProcesosEA(ByVal isIdkatios As String, ByVal sFechaIni As String, ByVal sFechaFin As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/tableroControl_ProcesosEA", ReplyAction:="http://tempuri.org/ISRVLorrinix/tableroControl_ProcesosEAResponse")>  _
        Function tableroControl_ProcesosEAAsync(ByVal isIdkatios As String, ByVal sFechaIni As String, ByVal sFechaFin As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/ajustesVentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/ajustesVentasResponse")>  _
        Function ajustesVentas(ByVal isIdkatios As String, ByVal sFechaIni As String, ByVal sFechaFin As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/ajustesVentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/ajustesVentasResponse")>  _
        Function ajustesVentasAsync(ByVal isIdkatios As String, ByVal sFechaIni As String, ByVal sFechaFin As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/clasificacionEmpresa", ReplyAction:="http://tempuri.org/ISRVLorrinix/clasificacionEmpresaResponse")>  _
        Function clasificacionEmpresa(ByVal idLorrinix As String, ByVal nivel1 As Integer, ByVal nivel2 As Integer, ByVal nivel3 As Integer) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/clasificacionEmpresa", ReplyAction:="http://tempuri.org/ISRVLorrinix/clasificacionEmpresaResponse")>  _
        Function clasificacionEmpresaAsync(ByVal idLorrinix As String, ByVal nivel1 As Integer, ByVal nivel2 As Integer, ByVal nivel3 As Integer) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/PerfilClaEmpresasTipoPerfil", ReplyAction:="http://tempuri.org/ISRVLorrinix/PerfilClaEmpresasTipoPerfilResponse")>  _
        Function PerfilClaEmpresasTipoPerfil(ByVal idLorrinix As String, ByVal isTipoPerfil As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/PerfilClaEmpresasTipoPerfil", ReplyAction:="http://tempuri.org/ISRVLorrinix/PerfilClaEmpresasTipoPerfilResponse")>  _
        Function PerfilClaEmpresasTipoPerfilAsync(ByVal idLorrinix As String, ByVal isTipoPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/PerfilClaEmpresas", ReplyAction:="http://tempuri.org/ISRVLorrinix/PerfilClaEmpresasResponse")>  _
        Function PerfilClaEmpresas(ByVal idLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/PerfilClaEmpresas", ReplyAction:="http://tempuri.org/ISRVLorrinix/PerfilClaEmpresasResponse")>  _
        Function PerfilClaEmpresasAsync(ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/oficinasClaEmpresa", ReplyAction:="http://tempuri.org/ISRVLorrinix/oficinasClaEmpresaResponse")>  _
        Function oficinasClaEmpresa(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/oficinasClaEmpresa", ReplyAction:="http://tempuri.org/ISRVLorrinix/oficinasClaEmpresaResponse")>  _
        Function oficinasClaEmpresaAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresasClaEmpresa", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresasClaEmpresaResponse")>  _
        Function empresasClaEmpresa(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresasClaEmpresa", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresasClaEmpresaResponse")>  _
        Function empresasClaEmpresaAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/insertarProcesos", ReplyAction:="http://tempuri.org/ISRVLorrinix/insertarProcesosResponse")>  _
        Function insertarProcesos(ByVal sIdLorrinix As String, ByVal Tdoc As String, ByVal Ndoc As String, ByVal xmlProcesos As String, ByVal nivel1 As String, ByVal nivel2 As String, ByVal nivel3 As String, ByVal empresa As String, ByVal oficina As String, ByVal perfilaccion As String, ByVal usuario As Boolean, ByVal sPERMenu As String, ByVal sPERExportar As String, ByVal sPERImportar As String, ByVal sPERProcesos As String, ByVal sPERDocumentos As String, ByVal sParametros As String, ByVal sPERProcesosExp As String, ByVal sXMLOficinas As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/insertarProcesos", ReplyAction:="http://tempuri.org/ISRVLorrinix/insertarProcesosResponse")>  _
        Function insertarProcesosAsync(ByVal sIdLorrinix As String, ByVal Tdoc As String, ByVal Ndoc As String, ByVal xmlProcesos As String, ByVal nivel1 As String, ByVal nivel2 As String, ByVal nivel3 As String, ByVal empresa As String, ByVal oficina As String, ByVal perfilaccion As String, ByVal usuario As Boolean, ByVal sPERMenu As String, ByVal sPERExportar As String, ByVal sPERImportar As String, ByVal sPERProcesos As String, ByVal sPERDocumentos As String, ByVal sParametros As String, ByVal sPERProcesosExp As String, ByVal sXMLOficinas As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_PrestamoxPersona", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_PrestamoxPersonaResponse")>  _
        Function get_PrestamoxPersona(ByVal idLorrinix As String, ByVal nDoc As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_PrestamoxPersona", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_PrestamoxPersonaResponse")>  _
        Function get_PrestamoxPersonaAsync(ByVal idLorrinix As String, ByVal nDoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_TprocesosxPrestamo", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_TprocesosxPrestamoResponse")>  _
        Function get_TprocesosxPrestamo(ByVal idLorrinix As String, ByVal idprestamo As String, ByVal idProceso As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_TprocesosxPrestamo", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_TprocesosxPrestamoResponse")>  _
        Function get_TprocesosxPrestamoAsync(ByVal idLorrinix As String, ByVal idprestamo As String, ByVal idProceso As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProyVentaxPrestamo", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProyVentaxPrestamoResponse")>  _
        Function get_ProyVentaxPrestamo(ByVal idLorrinix As String, ByVal idprestamo As String, ByVal sProcesos As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProyVentaxPrestamo", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProyVentaxPrestamoResponse")>  _
        Function get_ProyVentaxPrestamoAsync(ByVal idLorrinix As String, ByVal idprestamo As String, ByVal sProcesos As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProyectosxPrestamo", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProyectosxPrestamoResponse")>  _
        Function get_ProyectosxPrestamo(ByVal idLorrinix As String, ByVal idprestamo As String, ByVal sProcesos As String, ByVal isIdProceso As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProyectosxPrestamo", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProyectosxPrestamoResponse")>  _
        Function get_ProyectosxPrestamoAsync(ByVal idLorrinix As String, ByVal idprestamo As String, ByVal sProcesos As String, ByVal isIdProceso As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/validacionProYventa", ReplyAction:="http://tempuri.org/ISRVLorrinix/validacionProYventaResponse")>  _
        Function validacionProYventa(ByVal idLorrinix As String, ByVal idPrestamo As String, ByVal sProcesos As String, ByVal sCtivo As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/validacionProYventa", ReplyAction:="http://tempuri.org/ISRVLorrinix/validacionProYventaResponse")>  _
        Function validacionProYventaAsync(ByVal idLorrinix As String, ByVal idPrestamo As String, ByVal sProcesos As String, ByVal sCtivo As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/TraerColumnaPersona", ReplyAction:="http://tempuri.org/ISRVLorrinix/TraerColumnaPersonaResponse")>  _
        Function TraerColumnaPersona(ByVal idLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isColumna As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/TraerColumnaPersona", ReplyAction:="http://tempuri.org/ISRVLorrinix/TraerColumnaPersonaResponse")>  _
        Function TraerColumnaPersonaAsync(ByVal idLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isColumna As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ValidarTienePrstms", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ValidarTienePrstmsResponse")>  _
        Function get_ValidarTienePrstms(ByVal idLorrinix As String, ByVal idSol As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ValidarTienePrstms", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ValidarTienePrstmsResponse")>  _
        Function get_ValidarTienePrstmsAsync(ByVal idLorrinix As String, ByVal idSol As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/updateVentaDetalle", ReplyAction:="http://tempuri.org/ISRVLorrinix/updateVentaDetalleResponse")>  _
        Function updateVentaDetalle(ByVal sAdicionales As String, ByVal idLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/updateVentaDetalle", ReplyAction:="http://tempuri.org/ISRVLorrinix/updateVentaDetalleResponse")>  _
        Function updateVentaDetalleAsync(ByVal sAdicionales As String, ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/updateDesembolsoAmort", ReplyAction:="http://tempuri.org/ISRVLorrinix/updateDesembolsoAmortResponse")>  _
        Function updateDesembolsoAmort(ByVal IdPrestamo As String, ByVal idLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/updateDesembolsoAmort", ReplyAction:="http://tempuri.org/ISRVLorrinix/updateDesembolsoAmortResponse")>  _
        Function updateDesembolsoAmortAsync(ByVal IdPrestamo As String, ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getTitulosCompra", ReplyAction:="http://tempuri.org/ISRVLorrinix/getTitulosCompraResponse")>  _
        Function getTitulosCompra(ByVal IdPrestamo As String, ByVal idLorrinix As String, ByVal sDatos As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getTitulosCompra", ReplyAction:="http://tempuri.org/ISRVLorrinix/getTitulosCompraResponse")>  _
        Function getTitulosCompraAsync(ByVal IdPrestamo As String, ByVal idLorrinix As String, ByVal sDatos As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getLogProcesosEA", ReplyAction:="http://tempuri.org/ISRVLorrinix/getLogProcesosEAResponse")>  _
        Function getLogProcesosEA(ByVal Idproceso As String, ByVal idLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getLogProcesosEA", ReplyAction:="http://tempuri.org/ISRVLorrinix/getLogProcesosEAResponse")>  _
        Function getLogProcesosEAAsync(ByVal Idproceso As String, ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/updateEstado", ReplyAction:="http://tempuri.org/ISRVLorrinix/updateEstadoResponse")>  _
        Function updateEstado(ByVal idEstadoDestino As String, ByVal idPrestamo As String, ByVal idLorrinix As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/updateEstado", ReplyAction:="http://tempuri.org/ISRVLorrinix/updateEstadoResponse")>  _
        Function updateEstadoAsync(ByVal idEstadoDestino As String, ByVal idPrestamo As String, ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of Boolean)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDetalleTRXArbolV3", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDetalleTRXArbolV3Response")>  _
        Function getDetalleTRXArbolV3(ByVal idLorrinix As String, ByVal idDiario As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDetalleTRXArbolV3", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDetalleTRXArbolV3Response")>  _
        Function getDetalleTRXArbolV3Async(ByVal idLorrinix As String, ByVal idDiario As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDetalleTRXArbol", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDetalleTRXArbolResponse")>  _
        Function getDetalleTRXArbol(ByVal idLorrinix As String, ByVal idDiario As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDetalleTRXArbol", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDetalleTRXArbolResponse")>  _
        Function getDetalleTRXArbolAsync(ByVal idLorrinix As String, ByVal idDiario As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDetalleCuenta", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDetalleCuentaResponse")>  _
        Function getDetalleCuenta(ByVal idLorrinix As String, ByVal sBusqueda As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDetalleCuenta", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDetalleCuentaResponse")>  _
        Function getDetalleCuentaAsync(ByVal idLorrinix As String, ByVal sBusqueda As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getStatusServicio", ReplyAction:="http://tempuri.org/ISRVLorrinix/getStatusServicioResponse")>  _
        Function getStatusServicio() As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getStatusServicio", ReplyAction:="http://tempuri.org/ISRVLorrinix/getStatusServicioResponse")>  _
        Function getStatusServicioAsync() As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getProcesoEATablero", ReplyAction:="http://tempuri.org/ISRVLorrinix/getProcesoEATableroResponse")>  _
        Function getProcesoEATablero() As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getProcesoEATablero", ReplyAction:="http://tempuri.org/ISRVLorrinix/getProcesoEATableroResponse")>  _
        Function getProcesoEATableroAsync() As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDataVentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDataVentasResponse")>  _
        Function getDataVentas(ByVal sIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDataVentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDataVentasResponse")>  _
        Function getDataVentasAsync(ByVal sIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getFechaVenta", ReplyAction:="http://tempuri.org/ISRVLorrinix/getFechaVentaResponse")>  _
        Function getFechaVenta(ByVal idPrestamo As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getFechaVenta", ReplyAction:="http://tempuri.org/ISRVLorrinix/getFechaVentaResponse")>  _
        Function getFechaVentaAsync(ByVal idPrestamo As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get4UltimosDTFHistorico", ReplyAction:="http://tempuri.org/ISRVLorrinix/get4UltimosDTFHistoricoResponse")>  _
        Function get4UltimosDTFHistorico(ByVal sIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get4UltimosDTFHistorico", ReplyAction:="http://tempuri.org/ISRVLorrinix/get4UltimosDTFHistoricoResponse")>  _
        Function get4UltimosDTFHistoricoAsync(ByVal sIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/consultarTCFondeador", ReplyAction:="http://tempuri.org/ISRVLorrinix/consultarTCFondeadorResponse")>  _
        Function consultarTCFondeador(ByVal idLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/consultarTCFondeador", ReplyAction:="http://tempuri.org/ISRVLorrinix/consultarTCFondeadorResponse")>  _
        Function consultarTCFondeadorAsync(ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDiarioRetoma", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDiarioRetomaResponse")>  _
        Function getDiarioRetoma(ByVal idLorrinix As String, ByVal idCuenta As String, ByVal idProducto As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDiarioRetoma", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDiarioRetomaResponse")>  _
        Function getDiarioRetomaAsync(ByVal idLorrinix As String, ByVal idCuenta As String, ByVal idProducto As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getBalanceCuentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/getBalanceCuentasResponse")>  _
        Function getBalanceCuentas(ByVal idLorrinix As String, ByVal sCatExcluidas As String, ByVal sTipoClase As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getBalanceCuentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/getBalanceCuentasResponse")>  _
        Function getBalanceCuentasAsync(ByVal idLorrinix As String, ByVal sCatExcluidas As String, ByVal sTipoClase As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/addOficinas", ReplyAction:="http://tempuri.org/ISRVLorrinix/addOficinasResponse")>  _
        Function addOficinas(ByVal idLorrinix As String, ByVal sOficinas As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/addOficinas", ReplyAction:="http://tempuri.org/ISRVLorrinix/addOficinasResponse")>  _
        Function addOficinasAsync(ByVal idLorrinix As String, ByVal sOficinas As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getOficinas", ReplyAction:="http://tempuri.org/ISRVLorrinix/getOficinasResponse")>  _
        Function getOficinas(ByVal idLorrinix As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getOficinas", ReplyAction:="http://tempuri.org/ISRVLorrinix/getOficinasResponse")>  _
        Function getOficinasAsync(ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/UPDOficinas", ReplyAction:="http://tempuri.org/ISRVLorrinix/UPDOficinasResponse")>  _
        Function UPDOficinas(ByVal idLorrinix As String, ByVal sOficinas As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/UPDOficinas", ReplyAction:="http://tempuri.org/ISRVLorrinix/UPDOficinasResponse")>  _
        Function UPDOficinasAsync(ByVal idLorrinix As String, ByVal sOficinas As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/addDTFHistorico", ReplyAction:="http://tempuri.org/ISRVLorrinix/addDTFHistoricoResponse")>  _
        Function addDTFHistorico(ByVal idLorrinix As String, ByVal sDTFHistorico As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/addDTFHistorico", ReplyAction:="http://tempuri.org/ISRVLorrinix/addDTFHistoricoResponse")>  _
        Function addDTFHistoricoAsync(ByVal idLorrinix As String, ByVal sDTFHistorico As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDTFHistorico", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDTFHistoricoResponse")>  _
        Function getDTFHistorico(ByVal idLorrinix As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDTFHistorico", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDTFHistoricoResponse")>  _
        Function getDTFHistoricoAsync(ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/UPDDTFHistorico", ReplyAction:="http://tempuri.org/ISRVLorrinix/UPDDTFHistoricoResponse")>  _
        Function UPDDTFHistorico(ByVal idLorrinix As String, ByVal sDTFHistorico As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/UPDDTFHistorico", ReplyAction:="http://tempuri.org/ISRVLorrinix/UPDDTFHistoricoResponse")>  _
        Function UPDDTFHistoricoAsync(ByVal idLorrinix As String, ByVal sDTFHistorico As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/addUsura", ReplyAction:="http://tempuri.org/ISRVLorrinix/addUsuraResponse")>  _
        Function addUsura(ByVal idLorrinix As String, ByVal sUsura As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/addUsura", ReplyAction:="http://tempuri.org/ISRVLorrinix/addUsuraResponse")>  _
        Function addUsuraAsync(ByVal idLorrinix As String, ByVal sUsura As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getUsura", ReplyAction:="http://tempuri.org/ISRVLorrinix/getUsuraResponse")>  _
        Function getUsura(ByVal idLorrinix As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getUsura", ReplyAction:="http://tempuri.org/ISRVLorrinix/getUsuraResponse")>  _
        Function getUsuraAsync(ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/UPDUsura", ReplyAction:="http://tempuri.org/ISRVLorrinix/UPDUsuraResponse")>  _
        Function UPDUsura(ByVal idLorrinix As String, ByVal sUsura As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/UPDUsura", ReplyAction:="http://tempuri.org/ISRVLorrinix/UPDUsuraResponse")>  _
        Function UPDUsuraAsync(ByVal idLorrinix As String, ByVal sUsura As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/addPUC", ReplyAction:="http://tempuri.org/ISRVLorrinix/addPUCResponse")>  _
        Function addPUC(ByVal idLorrinix As String, ByVal sPUC As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/addPUC", ReplyAction:="http://tempuri.org/ISRVLorrinix/addPUCResponse")>  _
        Function addPUCAsync(ByVal idLorrinix As String, ByVal sPUC As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getPUC", ReplyAction:="http://tempuri.org/ISRVLorrinix/getPUCResponse")>  _
        Function getPUC(ByVal idLorrinix As String, ByVal nivel1 As String, ByVal nivel2 As String, ByVal clase As String, ByVal grupo As String, ByVal cuenta As String, ByVal subCuenta As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getPUC", ReplyAction:="http://tempuri.org/ISRVLorrinix/getPUCResponse")>  _
        Function getPUCAsync(ByVal idLorrinix As String, ByVal nivel1 As String, ByVal nivel2 As String, ByVal clase As String, ByVal grupo As String, ByVal cuenta As String, ByVal subCuenta As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/UPDPUC", ReplyAction:="http://tempuri.org/ISRVLorrinix/UPDPUCResponse")>  _
        Function UPDPUC(ByVal idLorrinix As String, ByVal sPUC As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/UPDPUC", ReplyAction:="http://tempuri.org/ISRVLorrinix/UPDPUCResponse")>  _
        Function UPDPUCAsync(ByVal idLorrinix As String, ByVal sPUC As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/UPDParametros", ReplyAction:="http://tempuri.org/ISRVLorrinix/UPDParametrosResponse")>  _
        Function UPDParametros(ByVal idLorrinix As String, ByVal sParamtros As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/UPDParametros", ReplyAction:="http://tempuri.org/ISRVLorrinix/UPDParametrosResponse")>  _
        Function UPDParametrosAsync(ByVal idLorrinix As String, ByVal sParamtros As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/AddParamtros", ReplyAction:="http://tempuri.org/ISRVLorrinix/AddParamtrosResponse")>  _
        Function AddParamtros(ByVal idLorrinix As String, ByVal sParametros As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/AddParamtros", ReplyAction:="http://tempuri.org/ISRVLorrinix/AddParamtrosResponse")>  _
        Function AddParamtrosAsync(ByVal idLorrinix As String, ByVal sParametros As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/FileSystem_lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/FileSystem_listaResponse")>  _
        Function FileSystem_lista(ByVal isIdLorrinix As String, ByVal isIdentificador As String, ByVal isTipo As String, ByVal isProducto As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/FileSystem_lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/FileSystem_listaResponse")>  _
        Function FileSystem_listaAsync(ByVal isIdLorrinix As String, ByVal isIdentificador As String, ByVal isTipo As String, ByVal isProducto As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_getIdAsociados", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_getIdAsociadosResponse")>  _
        Function caja_getIdAsociados(ByVal isAsociado As String, ByVal isTipoA As String, ByVal isIdLorrinix As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_getIdAsociados", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_getIdAsociadosResponse")>  _
        Function caja_getIdAsociadosAsync(ByVal isAsociado As String, ByVal isTipoA As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_CRIngresoVentaCargue", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_CRIngresoVentaCargueResponse")>  _
        Function caja_CRIngresoVentaCargue(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal oNCuenta As Cuenta, ByVal oPrestamo As Prestamos) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_CRIngresoVentaCargue", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_CRIngresoVentaCargueResponse")>  _
        Function caja_CRIngresoVentaCargueAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal oNCuenta As Cuenta, ByVal oPrestamo As Prestamos) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_Transferencia", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_TransferenciaResponse")>  _
        Function caja_Transferencia(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal idEmpresaAsociada As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_Transferencia", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_TransferenciaResponse")>  _
        Function caja_TransferenciaAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal idEmpresaAsociada As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_TransferenciaM1", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_TransferenciaM1Response")>  _
        Function caja_TransferenciaM1(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaDestino As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_TransferenciaM1", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_TransferenciaM1Response")>  _
        Function caja_TransferenciaM1Async(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaDestino As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_Administrativo", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoResponse")>  _
        Function caja_Administrativo(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal xParametros As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_Administrativo", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoResponse")>  _
        Function caja_AdministrativoAsync(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal xParametros As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoSolicitud", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoSolicitudResponse")>  _
        Function caja_AdministrativoSolicitud(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioSolicitud As Solicitud, ByVal ibAplicaProceso As Boolean, ByVal xParametros As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoSolicitud", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoSolicitudResponse")>  _
        Function caja_AdministrativoSolicitudAsync(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioSolicitud As Solicitud, ByVal ibAplicaProceso As Boolean, ByVal xParametros As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoTramite", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoTramiteResponse")>  _
        Function caja_AdministrativoTramite(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal idPrestamo As String, ByVal estado As String, ByVal subestado As String, ByVal xParametros As String, ByVal subestadoAnt As String, ByVal estadoAnt As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoTramite", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoTramiteResponse")>  _
        Function caja_AdministrativoTramiteAsync(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal idPrestamo As String, ByVal estado As String, ByVal subestado As String, ByVal xParametros As String, ByVal subestadoAnt As String, ByVal estadoAnt As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_CRIngresoDesembolso", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_CRIngresoDesembolsoResponse")>  _
        Function caja_CRIngresoDesembolso(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isCuentaCredito As String, ByVal isCuentaDestino As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idValorAdicional As Decimal) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_CRIngresoDesembolso", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_CRIngresoDesembolsoResponse")>  _
        Function caja_CRIngresoDesembolsoAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isCuentaCredito As String, ByVal isCuentaDestino As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idValorAdicional As Decimal) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_CREgresoDesembolso", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_CREgresoDesembolsoResponse")>  _
        Function caja_CREgresoDesembolso(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isCuentaOrigen As String, ByVal isCuentaCredito As String, ByVal isDato1 As String, ByVal isDato2 As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_CREgresoDesembolso", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_CREgresoDesembolsoResponse")>  _
        Function caja_CREgresoDesembolsoAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isCuentaOrigen As String, ByVal isCuentaCredito As String, ByVal isDato1 As String, ByVal isDato2 As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_CRCFPagoCuota", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_CRCFPagoCuotaResponse")>  _
        Function caja_CRCFPagoCuota(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal isTipo As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_CRCFPagoCuota", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_CRCFPagoCuotaResponse")>  _
        Function caja_CRCFPagoCuotaAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal isTipo As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_CRIngresoPagoCuota", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_CRIngresoPagoCuotaResponse")>  _
        Function caja_CRIngresoPagoCuota(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_CRIngresoPagoCuota", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_CRIngresoPagoCuotaResponse")>  _
        Function caja_CRIngresoPagoCuotaAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_CREgresoPagoCuota", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_CREgresoPagoCuotaResponse")>  _
        Function caja_CREgresoPagoCuota(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_CREgresoPagoCuota", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_CREgresoPagoCuotaResponse")>  _
        Function caja_CREgresoPagoCuotaAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_Dinamicas_ContratosxTipo", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_Dinamicas_ContratosxTipoResponse")>  _
        Function empresa_Dinamicas_ContratosxTipo(ByVal idLorrinix As String, ByVal isTipo As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_Dinamicas_ContratosxTipo", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_Dinamicas_ContratosxTipoResponse")>  _
        Function empresa_Dinamicas_ContratosxTipoAsync(ByVal idLorrinix As String, ByVal isTipo As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_Pagadurias", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_PagaduriasResponse")>  _
        Function empresa_Pagadurias(ByVal idLorrinix As String, ByVal NDoc As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_Pagadurias", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_PagaduriasResponse")>  _
        Function empresa_PagaduriasAsync(ByVal idLorrinix As String, ByVal NDoc As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/pagaduria_UPD", ReplyAction:="http://tempuri.org/ISRVLorrinix/pagaduria_UPDResponse")>  _
        Function pagaduria_UPD(ByVal tdoc As String, ByVal Ndoc As String, ByVal tdoccontacto As String, ByVal ndoccontacto As String, ByVal periodicidad As String, ByVal fechanomina As String, ByVal fechanovedad As String, ByVal proceso As String, ByVal plantilla As String, ByVal nombre As String, ByVal nombrecontacto As String, ByVal idkatios As String, ByVal sSector As String, ByVal sProducto As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/pagaduria_UPD", ReplyAction:="http://tempuri.org/ISRVLorrinix/pagaduria_UPDResponse")>  _
        Function pagaduria_UPDAsync(ByVal tdoc As String, ByVal Ndoc As String, ByVal tdoccontacto As String, ByVal ndoccontacto As String, ByVal periodicidad As String, ByVal fechanomina As String, ByVal fechanovedad As String, ByVal proceso As String, ByVal plantilla As String, ByVal nombre As String, ByVal nombrecontacto As String, ByVal idkatios As String, ByVal sSector As String, ByVal sProducto As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/pagaduria_add", ReplyAction:="http://tempuri.org/ISRVLorrinix/pagaduria_addResponse")>  _
        Function pagaduria_add(ByVal IdLorrinix As String, ByVal TDoc As String, ByVal NDoc As String, ByVal Periodicidad As String, ByVal FechaNomina As Integer, ByVal FechaNovedades As Integer, ByVal Plantilla As String, ByVal Proceso As String, ByVal DIncorporacionLibranza As Integer, ByVal ContactoPrincipal As String, ByVal ContactoNomina As String, ByVal ContactoTesoreria As String, ByVal ContactoNovedades As String, ByVal FechaPTercero As Integer, ByVal FechaCNovedades As Integer, ByVal FechaInconsistencias As Integer, ByVal FechaListadoPagos As Integer, ByVal DVisacionLibranza As String, ByVal OpDescuentoVacaciones As String, ByVal NominaProteccion As String, ByVal NMaxCreditosAsociad As Integer, ByVal PCompraCartera As String, ByVal InfoVLCC As String, ByVal InfoRNCC As String, ByVal Observaciones As String, ByVal NDoccContacto As String, ByVal TDoccContacto As String, ByVal TipoEjecucion As Integer, ByVal Descripcion As String, ByVal CodigoOficina As String, ByVal EmpresasAsociadas As String, ByVal PGContratos As String, ByVal sSector As String, ByVal sProducto As String, ByVal sParamtros As String, ByVal Codigo As String, ByVal PGVariables As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/pagaduria_add", ReplyAction:="http://tempuri.org/ISRVLorrinix/pagaduria_addResponse")>  _
        Function pagaduria_addAsync(ByVal IdLorrinix As String, ByVal TDoc As String, ByVal NDoc As String, ByVal Periodicidad As String, ByVal FechaNomina As Integer, ByVal FechaNovedades As Integer, ByVal Plantilla As String, ByVal Proceso As String, ByVal DIncorporacionLibranza As Integer, ByVal ContactoPrincipal As String, ByVal ContactoNomina As String, ByVal ContactoTesoreria As String, ByVal ContactoNovedades As String, ByVal FechaPTercero As Integer, ByVal FechaCNovedades As Integer, ByVal FechaInconsistencias As Integer, ByVal FechaListadoPagos As Integer, ByVal DVisacionLibranza As String, ByVal OpDescuentoVacaciones As String, ByVal NominaProteccion As String, ByVal NMaxCreditosAsociad As Integer, ByVal PCompraCartera As String, ByVal InfoVLCC As String, ByVal InfoRNCC As String, ByVal Observaciones As String, ByVal NDoccContacto As String, ByVal TDoccContacto As String, ByVal TipoEjecucion As Integer, ByVal Descripcion As String, ByVal CodigoOficina As String, ByVal EmpresasAsociadas As String, ByVal PGContratos As String, ByVal sSector As String, ByVal sProducto As String, ByVal sParamtros As String, ByVal Codigo As String, ByVal PGVariables As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/pagaduria_lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/pagaduria_listaResponse")>  _
        Function pagaduria_lista(ByVal idLorrinix As String, ByVal Busqueda As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/pagaduria_lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/pagaduria_listaResponse")>  _
        Function pagaduria_listaAsync(ByVal idLorrinix As String, ByVal Busqueda As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_PagaduriaBusqueda", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_PagaduriaBusquedaResponse")>  _
        Function get_PagaduriaBusqueda(ByVal isPagaduria As String, ByVal isIdLorrinix As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_PagaduriaBusqueda", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_PagaduriaBusquedaResponse")>  _
        Function get_PagaduriaBusquedaAsync(ByVal isPagaduria As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getEmpresasPagaduria", ReplyAction:="http://tempuri.org/ISRVLorrinix/getEmpresasPagaduriaResponse")>  _
        Function getEmpresasPagaduria(ByVal isIdLorrinix As String, ByVal codPagaduria As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getEmpresasPagaduria", ReplyAction:="http://tempuri.org/ISRVLorrinix/getEmpresasPagaduriaResponse")>  _
        Function getEmpresasPagaduriaAsync(ByVal isIdLorrinix As String, ByVal codPagaduria As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_EmpresasAsociadasPag", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_EmpresasAsociadasPagResponse")>  _
        Function get_EmpresasAsociadasPag(ByVal isIdLorrinix As String) As System.Data.DataSet
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_EmpresasAsociadasPag", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_EmpresasAsociadasPagResponse")>  _
        Function get_EmpresasAsociadasPagAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Data.DataSet)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_PlantillasPagaduria", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_PlantillasPagaduriaResponse")>  _
        Function get_PlantillasPagaduria(ByVal isIdLorrinix As String, ByVal isCondicion As String) As System.Data.DataSet
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_PlantillasPagaduria", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_PlantillasPagaduriaResponse")>  _
        Function get_PlantillasPagaduriaAsync(ByVal isIdLorrinix As String, ByVal isCondicion As String) As System.Threading.Tasks.Task(Of System.Data.DataSet)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ListaOficinas", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ListaOficinasResponse")>  _
        Function get_ListaOficinas(ByVal isIdLorrinix As String, ByVal isIdOficina As String, ByVal isTDoc As String, ByVal isNDoc As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ListaOficinas", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ListaOficinasResponse")>  _
        Function get_ListaOficinasAsync(ByVal isIdLorrinix As String, ByVal isIdOficina As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/EjecucionComercial", ReplyAction:="http://tempuri.org/ISRVLorrinix/EjecucionComercialResponse")>  _
        Function EjecucionComercial(ByVal IdLorrinix As String, ByVal TDoc As String, ByVal NDoc As String, ByVal codOficina As String, ByVal tipoEjecucion As String, ByVal sParametros As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/EjecucionComercial", ReplyAction:="http://tempuri.org/ISRVLorrinix/EjecucionComercialResponse")>  _
        Function EjecucionComercialAsync(ByVal IdLorrinix As String, ByVal TDoc As String, ByVal NDoc As String, ByVal codOficina As String, ByVal tipoEjecucion As String, ByVal sParametros As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/Comerciales_lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/Comerciales_listaResponse")>  _
        Function Comerciales_lista(ByVal idLorrinix As String, ByVal Busqueda As String, ByVal isIdOficina As String, ByVal bImportaEstado As Boolean) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/Comerciales_lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/Comerciales_listaResponse")>  _
        Function Comerciales_listaAsync(ByVal idLorrinix As String, ByVal Busqueda As String, ByVal isIdOficina As String, ByVal bImportaEstado As Boolean) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/usuariosSistema_getUsuario", ReplyAction:="http://tempuri.org/ISRVLorrinix/usuariosSistema_getUsuarioResponse")>  _
        Function usuariosSistema_getUsuario(ByVal idkatios As String, ByVal tdoc As String, ByVal ndoc As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/usuariosSistema_getUsuario", ReplyAction:="http://tempuri.org/ISRVLorrinix/usuariosSistema_getUsuarioResponse")>  _
        Function usuariosSistema_getUsuarioAsync(ByVal idkatios As String, ByVal tdoc As String, ByVal ndoc As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/usuariosSistema_lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/usuariosSistema_listaResponse")>  _
        Function usuariosSistema_lista(ByVal idLorrinix As String, ByVal Busqueda As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/usuariosSistema_lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/usuariosSistema_listaResponse")>  _
        Function usuariosSistema_listaAsync(ByVal idLorrinix As String, ByVal Busqueda As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/CRUDUsuariosSistema", ReplyAction:="http://tempuri.org/ISRVLorrinix/CRUDUsuariosSistemaResponse")>  _
        Function CRUDUsuariosSistema(ByVal usuSistema As VbusuariosSistema, ByVal tipoOperacion As String, ByVal idLorrinix As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/CRUDUsuariosSistema", ReplyAction:="http://tempuri.org/ISRVLorrinix/CRUDUsuariosSistemaResponse")>  _
        Function CRUDUsuariosSistemaAsync(ByVal usuSistema As VbusuariosSistema, ByVal tipoOperacion As String, ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getCausales", ReplyAction:="http://tempuri.org/ISRVLorrinix/getCausalesResponse")>  _
        Function getCausales(ByVal isIdLorrinix As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getCausales", ReplyAction:="http://tempuri.org/ISRVLorrinix/getCausalesResponse")>  _
        Function getCausalesAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getCausalesXEstado", ReplyAction:="http://tempuri.org/ISRVLorrinix/getCausalesXEstadoResponse")>  _
        Function getCausalesXEstado(ByVal idLorrinix As String, ByVal Estado As String, ByVal SubEstado As String, ByVal EstadoAnt As String, ByVal SubEstadoAnt As String) As Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getCausalesXEstado", ReplyAction:="http://tempuri.org/ISRVLorrinix/getCausalesXEstadoResponse")>  _
        Function getCausalesXEstadoAsync(ByVal idLorrinix As String, ByVal Estado As String, ByVal SubEstado As String, ByVal EstadoAnt As String, ByVal SubEstadoAnt As String) As System.Threading.Tasks.Task(Of Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_CodigosDane", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_CodigosDaneResponse")>  _
        Function get_CodigosDane(ByVal idLorrinix As String, ByVal Departamento As String) As System.Data.DataSet
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_CodigosDane", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_CodigosDaneResponse")>  _
        Function get_CodigosDaneAsync(ByVal idLorrinix As String, ByVal Departamento As String) As System.Threading.Tasks.Task(Of System.Data.DataSet)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_EstadosPosibles", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_EstadosPosiblesResponse")>  _
        Function empresa_EstadosPosibles(ByVal isIdLorrinix As String, ByVal sActividad As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_EstadosPosibles", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_EstadosPosiblesResponse")>  _
        Function empresa_EstadosPosiblesAsync(ByVal isIdLorrinix As String, ByVal sActividad As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/solicitud_ActualizarValor", ReplyAction:="http://tempuri.org/ISRVLorrinix/solicitud_ActualizarValorResponse")>  _
        Function solicitud_ActualizarValor(ByVal IdLorrinix As String, ByVal sIdSolicitud As String, ByVal sData As String, ByVal sValor As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/solicitud_ActualizarValor", ReplyAction:="http://tempuri.org/ISRVLorrinix/solicitud_ActualizarValorResponse")>  _
        Function solicitud_ActualizarValorAsync(ByVal IdLorrinix As String, ByVal sIdSolicitud As String, ByVal sData As String, ByVal sValor As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_EstructurasVT", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_EstructurasVTResponse")>  _
        Function get_EstructurasVT(ByVal idLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_EstructurasVT", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_EstructurasVTResponse")>  _
        Function get_EstructurasVTAsync(ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/consultasProfile", ReplyAction:="http://tempuri.org/ISRVLorrinix/consultasProfileResponse")>  _
        Function consultasProfile(ByVal idLorrinix As String, ByVal tipo As String, ByVal d1 As String, ByVal d2 As String, ByVal d3 As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/consultasProfile", ReplyAction:="http://tempuri.org/ISRVLorrinix/consultasProfileResponse")>  _
        Function consultasProfileAsync(ByVal idLorrinix As String, ByVal tipo As String, ByVal d1 As String, ByVal d2 As String, ByVal d3 As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cartera_getDetalleCategoria", ReplyAction:="http://tempuri.org/ISRVLorrinix/cartera_getDetalleCategoriaResponse")>  _
        Function cartera_getDetalleCategoria(ByVal isCategoria As String, ByVal isIdLorrinix As String, ByVal iTipo As String, ByVal sIdPrestamo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cartera_getDetalleCategoria", ReplyAction:="http://tempuri.org/ISRVLorrinix/cartera_getDetalleCategoriaResponse")>  _
        Function cartera_getDetalleCategoriaAsync(ByVal isCategoria As String, ByVal isIdLorrinix As String, ByVal iTipo As String, ByVal sIdPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cartera_getDetalleSaldosF", ReplyAction:="http://tempuri.org/ISRVLorrinix/cartera_getDetalleSaldosFResponse")>  _
        Function cartera_getDetalleSaldosF(ByVal isIdLorrinix As String, ByVal sIdPrestamo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cartera_getDetalleSaldosF", ReplyAction:="http://tempuri.org/ISRVLorrinix/cartera_getDetalleSaldosFResponse")>  _
        Function cartera_getDetalleSaldosFAsync(ByVal isIdLorrinix As String, ByVal sIdPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cartera_getDetallePuente", ReplyAction:="http://tempuri.org/ISRVLorrinix/cartera_getDetallePuenteResponse")>  _
        Function cartera_getDetallePuente(ByVal isIdPuente As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cartera_getDetallePuente", ReplyAction:="http://tempuri.org/ISRVLorrinix/cartera_getDetallePuenteResponse")>  _
        Function cartera_getDetallePuenteAsync(ByVal isIdPuente As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getPUCCuentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/getPUCCuentasResponse")>  _
        Function getPUCCuentas(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getPUCCuentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/getPUCCuentasResponse")>  _
        Function getPUCCuentasAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/buscadorGenerico", ReplyAction:="http://tempuri.org/ISRVLorrinix/buscadorGenericoResponse")>  _
        Function buscadorGenerico(ByVal isIdkatios As String, ByVal id As String, ByVal texto As String, ByVal sData1 As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/buscadorGenerico", ReplyAction:="http://tempuri.org/ISRVLorrinix/buscadorGenericoResponse")>  _
        Function buscadorGenericoAsync(ByVal isIdkatios As String, ByVal id As String, ByVal texto As String, ByVal sData1 As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/updDetTRX", ReplyAction:="http://tempuri.org/ISRVLorrinix/updDetTRXResponse")>  _
        Function updDetTRX(ByVal IdLorrinix As String, ByVal oDiarioTRX As Fachada.SRVLorrinix7.DiarioTRX) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/updDetTRX", ReplyAction:="http://tempuri.org/ISRVLorrinix/updDetTRXResponse")>  _
        Function updDetTRXAsync(ByVal IdLorrinix As String, ByVal oDiarioTRX As Fachada.SRVLorrinix7.DiarioTRX) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/AdmonPlantillas_Inset_Update", ReplyAction:="http://tempuri.org/ISRVLorrinix/AdmonPlantillas_Inset_UpdateResponse")>  _
        Function AdmonPlantillas_Inset_Update(ByVal isIdkatios As String, ByVal sOpcion As String, ByVal sCodPlatilla As String, ByVal sDesc As String, ByVal sSeparador As String, ByVal sRaiz As String, ByVal sTipoNovedad As String, ByVal sTipoEjec As String, ByVal sDestino As String, ByVal sMaxNoReg As String, ByVal sNombre As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/AdmonPlantillas_Inset_Update", ReplyAction:="http://tempuri.org/ISRVLorrinix/AdmonPlantillas_Inset_UpdateResponse")>  _
        Function AdmonPlantillas_Inset_UpdateAsync(ByVal isIdkatios As String, ByVal sOpcion As String, ByVal sCodPlatilla As String, ByVal sDesc As String, ByVal sSeparador As String, ByVal sRaiz As String, ByVal sTipoNovedad As String, ByVal sTipoEjec As String, ByVal sDestino As String, ByVal sMaxNoReg As String, ByVal sNombre As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/AdmonPlantillas_lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/AdmonPlantillas_listaResponse")>  _
        Function AdmonPlantillas_lista(ByVal isIdkatios As String, ByVal sCodPlatilla As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/AdmonPlantillas_lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/AdmonPlantillas_listaResponse")>  _
        Function AdmonPlantillas_listaAsync(ByVal isIdkatios As String, ByVal sCodPlatilla As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/proyVentas_add", ReplyAction:="http://tempuri.org/ISRVLorrinix/proyVentas_addResponse")>  _
        Function proyVentas_add(ByVal isIdkatios As String, ByVal proyVentas As Fachada.SRVLorrinix7.ProyVentas) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/proyVentas_add", ReplyAction:="http://tempuri.org/ISRVLorrinix/proyVentas_addResponse")>  _
        Function proyVentas_addAsync(ByVal isIdkatios As String, ByVal proyVentas As Fachada.SRVLorrinix7.ProyVentas) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYPagos", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYPagosResponse")>  _
        Function get_ProYPagos(ByVal isIdkatios As String, ByVal isCtivo As String) As Fachada.SRVLorrinix7.ProyPagos
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYPagos", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYPagosResponse")>  _
        Function get_ProYPagosAsync(ByVal isIdkatios As String, ByVal isCtivo As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyPagos)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoProyPagos", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoProyPagosResponse")>  _
        Function caja_AdministrativoProyPagos(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioSolicitud As Fachada.SRVLorrinix7.ProyPagos, ByVal ibAplicaProceso As Boolean) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoProyPagos", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_AdministrativoProyPagosResponse")>  _
        Function caja_AdministrativoProyPagosAsync(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, ByVal isRef2 As String, ByVal ioSolicitud As Fachada.SRVLorrinix7.ProyPagos, ByVal ibAplicaProceso As Boolean) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_IDEmpresasAsociadas", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_IDEmpresasAsociadasResponse")>  _
        Function get_IDEmpresasAsociadas(ByVal isIdLorrinix As String, ByVal isDescripcion As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_IDEmpresasAsociadas", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_IDEmpresasAsociadasResponse")>  _
        Function get_IDEmpresasAsociadasAsync(ByVal isIdLorrinix As String, ByVal isDescripcion As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYPagosDetalle", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYPagosDetalleResponse")>  _
        Function get_ProYPagosDetalle(ByVal isIdkatios As String, ByVal isCtivo As String, ByVal isIdPrestamo As String) As Fachada.SRVLorrinix7.ProyPagosDetalle
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYPagosDetalle", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYPagosDetalleResponse")>  _
        Function get_ProYPagosDetalleAsync(ByVal isIdkatios As String, ByVal isCtivo As String, ByVal isIdPrestamo As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyPagosDetalle)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/proyVentasDetalle_add", ReplyAction:="http://tempuri.org/ISRVLorrinix/proyVentasDetalle_addResponse")>  _
        Function proyVentasDetalle_add(ByVal isIdkatios As String, ByVal proyVentas As Fachada.SRVLorrinix7.ProyVentasDetalle) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/proyVentasDetalle_add", ReplyAction:="http://tempuri.org/ISRVLorrinix/proyVentasDetalle_addResponse")>  _
        Function proyVentasDetalle_addAsync(ByVal isIdkatios As String, ByVal proyVentas As Fachada.SRVLorrinix7.ProyVentasDetalle) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYVentasDetalle", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYVentasDetalleResponse")>  _
        Function get_ProYVentasDetalle(ByVal isIdkatios As String, ByVal isCtivo As String, ByVal isIdPrestamo As String) As Fachada.SRVLorrinix7.ProyVentasDetalle
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYVentasDetalle", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYVentasDetalleResponse")>  _
        Function get_ProYVentasDetalleAsync(ByVal isIdkatios As String, ByVal isCtivo As String, ByVal isIdPrestamo As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyVentasDetalle)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYVentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYVentasResponse")>  _
        Function get_ProYVentas(ByVal isIdkatios As String, ByVal isCtivo As String) As Fachada.SRVLorrinix7.ProyVentas
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYVentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYVentasResponse")>  _
        Function get_ProYVentasAsync(ByVal isIdkatios As String, ByVal isCtivo As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyVentas)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYPagosF", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYPagosFResponse")>  _
        Function get_ProYPagosF(ByVal isIdkatios As String, ByVal isCtivo As String) As Fachada.SRVLorrinix7.ProyPagosF
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYPagosF", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYPagosFResponse")>  _
        Function get_ProYPagosFAsync(ByVal isIdkatios As String, ByVal isCtivo As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyPagosF)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYComprasC", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYComprasCResponse")>  _
        Function get_ProYComprasC(ByVal isIdkatios As String, ByVal isCtivo As String, ByVal iResumen As Integer, ByVal iIdPrestamo As Double) As Fachada.SRVLorrinix7.ProyCompra
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYComprasC", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYComprasCResponse")>  _
        Function get_ProYComprasCAsync(ByVal isIdkatios As String, ByVal isCtivo As String, ByVal iResumen As Integer, ByVal iIdPrestamo As Double) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyCompra)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYNovedadC", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYNovedadCResponse")>  _
        Function get_ProYNovedadC(ByVal isIdkatios As String, ByVal isCtivo As String) As Fachada.SRVLorrinix7.ProyNovedadV2
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYNovedadC", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYNovedadCResponse")>  _
        Function get_ProYNovedadCAsync(ByVal isIdkatios As String, ByVal isCtivo As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyNovedadV2)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYVentasC", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYVentasCResponse")>  _
        Function get_ProYVentasC(ByVal isIdkatios As String, ByVal isCtivo As String, ByVal iResumen As Integer, ByVal iIdPrestamo As Double) As Fachada.SRVLorrinix7.ProyVentas
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYVentasC", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYVentasCResponse")>  _
        Function get_ProYVentasCAsync(ByVal isIdkatios As String, ByVal isCtivo As String, ByVal iResumen As Integer, ByVal iIdPrestamo As Double) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyVentas)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYComprasXML", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYComprasXMLResponse")>  _
        Function get_ProYComprasXML(ByVal isIdkatios As String, ByVal isCtivo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYComprasXML", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYComprasXMLResponse")>  _
        Function get_ProYComprasXMLAsync(ByVal isIdkatios As String, ByVal isCtivo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYVentasXML", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYVentasXMLResponse")>  _
        Function get_ProYVentasXML(ByVal isIdkatios As String, ByVal isCtivo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYVentasXML", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYVentasXMLResponse")>  _
        Function get_ProYVentasXMLAsync(ByVal isIdkatios As String, ByVal isCtivo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_tableroProcesos", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_tableroProcesosResponse")>  _
        Function get_tableroProcesos(ByVal isIdLorrinix As String, ByVal iTipo As Integer, ByVal sProcesos As String, ByVal sTablero As String, ByVal Tdoc As String, ByVal ndoc As String, ByVal sBusqueda As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_tableroProcesos", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_tableroProcesosResponse")>  _
        Function get_tableroProcesosAsync(ByVal isIdLorrinix As String, ByVal iTipo As Integer, ByVal sProcesos As String, ByVal sTablero As String, ByVal Tdoc As String, ByVal ndoc As String, ByVal sBusqueda As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/procesarCompraFondeador", ReplyAction:="http://tempuri.org/ISRVLorrinix/procesarCompraFondeadorResponse")>  _
        Function procesarCompraFondeador(ByVal sIdLorrinix As String, ByVal xmlTrx As String, ByVal idPrestamo As String, ByVal isParametros As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/procesarCompraFondeador", ReplyAction:="http://tempuri.org/ISRVLorrinix/procesarCompraFondeadorResponse")>  _
        Function procesarCompraFondeadorAsync(ByVal sIdLorrinix As String, ByVal xmlTrx As String, ByVal idPrestamo As String, ByVal isParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/procesarProyecto", ReplyAction:="http://tempuri.org/ISRVLorrinix/procesarProyectoResponse")>  _
        Function procesarProyecto(ByVal isProyecto As String, ByVal sIdLorrinix As String, ByVal isIdProceso As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/procesarProyecto", ReplyAction:="http://tempuri.org/ISRVLorrinix/procesarProyectoResponse")>  _
        Function procesarProyectoAsync(ByVal isProyecto As String, ByVal sIdLorrinix As String, ByVal isIdProceso As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/ModificarProyecto", ReplyAction:="http://tempuri.org/ISRVLorrinix/ModificarProyectoResponse")>  _
        Function ModificarProyecto(ByVal isProyecto As String, ByVal sXMLDefiniciones As String, ByVal sIdLorrinix As String, ByVal isIdProceso As String, ByVal sTipo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/ModificarProyecto", ReplyAction:="http://tempuri.org/ISRVLorrinix/ModificarProyectoResponse")>  _
        Function ModificarProyectoAsync(ByVal isProyecto As String, ByVal sXMLDefiniciones As String, ByVal sIdLorrinix As String, ByVal isIdProceso As String, ByVal sTipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/registrarDetalleProyecto", ReplyAction:="http://tempuri.org/ISRVLorrinix/registrarDetalleProyectoResponse")>  _
        Function registrarDetalleProyecto(ByVal isProyecto As String, ByVal isIdPrestamo As String, ByVal isIdProceso As String, ByVal isCuentaDestino As String, ByVal isIdLorrinix As String, ByVal sParametros As String, ByVal tasa As Decimal) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/registrarDetalleProyecto", ReplyAction:="http://tempuri.org/ISRVLorrinix/registrarDetalleProyectoResponse")>  _
        Function registrarDetalleProyectoAsync(ByVal isProyecto As String, ByVal isIdPrestamo As String, ByVal isIdProceso As String, ByVal isCuentaDestino As String, ByVal isIdLorrinix As String, ByVal sParametros As String, ByVal tasa As Decimal) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/modificarDetalleProyectoNovedad", ReplyAction:="http://tempuri.org/ISRVLorrinix/modificarDetalleProyectoNovedadResponse")>  _
        Function modificarDetalleProyectoNovedad(ByVal isProyecto As String, ByVal isIdPrestamo As String, ByVal isIdProceso As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/modificarDetalleProyectoNovedad", ReplyAction:="http://tempuri.org/ISRVLorrinix/modificarDetalleProyectoNovedadResponse")>  _
        Function modificarDetalleProyectoNovedadAsync(ByVal isProyecto As String, ByVal isIdPrestamo As String, ByVal isIdProceso As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/eliminarDetalleProyecto", ReplyAction:="http://tempuri.org/ISRVLorrinix/eliminarDetalleProyectoResponse")>  _
        Function eliminarDetalleProyecto(ByVal isIdLorrinix As String, ByVal isProyecto As String, ByVal isIdPrestamo As String, ByVal isIdProceso As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/eliminarDetalleProyecto", ReplyAction:="http://tempuri.org/ISRVLorrinix/eliminarDetalleProyectoResponse")>  _
        Function eliminarDetalleProyectoAsync(ByVal isIdLorrinix As String, ByVal isProyecto As String, ByVal isIdPrestamo As String, ByVal isIdProceso As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_AsociadosxGrupo", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_AsociadosxGrupoResponse")>  _
        Function get_AsociadosxGrupo(ByVal sGrupo As String, ByVal isIdLorrinix As String) As Fachada.SRVLorrinix7.Asociados()
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_AsociadosxGrupo", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_AsociadosxGrupoResponse")>  _
        Function get_AsociadosxGrupoAsync(ByVal sGrupo As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.Asociados())
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_PlantillasXAsociado", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_PlantillasXAsociadoResponse")>  _
        Function get_PlantillasXAsociado(ByVal sGrupo As String, ByVal isIdLorrinix As String) As Fachada.SRVLorrinix7.PlantillaxAsociado()
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_PlantillasXAsociado", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_PlantillasXAsociadoResponse")>  _
        Function get_PlantillasXAsociadoAsync(ByVal sGrupo As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.PlantillaxAsociado())
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/ActualizarAsociado", ReplyAction:="http://tempuri.org/ISRVLorrinix/ActualizarAsociadoResponse")>  _
        Function ActualizarAsociado(ByVal asociados As Fachada.SRVLorrinix7.Asociados, ByVal isNoDoc As String, ByVal isTDoc As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/ActualizarAsociado", ReplyAction:="http://tempuri.org/ISRVLorrinix/ActualizarAsociadoResponse")>  _
        Function ActualizarAsociadoAsync(ByVal asociados As Fachada.SRVLorrinix7.Asociados, ByVal isNoDoc As String, ByVal isTDoc As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/adicionarAsociado", ReplyAction:="http://tempuri.org/ISRVLorrinix/adicionarAsociadoResponse")>  _
        Function adicionarAsociado(ByVal asociados As Fachada.SRVLorrinix7.Asociados, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/adicionarAsociado", ReplyAction:="http://tempuri.org/ISRVLorrinix/adicionarAsociadoResponse")>  _
        Function adicionarAsociadoAsync(ByVal asociados As Fachada.SRVLorrinix7.Asociados, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getAsociadoxFondo", ReplyAction:="http://tempuri.org/ISRVLorrinix/getAsociadoxFondoResponse")>  _
        Function getAsociadoxFondo(ByVal NombreP As String, ByVal isIdLorrinix As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getAsociadoxFondo", ReplyAction:="http://tempuri.org/ISRVLorrinix/getAsociadoxFondoResponse")>  _
        Function getAsociadoxFondoAsync(ByVal NombreP As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_Parametros", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ParametrosResponse")>  _
        Function get_Parametros(ByVal grupo As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_Parametros", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ParametrosResponse")>  _
        Function get_ParametrosAsync(ByVal grupo As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ParametrosNovedad", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ParametrosNovedadResponse")>  _
        Function get_ParametrosNovedad(ByVal grupo As String, ByVal isIdLorrinix As String, ByVal isCodigoPag As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ParametrosNovedad", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ParametrosNovedadResponse")>  _
        Function get_ParametrosNovedadAsync(ByVal grupo As String, ByVal isIdLorrinix As String, ByVal isCodigoPag As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_ProcesosV3", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_ProcesosV3Response")>  _
        Function empresa_ProcesosV3(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal tipo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_ProcesosV3", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_ProcesosV3Response")>  _
        Function empresa_ProcesosV3Async(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal tipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_ProcesosV2", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_ProcesosV2Response")>  _
        Function empresa_ProcesosV2(ByVal isIdLorrinix As String, ByVal tipo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_ProcesosV2", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_ProcesosV2Response")>  _
        Function empresa_ProcesosV2Async(ByVal isIdLorrinix As String, ByVal tipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cambiarEstado", ReplyAction:="http://tempuri.org/ISRVLorrinix/cambiarEstadoResponse")>  _
        Function cambiarEstado(ByVal IdLorrinix As String, ByVal IdProceso As String, ByVal NumeroProceso As Integer, ByVal Estado As String, ByVal SubEstado As String, ByVal EstadoAnt As String, ByVal SubEstadoAnt As String, ByVal TDoc As String, ByVal NDoc As String, ByVal IdDiario As String, ByVal Reasignar As Boolean) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cambiarEstado", ReplyAction:="http://tempuri.org/ISRVLorrinix/cambiarEstadoResponse")>  _
        Function cambiarEstadoAsync(ByVal IdLorrinix As String, ByVal IdProceso As String, ByVal NumeroProceso As Integer, ByVal Estado As String, ByVal SubEstado As String, ByVal EstadoAnt As String, ByVal SubEstadoAnt As String, ByVal TDoc As String, ByVal NDoc As String, ByVal IdDiario As String, ByVal Reasignar As Boolean) As System.Threading.Tasks.Task(Of Integer)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/CargarPlantilla", ReplyAction:="http://tempuri.org/ISRVLorrinix/CargarPlantillaResponse")>  _
        Function CargarPlantilla(ByVal codigo As String, ByVal xml As String, ByVal isIdLorrinix As String, ByVal iTipoArchivo As Integer) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/CargarPlantilla", ReplyAction:="http://tempuri.org/ISRVLorrinix/CargarPlantillaResponse")>  _
        Function CargarPlantillaAsync(ByVal codigo As String, ByVal xml As String, ByVal isIdLorrinix As String, ByVal iTipoArchivo As Integer) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/InsertProceso", ReplyAction:="http://tempuri.org/ISRVLorrinix/InsertProcesoResponse")>  _
        Function InsertProceso(ByVal oProceso As Fachada.SRVLorrinix7.ProcesosEA, ByVal isIdLorrinix As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/InsertProceso", ReplyAction:="http://tempuri.org/ISRVLorrinix/InsertProcesoResponse")>  _
        Function InsertProcesoAsync(ByVal oProceso As Fachada.SRVLorrinix7.ProcesosEA, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/validarProceso", ReplyAction:="http://tempuri.org/ISRVLorrinix/validarProcesoResponse")>  _
        Function validarProceso(ByVal IdProceso As String, ByVal isIdLorrinix As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/validarProceso", ReplyAction:="http://tempuri.org/ISRVLorrinix/validarProcesoResponse")>  _
        Function validarProcesoAsync(ByVal IdProceso As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getProcesoEA", ReplyAction:="http://tempuri.org/ISRVLorrinix/getProcesoEAResponse")>  _
        Function getProcesoEA(ByVal IdProceso As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getProcesoEA", ReplyAction:="http://tempuri.org/ISRVLorrinix/getProcesoEAResponse")>  _
        Function getProcesoEAAsync(ByVal IdProceso As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getNominaProteccion", ReplyAction:="http://tempuri.org/ISRVLorrinix/getNominaProteccionResponse")>  _
        Function getNominaProteccion(ByVal isIdLorrinix As String, ByVal PCNoContrato As String, ByVal PCNDocEmpresa As String, ByVal PCTDocEmpresa As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getNominaProteccion", ReplyAction:="http://tempuri.org/ISRVLorrinix/getNominaProteccionResponse")>  _
        Function getNominaProteccionAsync(ByVal isIdLorrinix As String, ByVal PCNoContrato As String, ByVal PCNDocEmpresa As String, ByVal PCTDocEmpresa As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getEmpresasLorrinix", ReplyAction:="http://tempuri.org/ISRVLorrinix/getEmpresasLorrinixResponse")>  _
        Function getEmpresasLorrinix(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getEmpresasLorrinix", ReplyAction:="http://tempuri.org/ISRVLorrinix/getEmpresasLorrinixResponse")>  _
        Function getEmpresasLorrinixAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/existeBD", ReplyAction:="http://tempuri.org/ISRVLorrinix/existeBDResponse")>  _
        Function existeBD(ByVal isBDName As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/existeBD", ReplyAction:="http://tempuri.org/ISRVLorrinix/existeBDResponse")>  _
        Function existeBDAsync(ByVal isBDName As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/migrarCrearYRestaurarBD", ReplyAction:="http://tempuri.org/ISRVLorrinix/migrarCrearYRestaurarBDResponse")>  _
        Function migrarCrearYRestaurarBD(ByVal isIdLorrinix As String, ByVal isBaseDatos As String, ByVal isPathBD As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/migrarCrearYRestaurarBD", ReplyAction:="http://tempuri.org/ISRVLorrinix/migrarCrearYRestaurarBDResponse")>  _
        Function migrarCrearYRestaurarBDAsync(ByVal isIdLorrinix As String, ByVal isBaseDatos As String, ByVal isPathBD As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerTiposPerfil", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerTiposPerfilResponse")>  _
        Function obtenerTiposPerfil(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerTiposPerfil", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerTiposPerfilResponse")>  _
        Function obtenerTiposPerfilAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerOficinasAsociadas", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerOficinasAsociadasResponse")>  _
        Function obtenerOficinasAsociadas(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerOficinasAsociadas", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerOficinasAsociadasResponse")>  _
        Function obtenerOficinasAsociadasAsync(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECImportarPerfilConfPag", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECImportarPerfilConfPagResponse")>  _
        Function obtenerSECImportarPerfilConfPag(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal sIdProceso As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECImportarPerfilConfPag", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECImportarPerfilConfPagResponse")>  _
        Function obtenerSECImportarPerfilConfPagAsync(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal sIdProceso As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECPerfilConfPagPlantillas", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECPerfilConfPagPlantillasResponse")>  _
        Function obtenerSECPerfilConfPagPlantillas(ByVal isIdLorrinix As String, ByVal isIdProceso As String, ByVal isIdPagaduria As String, ByVal isTipo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECPerfilConfPagPlantillas", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECPerfilConfPagPlantillasResponse")>  _
        Function obtenerSECPerfilConfPagPlantillasAsync(ByVal isIdLorrinix As String, ByVal isIdProceso As String, ByVal isIdPagaduria As String, ByVal isTipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECExportarPerfilConfPag", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECExportarPerfilConfPagResponse")>  _
        Function obtenerSECExportarPerfilConfPag(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal sIdProceso As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECExportarPerfilConfPag", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECExportarPerfilConfPagResponse")>  _
        Function obtenerSECExportarPerfilConfPagAsync(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal sIdProceso As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerProcesos", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerProcesosResponse")>  _
        Function obtenerProcesos(ByVal isIdLorrinix As String, ByVal isTipoProceso As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerProcesos", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerProcesosResponse")>  _
        Function obtenerProcesosAsync(ByVal isIdLorrinix As String, ByVal isTipoProceso As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECProcesosPerfil", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECProcesosPerfilResponse")>  _
        Function obtenerSECProcesosPerfil(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal sTipo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECProcesosPerfil", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECProcesosPerfilResponse")>  _
        Function obtenerSECProcesosPerfilAsync(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal sTipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECProcesosExpPerfil", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECProcesosExpPerfilResponse")>  _
        Function obtenerSECProcesosExpPerfil(ByVal isIdLorrinix As String, ByVal sPerfil As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECProcesosExpPerfil", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECProcesosExpPerfilResponse")>  _
        Function obtenerSECProcesosExpPerfilAsync(ByVal isIdLorrinix As String, ByVal sPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECDocPerfilCarp", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECDocPerfilCarpResponse")>  _
        Function obtenerSECDocPerfilCarp(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal sEntidad As String, ByVal sTipoEntidad As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECDocPerfilCarp", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECDocPerfilCarpResponse")>  _
        Function obtenerSECDocPerfilCarpAsync(ByVal isIdLorrinix As String, ByVal sPerfil As String, ByVal sEntidad As String, ByVal sTipoEntidad As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECDocPerfilConf", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECDocPerfilConfResponse")>  _
        Function obtenerSECDocPerfilConf(ByVal isIdLorrinix As String, ByVal sPerfil As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECDocPerfilConf", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECDocPerfilConfResponse")>  _
        Function obtenerSECDocPerfilConfAsync(ByVal isIdLorrinix As String, ByVal sPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECOpcionesConf", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECOpcionesConfResponse")>  _
        Function obtenerSECOpcionesConf(ByVal isIdLorrinix As String, ByVal sIdAplicacion As String, ByVal sPerfil As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECOpcionesConf", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECOpcionesConfResponse")>  _
        Function obtenerSECOpcionesConfAsync(ByVal isIdLorrinix As String, ByVal sIdAplicacion As String, ByVal sPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECOpcionesConfGeneral", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECOpcionesConfGeneralResponse")>  _
        Function obtenerSECOpcionesConfGeneral(ByVal isIdLorrinix As String, ByVal isAplicacion As String, ByVal isPerfil As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECOpcionesConfGeneral", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECOpcionesConfGeneralResponse")>  _
        Function obtenerSECOpcionesConfGeneralAsync(ByVal isIdLorrinix As String, ByVal isAplicacion As String, ByVal isPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECOpcionesPag", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECOpcionesPagResponse")>  _
        Function obtenerSECOpcionesPag(ByVal isIdLorrinix As String, ByVal sIdAplicacion As String, ByVal sIdForma As String, ByVal sPerfil As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECOpcionesPag", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECOpcionesPagResponse")>  _
        Function obtenerSECOpcionesPagAsync(ByVal isIdLorrinix As String, ByVal sIdAplicacion As String, ByVal sIdForma As String, ByVal sPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECOpciones", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECOpcionesResponse")>  _
        Function obtenerSECOpciones(ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sTipo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECOpciones", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECOpcionesResponse")>  _
        Function obtenerSECOpcionesAsync(ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sTipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECOpcionesEmpresa", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECOpcionesEmpresaResponse")>  _
        Function obtenerSECOpcionesEmpresa(ByVal isIdLorrinix As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sTipo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerSECOpcionesEmpresa", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerSECOpcionesEmpresaResponse")>  _
        Function obtenerSECOpcionesEmpresaAsync(ByVal isIdLorrinix As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sTipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/adicionarSECOpciones", ReplyAction:="http://tempuri.org/ISRVLorrinix/adicionarSECOpcionesResponse")>  _
        Function adicionarSECOpciones(ByVal sIDElemento As String, ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sTipo As String, ByVal sEsForma As String, ByVal sLlave As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/adicionarSECOpciones", ReplyAction:="http://tempuri.org/ISRVLorrinix/adicionarSECOpcionesResponse")>  _
        Function adicionarSECOpcionesAsync(ByVal sIDElemento As String, ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sTipo As String, ByVal sEsForma As String, ByVal sLlave As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/adicionarSECOpcionesEmpresa", ReplyAction:="http://tempuri.org/ISRVLorrinix/adicionarSECOpcionesEmpresaResponse")>  _
        Function adicionarSECOpcionesEmpresa(ByVal isIdLorrinix As String, ByVal sIDElemento As String, ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sTipo As String, ByVal sEsForma As String, ByVal sLlave As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/adicionarSECOpcionesEmpresa", ReplyAction:="http://tempuri.org/ISRVLorrinix/adicionarSECOpcionesEmpresaResponse")>  _
        Function adicionarSECOpcionesEmpresaAsync(ByVal isIdLorrinix As String, ByVal sIDElemento As String, ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sTipo As String, ByVal sEsForma As String, ByVal sLlave As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/modificarSECOpciones", ReplyAction:="http://tempuri.org/ISRVLorrinix/modificarSECOpcionesResponse")>  _
        Function modificarSECOpciones(ByVal sIDElemento As String, ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sEsForma As String, ByVal sLlave As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/modificarSECOpciones", ReplyAction:="http://tempuri.org/ISRVLorrinix/modificarSECOpcionesResponse")>  _
        Function modificarSECOpcionesAsync(ByVal sIDElemento As String, ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sEsForma As String, ByVal sLlave As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/modificarSECOpcionesEmpresa", ReplyAction:="http://tempuri.org/ISRVLorrinix/modificarSECOpcionesEmpresaResponse")>  _
        Function modificarSECOpcionesEmpresa(ByVal isIdLorrinix As String, ByVal sIDElemento As String, ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sEsForma As String, ByVal sLlave As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/modificarSECOpcionesEmpresa", ReplyAction:="http://tempuri.org/ISRVLorrinix/modificarSECOpcionesEmpresaResponse")>  _
        Function modificarSECOpcionesEmpresaAsync(ByVal isIdLorrinix As String, ByVal sIDElemento As String, ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, ByVal sCat5 As String, ByVal sEsForma As String, ByVal sLlave As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/migrarCambiarIdLorrinix", ReplyAction:="http://tempuri.org/ISRVLorrinix/migrarCambiarIdLorrinixResponse")>  _
        Function migrarCambiarIdLorrinix(ByVal isIdLorrinix As String, ByVal isIdLorrinixOrigen As String, ByVal isLorrinixDestino As String, ByVal isBDDestino As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/migrarCambiarIdLorrinix", ReplyAction:="http://tempuri.org/ISRVLorrinix/migrarCambiarIdLorrinixResponse")>  _
        Function migrarCambiarIdLorrinixAsync(ByVal isIdLorrinix As String, ByVal isIdLorrinixOrigen As String, ByVal isLorrinixDestino As String, ByVal isBDDestino As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/migrarCrearLorrinixBDOrigen", ReplyAction:="http://tempuri.org/ISRVLorrinix/migrarCrearLorrinixBDOrigenResponse")>  _
        Function migrarCrearLorrinixBDOrigen(ByVal isIdLorrinix As String, ByVal isIdLorrinixOrigen As String, ByVal isLorrinixDestino As String, ByVal isParametros As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/migrarCrearLorrinixBDOrigen", ReplyAction:="http://tempuri.org/ISRVLorrinix/migrarCrearLorrinixBDOrigenResponse")>  _
        Function migrarCrearLorrinixBDOrigenAsync(ByVal isIdLorrinix As String, ByVal isIdLorrinixOrigen As String, ByVal isLorrinixDestino As String, ByVal isParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/migrarDatos", ReplyAction:="http://tempuri.org/ISRVLorrinix/migrarDatosResponse")>  _
        Function migrarDatos(ByVal isIdLorrinix As String, ByVal isIdLorrinixOrigen As String, ByVal isBDOrigen As String, ByVal isBDDestino As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/migrarDatos", ReplyAction:="http://tempuri.org/ISRVLorrinix/migrarDatosResponse")>  _
        Function migrarDatosAsync(ByVal isIdLorrinix As String, ByVal isIdLorrinixOrigen As String, ByVal isBDOrigen As String, ByVal isBDDestino As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_getCapturasDinamicasEmp", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_getCapturasDinamicasEmpResponse")>  _
        Function empresa_getCapturasDinamicasEmp(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_getCapturasDinamicasEmp", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_getCapturasDinamicasEmpResponse")>  _
        Function empresa_getCapturasDinamicasEmpAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/GetData", ReplyAction:="http://tempuri.org/ISRVLorrinix/GetDataResponse")>  _
        Function GetData(ByVal value As Integer) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/GetData", ReplyAction:="http://tempuri.org/ISRVLorrinix/GetDataResponse")>  _
        Function GetDataAsync(ByVal value As Integer) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/proyPagosDetalle_add", ReplyAction:="http://tempuri.org/ISRVLorrinix/proyPagosDetalle_addResponse")>  _
        Function proyPagosDetalle_add(ByVal isIdkatios As String, ByVal proyPagos As Fachada.SRVLorrinix7.ProyPagosDetalle) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/proyPagosDetalle_add", ReplyAction:="http://tempuri.org/ISRVLorrinix/proyPagosDetalle_addResponse")>  _
        Function proyPagosDetalle_addAsync(ByVal isIdkatios As String, ByVal proyPagos As Fachada.SRVLorrinix7.ProyPagosDetalle) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/proyPagos_add", ReplyAction:="http://tempuri.org/ISRVLorrinix/proyPagos_addResponse")>  _
        Function proyPagos_add(ByVal isIdkatios As String, ByVal proyPagos As Fachada.SRVLorrinix7.ProyPagos) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/proyPagos_add", ReplyAction:="http://tempuri.org/ISRVLorrinix/proyPagos_addResponse")>  _
        Function proyPagos_addAsync(ByVal isIdkatios As String, ByVal proyPagos As Fachada.SRVLorrinix7.ProyPagos) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/crearProYPagosF", ReplyAction:="http://tempuri.org/ISRVLorrinix/crearProYPagosFResponse")>  _
        Function crearProYPagosF(ByVal isIdLorrinix As String, ByVal iProYPagoF As Fachada.SRVLorrinix7.ProyPagosF) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/crearProYPagosF", ReplyAction:="http://tempuri.org/ISRVLorrinix/crearProYPagosFResponse")>  _
        Function crearProYPagosFAsync(ByVal isIdLorrinix As String, ByVal iProYPagoF As Fachada.SRVLorrinix7.ProyPagosF) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/actualizarProYPagosF", ReplyAction:="http://tempuri.org/ISRVLorrinix/actualizarProYPagosFResponse")>  _
        Function actualizarProYPagosF(ByVal isIdLorrinix As String, ByVal isCtivo As String, ByVal isCodCtivo As String, ByVal dValorTotalExcluidas As Double, ByVal sTipo As String, ByVal isIdPrestamo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/actualizarProYPagosF", ReplyAction:="http://tempuri.org/ISRVLorrinix/actualizarProYPagosFResponse")>  _
        Function actualizarProYPagosFAsync(ByVal isIdLorrinix As String, ByVal isCtivo As String, ByVal isCodCtivo As String, ByVal dValorTotalExcluidas As Double, ByVal sTipo As String, ByVal isIdPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerProYPagosF", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerProYPagosFResponse")>  _
        Function obtenerProYPagosF(ByVal isIdLorrinix As String, ByVal isCtivoPrestamo As String, ByVal isNDocFondeador As String, ByVal isTDocFondeador As String, ByVal fFechaPago As Date) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerProYPagosF", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerProYPagosFResponse")>  _
        Function obtenerProYPagosFAsync(ByVal isIdLorrinix As String, ByVal isCtivoPrestamo As String, ByVal isNDocFondeador As String, ByVal isTDocFondeador As String, ByVal fFechaPago As Date) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerProYPagosFNoIncluidas", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerProYPagosFNoIncluidasResponse")>  _
        Function obtenerProYPagosFNoIncluidas(ByVal isIdLorrinix As String, ByVal isCtivo As String, ByVal isCodCtivo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/obtenerProYPagosFNoIncluidas", ReplyAction:="http://tempuri.org/ISRVLorrinix/obtenerProYPagosFNoIncluidasResponse")>  _
        Function obtenerProYPagosFNoIncluidasAsync(ByVal isIdLorrinix As String, ByVal isCtivo As String, ByVal isCodCtivo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/registrar_CambioProYPagosDetalle", ReplyAction:="http://tempuri.org/ISRVLorrinix/registrar_CambioProYPagosDetalleResponse")>  _
        Function registrar_CambioProYPagosDetalle(ByVal isIdLorrinix As String, ByVal oPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal iProyVentasDetalle As Fachada.SRVLorrinix7.ProyPagosDetalle, ByVal sNDocUsuarioActivo As String, ByVal sTDocUsuarioActivo As String) As Fachada.SRVLorrinix7.ProyPagosDetalle
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/registrar_CambioProYPagosDetalle", ReplyAction:="http://tempuri.org/ISRVLorrinix/registrar_CambioProYPagosDetalleResponse")>  _
        Function registrar_CambioProYPagosDetalleAsync(ByVal isIdLorrinix As String, ByVal oPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal iProyVentasDetalle As Fachada.SRVLorrinix7.ProyPagosDetalle, ByVal sNDocUsuarioActivo As String, ByVal sTDocUsuarioActivo As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyPagosDetalle)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYPagosC", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYPagosCResponse")>  _
        Function get_ProYPagosC(ByVal isIdkatios As String, ByVal isCtivo As String) As Fachada.SRVLorrinix7.ProyPagos
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ProYPagosC", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ProYPagosCResponse")>  _
        Function get_ProYPagosCAsync(ByVal isIdkatios As String, ByVal isCtivo As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyPagos)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/registrar_CambioProYPagos", ReplyAction:="http://tempuri.org/ISRVLorrinix/registrar_CambioProYPagosResponse")>  _
        Function registrar_CambioProYPagos(ByVal isIdLorrinix As String, ByVal oPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal iProyPagos As Fachada.SRVLorrinix7.ProyPagos) As Fachada.SRVLorrinix7.ProyPagos
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/registrar_CambioProYPagos", ReplyAction:="http://tempuri.org/ISRVLorrinix/registrar_CambioProYPagosResponse")>  _
        Function registrar_CambioProYPagosAsync(ByVal isIdLorrinix As String, ByVal oPrestamo As Fachada.SRVLorrinix7.Prestamos, ByVal iProyPagos As Fachada.SRVLorrinix7.ProyPagos) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.ProyPagos)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/GetDataUsingDataContract", ReplyAction:="http://tempuri.org/ISRVLorrinix/GetDataUsingDataContractResponse")>  _
        Function GetDataUsingDataContract(ByVal composite As Fachada.SRVLorrinix7.CompositeType) As Fachada.SRVLorrinix7.CompositeType
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/GetDataUsingDataContract", ReplyAction:="http://tempuri.org/ISRVLorrinix/GetDataUsingDataContractResponse")>  _
        Function GetDataUsingDataContractAsync(ByVal composite As Fachada.SRVLorrinix7.CompositeType) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.CompositeType)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/Autenticacion", ReplyAction:="http://tempuri.org/ISRVLorrinix/AutenticacionResponse")>  _
        Function Autenticacion(ByVal txtclave As String, ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/Autenticacion", ReplyAction:="http://tempuri.org/ISRVLorrinix/AutenticacionResponse")>  _
        Function AutenticacionAsync(ByVal txtclave As String, ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/procPagosProYPagos", ReplyAction:="http://tempuri.org/ISRVLorrinix/procPagosProYPagosResponse")>  _
        Function procPagosProYPagos(ByVal request As Fachada.SRVLorrinix7.procPagosProYPagosRequest) As Fachada.SRVLorrinix7.procPagosProYPagosResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/procPagosProYPagos", ReplyAction:="http://tempuri.org/ISRVLorrinix/procPagosProYPagosResponse")>  _
        Function procPagosProYPagosAsync(ByVal request As Fachada.SRVLorrinix7.procPagosProYPagosRequest) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.procPagosProYPagosResponse)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/validacionProYPagos", ReplyAction:="http://tempuri.org/ISRVLorrinix/validacionProYPagosResponse")>  _
        Function validacionProYPagos(ByVal idLorrinix As String, ByVal idPrestamo As String, ByVal sProcesos As String, ByVal sCtivo As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/validacionProYPagos", ReplyAction:="http://tempuri.org/ISRVLorrinix/validacionProYPagosResponse")>  _
        Function validacionProYPagosAsync(ByVal idLorrinix As String, ByVal idPrestamo As String, ByVal sProcesos As String, ByVal sCtivo As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/PortalBuscarPersona", ReplyAction:="http://tempuri.org/ISRVLorrinix/PortalBuscarPersonaResponse")>  _
        Function PortalBuscarPersona(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/PortalBuscarPersona", ReplyAction:="http://tempuri.org/ISRVLorrinix/PortalBuscarPersonaResponse")>  _
        Function PortalBuscarPersonaAsync(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/PortalBuscarUsuario", ReplyAction:="http://tempuri.org/ISRVLorrinix/PortalBuscarUsuarioResponse")>  _
        Function PortalBuscarUsuario(ByVal isIdLorrinix As String, ByVal isIdUsuario As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/PortalBuscarUsuario", ReplyAction:="http://tempuri.org/ISRVLorrinix/PortalBuscarUsuarioResponse")>  _
        Function PortalBuscarUsuarioAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/traerUsuariosNomApeCC", ReplyAction:="http://tempuri.org/ISRVLorrinix/traerUsuariosNomApeCCResponse")>  _
        Function traerUsuariosNomApeCC(ByVal valorBusqueda As String, ByVal idLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/traerUsuariosNomApeCC", ReplyAction:="http://tempuri.org/ISRVLorrinix/traerUsuariosNomApeCCResponse")>  _
        Function traerUsuariosNomApeCCAsync(ByVal valorBusqueda As String, ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/EvaluarRTA", ReplyAction:="http://tempuri.org/ISRVLorrinix/EvaluarRTAResponse")>  _
        Function EvaluarRTA(ByVal request As Fachada.SRVLorrinix7.EvaluarRTARequest) As Fachada.SRVLorrinix7.EvaluarRTAResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/EvaluarRTA", ReplyAction:="http://tempuri.org/ISRVLorrinix/EvaluarRTAResponse")>  _
        Function EvaluarRTAAsync(ByVal request As Fachada.SRVLorrinix7.EvaluarRTARequest) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.EvaluarRTAResponse)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/crearNegocio", ReplyAction:="http://tempuri.org/ISRVLorrinix/crearNegocioResponse")>  _
        Sub crearNegocio(ByVal isIdLorrinix As String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/crearNegocio", ReplyAction:="http://tempuri.org/ISRVLorrinix/crearNegocioResponse")>  _
        Function crearNegocioAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/trx_Lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/trx_ListaResponse")>  _
        Function trx_Lista(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/trx_Lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/trx_ListaResponse")>  _
        Function trx_ListaAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/trx_CtivosxFondo", ReplyAction:="http://tempuri.org/ISRVLorrinix/trx_CtivosxFondoResponse")>  _
        Function trx_CtivosxFondo(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/trx_CtivosxFondo", ReplyAction:="http://tempuri.org/ISRVLorrinix/trx_CtivosxFondoResponse")>  _
        Function trx_CtivosxFondoAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/predefinida_Lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/predefinida_ListaResponse")>  _
        Function predefinida_Lista(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/predefinida_Lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/predefinida_ListaResponse")>  _
        Function predefinida_ListaAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/tercero_lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/tercero_listaResponse")>  _
        Function tercero_lista(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/tercero_lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/tercero_listaResponse")>  _
        Function tercero_listaAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/actualizarValoresCapturasDinamicasLocal", ReplyAction:="http://tempuri.org/ISRVLorrinix/actualizarValoresCapturasDinamicasLocalResponse")>  _
        Function actualizarValoresCapturasDinamicasLocal(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/actualizarValoresCapturasDinamicasLocal", ReplyAction:="http://tempuri.org/ISRVLorrinix/actualizarValoresCapturasDinamicasLocalResponse")>  _
        Function actualizarValoresCapturasDinamicasLocalAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cargarVXFPrestamo", ReplyAction:="http://tempuri.org/ISRVLorrinix/cargarVXFPrestamoResponse")>  _
        Function cargarVXFPrestamo(ByVal isIdLorrinix As String, ByVal isIdPrestamo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cargarVXFPrestamo", ReplyAction:="http://tempuri.org/ISRVLorrinix/cargarVXFPrestamoResponse")>  _
        Function cargarVXFPrestamoAsync(ByVal isIdLorrinix As String, ByVal isIdPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cargarGraficasNiv1", ReplyAction:="http://tempuri.org/ISRVLorrinix/cargarGraficasNiv1Response")>  _
        Function cargarGraficasNiv1(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cargarGraficasNiv1", ReplyAction:="http://tempuri.org/ISRVLorrinix/cargarGraficasNiv1Response")>  _
        Function cargarGraficasNiv1Async(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cargarGraficasNiv2", ReplyAction:="http://tempuri.org/ISRVLorrinix/cargarGraficasNiv2Response")>  _
        Function cargarGraficasNiv2(ByVal isIdLorrinix As String, ByVal isIdRegional As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cargarGraficasNiv2", ReplyAction:="http://tempuri.org/ISRVLorrinix/cargarGraficasNiv2Response")>  _
        Function cargarGraficasNiv2Async(ByVal isIdLorrinix As String, ByVal isIdRegional As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cargarGraficasNiv3", ReplyAction:="http://tempuri.org/ISRVLorrinix/cargarGraficasNiv3Response")>  _
        Function cargarGraficasNiv3(ByVal isIdLorrinix As String, ByVal isIdOficina As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cargarGraficasNiv3", ReplyAction:="http://tempuri.org/ISRVLorrinix/cargarGraficasNiv3Response")>  _
        Function cargarGraficasNiv3Async(ByVal isIdLorrinix As String, ByVal isIdOficina As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cargarPlanNovedades", ReplyAction:="http://tempuri.org/ISRVLorrinix/cargarPlanNovedadesResponse")>  _
        Function cargarPlanNovedades(ByVal isIdLorrinix As String, ByVal isIdPrestamo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cargarPlanNovedades", ReplyAction:="http://tempuri.org/ISRVLorrinix/cargarPlanNovedadesResponse")>  _
        Function cargarPlanNovedadesAsync(ByVal isIdLorrinix As String, ByVal isIdPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/traerMenuDinamicoSECOpciones", ReplyAction:="http://tempuri.org/ISRVLorrinix/traerMenuDinamicoSECOpcionesResponse")>  _
        Function traerMenuDinamicoSECOpciones(ByVal isIdLorrinix As String, ByVal isAplicacion As String, ByVal isPerfil As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/traerMenuDinamicoSECOpciones", ReplyAction:="http://tempuri.org/ISRVLorrinix/traerMenuDinamicoSECOpcionesResponse")>  _
        Function traerMenuDinamicoSECOpcionesAsync(ByVal isIdLorrinix As String, ByVal isAplicacion As String, ByVal isPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/traerMenuDinamicoSECOpcionesGeneral", ReplyAction:="http://tempuri.org/ISRVLorrinix/traerMenuDinamicoSECOpcionesGeneralResponse")>  _
        Function traerMenuDinamicoSECOpcionesGeneral(ByVal isIdLorrinix As String, ByVal isAplicacion As String, ByVal isPerfil As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/traerMenuDinamicoSECOpcionesGeneral", ReplyAction:="http://tempuri.org/ISRVLorrinix/traerMenuDinamicoSECOpcionesGeneralResponse")>  _
        Function traerMenuDinamicoSECOpcionesGeneralAsync(ByVal isIdLorrinix As String, ByVal isAplicacion As String, ByVal isPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cargarPlantillaImportar", ReplyAction:="http://tempuri.org/ISRVLorrinix/cargarPlantillaImportarResponse")>  _
        Function cargarPlantillaImportar(ByVal isIdLorrinix As String, ByVal sIdProceso As String, ByVal sTipo As String, ByVal sValor As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cargarPlantillaImportar", ReplyAction:="http://tempuri.org/ISRVLorrinix/cargarPlantillaImportarResponse")>  _
        Function cargarPlantillaImportarAsync(ByVal isIdLorrinix As String, ByVal sIdProceso As String, ByVal sTipo As String, ByVal sValor As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cargarPlantillaExportar", ReplyAction:="http://tempuri.org/ISRVLorrinix/cargarPlantillaExportarResponse")>  _
        Function cargarPlantillaExportar(ByVal isIdLorrinix As String, ByVal sIdProceso As String, ByVal sTipo As String, ByVal sValor As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cargarPlantillaExportar", ReplyAction:="http://tempuri.org/ISRVLorrinix/cargarPlantillaExportarResponse")>  _
        Function cargarPlantillaExportarAsync(ByVal isIdLorrinix As String, ByVal sIdProceso As String, ByVal sTipo As String, ByVal sValor As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/insertTotales", ReplyAction:="http://tempuri.org/ISRVLorrinix/insertTotalesResponse")>  _
        Function insertTotales(ByVal idLorrinix As String, ByVal oTotales As Fachada.SRVLorrinix7.Totales) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/insertTotales", ReplyAction:="http://tempuri.org/ISRVLorrinix/insertTotalesResponse")>  _
        Function insertTotalesAsync(ByVal idLorrinix As String, ByVal oTotales As Fachada.SRVLorrinix7.Totales) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/usuario_CrearPrestamo", ReplyAction:="http://tempuri.org/ISRVLorrinix/usuario_CrearPrestamoResponse")>  _
        Function usuario_CrearPrestamo(ByVal isIdLorrinix As String, ByVal isUsuarioActual As String, ByVal isPrestarDinero As Boolean, ByVal isCliente As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isDescripcion As String, ByVal ifFechaEfectiva As Date, ByVal idCapital As Double, ByVal idInteres As Decimal, ByVal idInteresMora As Decimal, ByVal iiPlazo As Integer, ByVal isTipoPrestamo As String, ByVal isClaIntereses As Long, ByVal idFechaSaldo As Date, ByVal isCuotasPagadas As Integer, ByVal isCapitalActual As Decimal, ByVal ixSolidarios As String, ByVal ixCExtras As String, ByVal isProducto As String, ByVal isLinea As String, ByVal idCtivo As Decimal, ByVal idSEGFactor As Decimal, ByVal isSEGTApl As String, ByVal iiAprox As Integer, ByVal isEmpresa As String, ByVal idValorAdmin As Decimal, ByVal iiFAdminIncluido As Integer, ByVal idHVPTotal As Decimal, ByVal idHVPParcial As Decimal, ByVal idHVAdmin As Decimal, ByVal idHVPLazo As Decimal, ByVal saldoSfd As String, ByVal isAsociado1 As String, ByVal isAsociado2 As String, ByVal isAsociado3 As String, ByVal isSolicitud As String, ByVal isPGCodigo As String, ByVal isOFCodigo As String, ByVal isComercial As String, ByVal isKAsociada As String, ByVal isAdicionales As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/usuario_CrearPrestamo", ReplyAction:="http://tempuri.org/ISRVLorrinix/usuario_CrearPrestamoResponse")>  _
        Function usuario_CrearPrestamoAsync(ByVal isIdLorrinix As String, ByVal isUsuarioActual As String, ByVal isPrestarDinero As Boolean, ByVal isCliente As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isDescripcion As String, ByVal ifFechaEfectiva As Date, ByVal idCapital As Double, ByVal idInteres As Decimal, ByVal idInteresMora As Decimal, ByVal iiPlazo As Integer, ByVal isTipoPrestamo As String, ByVal isClaIntereses As Long, ByVal idFechaSaldo As Date, ByVal isCuotasPagadas As Integer, ByVal isCapitalActual As Decimal, ByVal ixSolidarios As String, ByVal ixCExtras As String, ByVal isProducto As String, ByVal isLinea As String, ByVal idCtivo As Decimal, ByVal idSEGFactor As Decimal, ByVal isSEGTApl As String, ByVal iiAprox As Integer, ByVal isEmpresa As String, ByVal idValorAdmin As Decimal, ByVal iiFAdminIncluido As Integer, ByVal idHVPTotal As Decimal, ByVal idHVPParcial As Decimal, ByVal idHVAdmin As Decimal, ByVal idHVPLazo As Decimal, ByVal saldoSfd As String, ByVal isAsociado1 As String, ByVal isAsociado2 As String, ByVal isAsociado3 As String, ByVal isSolicitud As String, ByVal isPGCodigo As String, ByVal isOFCodigo As String, ByVal isComercial As String, ByVal isKAsociada As String, ByVal isAdicionales As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/usuario_ModPrestamo", ReplyAction:="http://tempuri.org/ISRVLorrinix/usuario_ModPrestamoResponse")>  _
        Function usuario_ModPrestamo(ByVal isIdkatios As String, ByVal isUsuarioActual As String, ByVal isPrestarDinero As Boolean, ByVal isUsuario As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isDescripcion As String, ByVal ifFechaEfectiva As Date, ByVal idCapital As Double, ByVal idInteres As Decimal, ByVal idInteresMora As Decimal, ByVal iiPlazo As Integer, ByVal isTipoPrestamo As String, ByVal isClaIntereses As Long, ByVal idFechaSaldo As Date, ByVal isCuotasPagadas As Integer, ByVal isCapitalActual As Decimal, ByVal ixSolidarios As String, ByVal ixCExtras As String, ByVal isProducto As String, ByVal isLinea As String, ByVal idCtivo As Decimal, ByVal idSEGFactor As Decimal, ByVal isSEGTApl As String, ByVal isEmpresa As String, ByVal idIdPrestamo As Long, ByVal idValorAdmin As Decimal, ByVal iiFAdminIncluido As Integer, ByVal idHVPTotal As Decimal, ByVal idHVPParcial As Decimal, ByVal idHVAdmin As Decimal, ByVal idHVPLazo As Decimal, ByVal isAsociado1 As String, ByVal isAsociado2 As String, ByVal isAsociado3 As String, ByVal isSolicitud As String, ByVal isPGCodigo As String, ByVal isOFCodigo As String, ByVal isComercial As String, ByVal isKAsociada As String, ByVal isAdicionales As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/usuario_ModPrestamo", ReplyAction:="http://tempuri.org/ISRVLorrinix/usuario_ModPrestamoResponse")>  _
        Function usuario_ModPrestamoAsync(ByVal isIdkatios As String, ByVal isUsuarioActual As String, ByVal isPrestarDinero As Boolean, ByVal isUsuario As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isDescripcion As String, ByVal ifFechaEfectiva As Date, ByVal idCapital As Double, ByVal idInteres As Decimal, ByVal idInteresMora As Decimal, ByVal iiPlazo As Integer, ByVal isTipoPrestamo As String, ByVal isClaIntereses As Long, ByVal idFechaSaldo As Date, ByVal isCuotasPagadas As Integer, ByVal isCapitalActual As Decimal, ByVal ixSolidarios As String, ByVal ixCExtras As String, ByVal isProducto As String, ByVal isLinea As String, ByVal idCtivo As Decimal, ByVal idSEGFactor As Decimal, ByVal isSEGTApl As String, ByVal isEmpresa As String, ByVal idIdPrestamo As Long, ByVal idValorAdmin As Decimal, ByVal iiFAdminIncluido As Integer, ByVal idHVPTotal As Decimal, ByVal idHVPParcial As Decimal, ByVal idHVAdmin As Decimal, ByVal idHVPLazo As Decimal, ByVal isAsociado1 As String, ByVal isAsociado2 As String, ByVal isAsociado3 As String, ByVal isSolicitud As String, ByVal isPGCodigo As String, ByVal isOFCodigo As String, ByVal isComercial As String, ByVal isKAsociada As String, ByVal isAdicionales As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/prestamo_getAmortizacion", ReplyAction:="http://tempuri.org/ISRVLorrinix/prestamo_getAmortizacionResponse")>  _
        Function prestamo_getAmortizacion(ByVal isIdLorrinix As String, ByVal isIdPrestamo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/prestamo_getAmortizacion", ReplyAction:="http://tempuri.org/ISRVLorrinix/prestamo_getAmortizacionResponse")>  _
        Function prestamo_getAmortizacionAsync(ByVal isIdLorrinix As String, ByVal isIdPrestamo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/prestamo_listado", ReplyAction:="http://tempuri.org/ISRVLorrinix/prestamo_listadoResponse")>  _
        Function prestamo_listado(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isAplicacion As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/prestamo_listado", ReplyAction:="http://tempuri.org/ISRVLorrinix/prestamo_listadoResponse")>  _
        Function prestamo_listadoAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isAplicacion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/prestamo_listado_Clasificado", ReplyAction:="http://tempuri.org/ISRVLorrinix/prestamo_listado_ClasificadoResponse")>  _
        Function prestamo_listado_Clasificado(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/prestamo_listado_Clasificado", ReplyAction:="http://tempuri.org/ISRVLorrinix/prestamo_listado_ClasificadoResponse")>  _
        Function prestamo_listado_ClasificadoAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/Movimiento_Actualizar", ReplyAction:="http://tempuri.org/ISRVLorrinix/Movimiento_ActualizarResponse")>  _
        Function Movimiento_Actualizar(ByVal isIdLorrinix As String, ByVal ilIdDiario As Long, ByVal Fecha As Date, ByVal Memo As String, ByVal Nombre As String, ByVal Dato1 As String, ByVal Dato2 As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/Movimiento_Actualizar", ReplyAction:="http://tempuri.org/ISRVLorrinix/Movimiento_ActualizarResponse")>  _
        Function Movimiento_ActualizarAsync(ByVal isIdLorrinix As String, ByVal ilIdDiario As Long, ByVal Fecha As Date, ByVal Memo As String, ByVal Nombre As String, ByVal Dato1 As String, ByVal Dato2 As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/Movimiento_Reversar", ReplyAction:="http://tempuri.org/ISRVLorrinix/Movimiento_ReversarResponse")>  _
        Function Movimiento_Reversar(ByVal isIdLorrinix As String, ByVal ilIdDiario As Long) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/Movimiento_Reversar", ReplyAction:="http://tempuri.org/ISRVLorrinix/Movimiento_ReversarResponse")>  _
        Function Movimiento_ReversarAsync(ByVal isIdLorrinix As String, ByVal ilIdDiario As Long) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/archivosUsuario", ReplyAction:="http://tempuri.org/ISRVLorrinix/archivosUsuarioResponse")>  _
        Sub archivosUsuario(ByVal archivo As System.IO.MemoryStream, ByVal IdLorrinix As String, ByVal Extension As String, ByVal update As Boolean, ByVal nombreArchivo As String, ByVal idUsuario As String, ByVal ultimaFechaMod As Date)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/archivosUsuario", ReplyAction:="http://tempuri.org/ISRVLorrinix/archivosUsuarioResponse")>  _
        Function archivosUsuarioAsync(ByVal archivo As System.IO.MemoryStream, ByVal IdLorrinix As String, ByVal Extension As String, ByVal update As Boolean, ByVal nombreArchivo As String, ByVal idUsuario As String, ByVal ultimaFechaMod As Date) As System.Threading.Tasks.Task
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/archivosUsuarioLocal", ReplyAction:="http://tempuri.org/ISRVLorrinix/archivosUsuarioLocalResponse")>  _
        Sub archivosUsuarioLocal(ByVal ruta As String, ByVal IdLorrinix As String, ByVal Extension As String, ByVal update As Boolean)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/archivosUsuarioLocal", ReplyAction:="http://tempuri.org/ISRVLorrinix/archivosUsuarioLocalResponse")>  _
        Function archivosUsuarioLocalAsync(ByVal ruta As String, ByVal IdLorrinix As String, ByVal Extension As String, ByVal update As Boolean) As System.Threading.Tasks.Task
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/datosArchivos", ReplyAction:="http://tempuri.org/ISRVLorrinix/datosArchivosResponse")>  _
        Sub datosArchivos(ByVal IdLorrinix As String, ByVal Extension As String, ByVal update As Boolean, ByVal nombreArchivo As String, ByVal idUsuario As String, ByVal ultimaFechaMod As Date)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/datosArchivos", ReplyAction:="http://tempuri.org/ISRVLorrinix/datosArchivosResponse")>  _
        Function datosArchivosAsync(ByVal IdLorrinix As String, ByVal Extension As String, ByVal update As Boolean, ByVal nombreArchivo As String, ByVal idUsuario As String, ByVal ultimaFechaMod As Date) As System.Threading.Tasks.Task
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getXMLArchivosUsuario", ReplyAction:="http://tempuri.org/ISRVLorrinix/getXMLArchivosUsuarioResponse")>  _
        Function getXMLArchivosUsuario(ByVal Usuario As String, ByVal idLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getXMLArchivosUsuario", ReplyAction:="http://tempuri.org/ISRVLorrinix/getXMLArchivosUsuarioResponse")>  _
        Function getXMLArchivosUsuarioAsync(ByVal Usuario As String, ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getXMLArchivos", ReplyAction:="http://tempuri.org/ISRVLorrinix/getXMLArchivosResponse")>  _
        Function getXMLArchivos(ByVal IdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getXMLArchivos", ReplyAction:="http://tempuri.org/ISRVLorrinix/getXMLArchivosResponse")>  _
        Function getXMLArchivosAsync(ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/agregarLog", ReplyAction:="http://tempuri.org/ISRVLorrinix/agregarLogResponse")>  _
        Sub agregarLog(ByVal Observacion As String, ByVal Tipo As String, ByVal DescripcionErr As String, ByVal IdLorrinix As String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/agregarLog", ReplyAction:="http://tempuri.org/ISRVLorrinix/agregarLogResponse")>  _
        Function agregarLogAsync(ByVal Observacion As String, ByVal Tipo As String, ByVal DescripcionErr As String, ByVal IdLorrinix As String) As System.Threading.Tasks.Task
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/moverArchivos", ReplyAction:="http://tempuri.org/ISRVLorrinix/moverArchivosResponse")>  _
        Sub moverArchivos(ByVal foldError As String, ByVal usuario As String, ByVal ruta As String, ByVal Extension As String, ByVal nombreArchivo As String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/moverArchivos", ReplyAction:="http://tempuri.org/ISRVLorrinix/moverArchivosResponse")>  _
        Function moverArchivosAsync(ByVal foldError As String, ByVal usuario As String, ByVal ruta As String, ByVal Extension As String, ByVal nombreArchivo As String) As System.Threading.Tasks.Task
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/insertUpdateArchivo", ReplyAction:="http://tempuri.org/ISRVLorrinix/insertUpdateArchivoResponse")>  _
        Function insertUpdateArchivo(ByVal NDoc As String, ByVal IdLorrinix As String, ByVal Tipo As String, ByVal Memo As String, ByVal Fecha As String, ByVal Path As String, ByVal NInterno As String, ByVal Extension As String, ByVal TDoc As String, ByVal FechaMod As String, ByVal Nombre As String, ByVal Tag As String, ByVal TipoProd As String, ByVal IdProducto As String, ByVal Origen As String, ByVal tipoEjecucion As String, ByVal isKAsociada As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/insertUpdateArchivo", ReplyAction:="http://tempuri.org/ISRVLorrinix/insertUpdateArchivoResponse")>  _
        Function insertUpdateArchivoAsync(ByVal NDoc As String, ByVal IdLorrinix As String, ByVal Tipo As String, ByVal Memo As String, ByVal Fecha As String, ByVal Path As String, ByVal NInterno As String, ByVal Extension As String, ByVal TDoc As String, ByVal FechaMod As String, ByVal Nombre As String, ByVal Tag As String, ByVal TipoProd As String, ByVal IdProducto As String, ByVal Origen As String, ByVal tipoEjecucion As String, ByVal isKAsociada As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/actualizarArchivo", ReplyAction:="http://tempuri.org/ISRVLorrinix/actualizarArchivoResponse")>  _
        Function actualizarArchivo(ByVal NDoc As String, ByVal IdLorrinix As String, ByVal Tipo As String, ByVal Memo As String, ByVal Fecha As String, ByVal Path As String, ByVal NInterno As String, ByVal Extension As String, ByVal TDoc As String, ByVal FechaMod As String, ByVal Nombre As String, ByVal Tag As String, ByVal TipoProd As String, ByVal IdProducto As String, ByVal Origen As String, ByVal tipoEjecucion As String, ByVal isKAsociada As String, ByVal isCodArchivo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/actualizarArchivo", ReplyAction:="http://tempuri.org/ISRVLorrinix/actualizarArchivoResponse")>  _
        Function actualizarArchivoAsync(ByVal NDoc As String, ByVal IdLorrinix As String, ByVal Tipo As String, ByVal Memo As String, ByVal Fecha As String, ByVal Path As String, ByVal NInterno As String, ByVal Extension As String, ByVal TDoc As String, ByVal FechaMod As String, ByVal Nombre As String, ByVal Tag As String, ByVal TipoProd As String, ByVal IdProducto As String, ByVal Origen As String, ByVal tipoEjecucion As String, ByVal isKAsociada As String, ByVal isCodArchivo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/insertUpdateArchivoLocal", ReplyAction:="http://tempuri.org/ISRVLorrinix/insertUpdateArchivoLocalResponse")>  _
        Function insertUpdateArchivoLocal(ByVal isNDoc As String, ByVal isIdLorrinix As String, ByVal isTipo As String, ByVal isMemo As String, ByVal isFecha As String, ByVal isPath As String, ByVal isPathLocal As String, ByVal carpetaRaiz As String, ByVal isNInterno As String, ByVal isExtension As String, ByVal isTDoc As String, ByVal isFechaMod As String, ByVal isNombre As String, ByVal isTag As String, ByVal isTipoProd As String, ByVal isIdProducto As String, ByVal isOrigen As String, ByVal isTipoEjecucion As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/insertUpdateArchivoLocal", ReplyAction:="http://tempuri.org/ISRVLorrinix/insertUpdateArchivoLocalResponse")>  _
        Function insertUpdateArchivoLocalAsync(ByVal isNDoc As String, ByVal isIdLorrinix As String, ByVal isTipo As String, ByVal isMemo As String, ByVal isFecha As String, ByVal isPath As String, ByVal isPathLocal As String, ByVal carpetaRaiz As String, ByVal isNInterno As String, ByVal isExtension As String, ByVal isTDoc As String, ByVal isFechaMod As String, ByVal isNombre As String, ByVal isTag As String, ByVal isTipoProd As String, ByVal isIdProducto As String, ByVal isOrigen As String, ByVal isTipoEjecucion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getArchivosPersona", ReplyAction:="http://tempuri.org/ISRVLorrinix/getArchivosPersonaResponse")>  _
        Function getArchivosPersona(ByVal nDoc As String, ByVal idLorrinix As String, ByVal isTipoEntidad As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getArchivosPersona", ReplyAction:="http://tempuri.org/ISRVLorrinix/getArchivosPersonaResponse")>  _
        Function getArchivosPersonaAsync(ByVal nDoc As String, ByVal idLorrinix As String, ByVal isTipoEntidad As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getArchivosProducto", ReplyAction:="http://tempuri.org/ISRVLorrinix/getArchivosProductoResponse")>  _
        Function getArchivosProducto(ByVal IdProducto As String, ByVal idLorrinix As String, ByVal isTipoEntidad As String, ByVal isKasociada As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getArchivosProducto", ReplyAction:="http://tempuri.org/ISRVLorrinix/getArchivosProductoResponse")>  _
        Function getArchivosProductoAsync(ByVal IdProducto As String, ByVal idLorrinix As String, ByVal isTipoEntidad As String, ByVal isKasociada As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getArchivosProyecto", ReplyAction:="http://tempuri.org/ISRVLorrinix/getArchivosProyectoResponse")>  _
        Function getArchivosProyecto(ByVal IdProyecto As String, ByVal idLorrinix As String, ByVal isEntidad As String, ByVal isKasociada As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getArchivosProyecto", ReplyAction:="http://tempuri.org/ISRVLorrinix/getArchivosProyectoResponse")>  _
        Function getArchivosProyectoAsync(ByVal IdProyecto As String, ByVal idLorrinix As String, ByVal isEntidad As String, ByVal isKasociada As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/borrarArchivo", ReplyAction:="http://tempuri.org/ISRVLorrinix/borrarArchivoResponse")>  _
        Function borrarArchivo(ByVal idLorrinix As String, ByVal idCodigoArchivo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/borrarArchivo", ReplyAction:="http://tempuri.org/ISRVLorrinix/borrarArchivoResponse")>  _
        Function borrarArchivoAsync(ByVal idLorrinix As String, ByVal idCodigoArchivo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_SolicitudesPersona", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_SolicitudesPersonaResponse")>  _
        Function empresa_SolicitudesPersona(ByVal idLorrinix As String, ByVal Tipo As Integer, ByVal NDoc As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_SolicitudesPersona", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_SolicitudesPersonaResponse")>  _
        Function empresa_SolicitudesPersonaAsync(ByVal idLorrinix As String, ByVal Tipo As Integer, ByVal NDoc As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddArchivoFTP", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddArchivoFTPResponse")>  _
        Function empresa_AddArchivoFTP(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String, ByVal isNumero As String, ByVal isFecha As Date, ByVal isUbicacion As String, ByVal isNinterno As String, ByVal isExtension As String, ByVal isFechaMod As Date) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddArchivoFTP", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddArchivoFTPResponse")>  _
        Function empresa_AddArchivoFTPAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String, ByVal isNumero As String, ByVal isFecha As Date, ByVal isUbicacion As String, ByVal isNinterno As String, ByVal isExtension As String, ByVal isFechaMod As Date) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_UpdateArchivo", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_UpdateArchivoResponse")>  _
        Function empresa_UpdateArchivo(ByVal isIdLorrinix As String, ByVal isMemo As String, ByVal isExtension As String, ByVal isIdUsuario As String, ByVal isTipo As String, ByVal isFechaMod As Date) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_UpdateArchivo", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_UpdateArchivoResponse")>  _
        Function empresa_UpdateArchivoAsync(ByVal isIdLorrinix As String, ByVal isMemo As String, ByVal isExtension As String, ByVal isIdUsuario As String, ByVal isTipo As String, ByVal isFechaMod As Date) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/putStreamCloud", ReplyAction:="http://tempuri.org/ISRVLorrinix/putStreamCloudResponse")>  _
        Function putStreamCloud(ByVal stream As System.IO.MemoryStream, ByVal path As String, ByVal NombreArchivo As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/putStreamCloud", ReplyAction:="http://tempuri.org/ISRVLorrinix/putStreamCloudResponse")>  _
        Function putStreamCloudAsync(ByVal stream As System.IO.MemoryStream, ByVal path As String, ByVal NombreArchivo As String) As System.Threading.Tasks.Task(Of Boolean)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getStreamCloud", ReplyAction:="http://tempuri.org/ISRVLorrinix/getStreamCloudResponse")>  _
        Function getStreamCloud(ByVal path As String, ByVal NombreArchivo As String) As System.IO.MemoryStream
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getStreamCloud", ReplyAction:="http://tempuri.org/ISRVLorrinix/getStreamCloudResponse")>  _
        Function getStreamCloudAsync(ByVal path As String, ByVal NombreArchivo As String) As System.Threading.Tasks.Task(Of System.IO.MemoryStream)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getFilesSync", ReplyAction:="http://tempuri.org/ISRVLorrinix/getFilesSyncResponse")>  _
        Function getFilesSync(ByVal idkatios As String, ByVal fecha As String, ByVal Origen As String, ByVal tipoEjecucion As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getFilesSync", ReplyAction:="http://tempuri.org/ISRVLorrinix/getFilesSyncResponse")>  _
        Function getFilesSyncAsync(ByVal idkatios As String, ByVal fecha As String, ByVal Origen As String, ByVal tipoEjecucion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getFilesSyncDem", ReplyAction:="http://tempuri.org/ISRVLorrinix/getFilesSyncDemResponse")>  _
        Function getFilesSyncDem(ByVal idkatios As String, ByVal path As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getFilesSyncDem", ReplyAction:="http://tempuri.org/ISRVLorrinix/getFilesSyncDemResponse")>  _
        Function getFilesSyncDemAsync(ByVal idkatios As String, ByVal path As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getRemesaFondeador", ReplyAction:="http://tempuri.org/ISRVLorrinix/getRemesaFondeadorResponse")>  _
        Function getRemesaFondeador(ByVal isIdLorrinix As String, ByVal nDocFond As String, ByVal tDocF As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getRemesaFondeador", ReplyAction:="http://tempuri.org/ISRVLorrinix/getRemesaFondeadorResponse")>  _
        Function getRemesaFondeadorAsync(ByVal isIdLorrinix As String, ByVal nDocFond As String, ByVal tDocF As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/fondeador_UPD", ReplyAction:="http://tempuri.org/ISRVLorrinix/fondeador_UPDResponse")>  _
        Function fondeador_UPD(ByVal tdoc As String, ByVal Ndoc As String, ByVal anualidad As String, ByVal tasa As String, ByVal freserva As String, ByVal habiles As String, ByVal idcuentafr As String, ByVal aplicaiva As String, ByVal iseguro As String, ByVal nombre As String, ByVal cargo As String, ByVal mail As String, ByVal idkatios As String, ByVal FRAval As String, ByVal cuenta As String, ByVal metodologia As String, ByVal fecha As Date, ByVal freserva2 As String, ByVal idCuentaFR2 As String, ByVal fdSaldo As String, ByVal aplicaXMilContable As String, ByVal idtf As String, ByVal FDPlantillas As String, ByVal FDPlantillasN1 As String, ByVal DFechaLimite As String, ByVal sTipoCtivo As String, ByVal sValidaciones As String, ByVal sCondOperaciones As String, ByVal sARecompraParcial As Boolean, ByVal sParametros As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/fondeador_UPD", ReplyAction:="http://tempuri.org/ISRVLorrinix/fondeador_UPDResponse")>  _
        Function fondeador_UPDAsync(ByVal tdoc As String, ByVal Ndoc As String, ByVal anualidad As String, ByVal tasa As String, ByVal freserva As String, ByVal habiles As String, ByVal idcuentafr As String, ByVal aplicaiva As String, ByVal iseguro As String, ByVal nombre As String, ByVal cargo As String, ByVal mail As String, ByVal idkatios As String, ByVal FRAval As String, ByVal cuenta As String, ByVal metodologia As String, ByVal fecha As Date, ByVal freserva2 As String, ByVal idCuentaFR2 As String, ByVal fdSaldo As String, ByVal aplicaXMilContable As String, ByVal idtf As String, ByVal FDPlantillas As String, ByVal FDPlantillasN1 As String, ByVal DFechaLimite As String, ByVal sTipoCtivo As String, ByVal sValidaciones As String, ByVal sCondOperaciones As String, ByVal sARecompraParcial As Boolean, ByVal sParametros As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/fondeador_add", ReplyAction:="http://tempuri.org/ISRVLorrinix/fondeador_addResponse")>  _
        Function fondeador_add(ByVal tdoc As String, ByVal Ndoc As String, ByVal anualidad As String, ByVal tasa As String, ByVal freserva As String, ByVal habiles As String, ByVal idcuentafr As String, ByVal aplicaiva As String, ByVal iseguro As String, ByVal nombre As String, ByVal cargo As String, ByVal mail As String, ByVal idkatios As String, ByVal FRAval As String, ByVal cuenta As String, ByVal metodologia As String, ByVal fecha As Date, ByVal freserva2 As String, ByVal idCuentaFR2 As String, ByVal fdSaldo As String, ByVal aplicaXMilContable As String, ByVal idtf As String, ByVal FDPlantillas As String, ByVal FDPlantillasN1 As String, ByVal DFechaLimite As String, ByVal sTipoCtivo As String, ByVal sValidaciones As String, ByVal sCondOperaciones As String, ByVal sARecompraParcial As Boolean, ByVal sParametros As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/fondeador_add", ReplyAction:="http://tempuri.org/ISRVLorrinix/fondeador_addResponse")>  _
        Function fondeador_addAsync(ByVal tdoc As String, ByVal Ndoc As String, ByVal anualidad As String, ByVal tasa As String, ByVal freserva As String, ByVal habiles As String, ByVal idcuentafr As String, ByVal aplicaiva As String, ByVal iseguro As String, ByVal nombre As String, ByVal cargo As String, ByVal mail As String, ByVal idkatios As String, ByVal FRAval As String, ByVal cuenta As String, ByVal metodologia As String, ByVal fecha As Date, ByVal freserva2 As String, ByVal idCuentaFR2 As String, ByVal fdSaldo As String, ByVal aplicaXMilContable As String, ByVal idtf As String, ByVal FDPlantillas As String, ByVal FDPlantillasN1 As String, ByVal DFechaLimite As String, ByVal sTipoCtivo As String, ByVal sValidaciones As String, ByVal sCondOperaciones As String, ByVal sARecompraParcial As Boolean, ByVal sParametros As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/fondeadores_lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/fondeadores_listaResponse")>  _
        Function fondeadores_lista(ByVal idLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/fondeadores_lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/fondeadores_listaResponse")>  _
        Function fondeadores_listaAsync(ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_Fondeadores", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_FondeadoresResponse")>  _
        Function get_Fondeadores(ByVal isIdLorrinix As String) As Global.Fachada.SRVLorrinix7.Fondeador()
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_Fondeadores", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_FondeadoresResponse")>  _
        Function get_FondeadoresAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of Global.Fachada.SRVLorrinix7.Fondeador())
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_CtivoFondondeador", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_CtivoFondondeadorResponse")>  _
        Function get_CtivoFondondeador(ByVal NombreP As String, ByVal isIdLorrinix As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_CtivoFondondeador", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_CtivoFondondeadorResponse")>  _
        Function get_CtivoFondondeadorAsync(ByVal NombreP As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_CtivoFondo", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_CtivoFondoResponse")>  _
        Function get_CtivoFondo(ByVal NombreP As String, ByVal isIdLorrinix As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_CtivoFondo", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_CtivoFondoResponse")>  _
        Function get_CtivoFondoAsync(ByVal NombreP As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_FondeadoreXDocumento", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_FondeadoreXDocumentoResponse")>  _
        Function get_FondeadoreXDocumento(ByVal isIdLorrinix As String, ByVal isDocumento As String) As Global.Fachada.SRVLorrinix7.Fondeador
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_FondeadoreXDocumento", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_FondeadoreXDocumentoResponse")>  _
        Function get_FondeadoreXDocumentoAsync(ByVal isIdLorrinix As String, ByVal isDocumento As String) As System.Threading.Tasks.Task(Of Global.Fachada.SRVLorrinix7.Fondeador)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getPlantillasFondeador", ReplyAction:="http://tempuri.org/ISRVLorrinix/getPlantillasFondeadorResponse")>  _
        Function getPlantillasFondeador(ByVal isIdLorrinix As String, ByVal isDocumento As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getPlantillasFondeador", ReplyAction:="http://tempuri.org/ISRVLorrinix/getPlantillasFondeadorResponse")>  _
        Function getPlantillasFondeadorAsync(ByVal isIdLorrinix As String, ByVal isDocumento As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/personas_Lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/personas_ListaResponse")>  _
        Function personas_Lista(ByVal isIdLorrinix As String, ByVal tdoc As String, ByVal ndoc As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/personas_Lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/personas_ListaResponse")>  _
        Function personas_ListaAsync(ByVal isIdLorrinix As String, ByVal tdoc As String, ByVal ndoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/persona_Lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/persona_ListaResponse")>  _
        Function persona_Lista(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/persona_Lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/persona_ListaResponse")>  _
        Function persona_ListaAsync(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_Fasecolda", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_FasecoldaResponse")>  _
        Function empresa_Fasecolda(ByVal iiCiudad As String, ByVal iiMarca As String, ByVal iiModelo As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_Fasecolda", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_FasecoldaResponse")>  _
        Function empresa_FasecoldaAsync(ByVal iiCiudad As String, ByVal iiMarca As String, ByVal iiModelo As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getPersonasCTA", ReplyAction:="http://tempuri.org/ISRVLorrinix/getPersonasCTAResponse")>  _
        Function getPersonasCTA(ByVal isValor As String, ByVal isIdLorrinix As String, ByVal isLlave As Boolean) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getPersonasCTA", ReplyAction:="http://tempuri.org/ISRVLorrinix/getPersonasCTAResponse")>  _
        Function getPersonasCTAAsync(ByVal isValor As String, ByVal isIdLorrinix As String, ByVal isLlave As Boolean) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_insertEstructura", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_insertEstructuraResponse")>  _
        Function empresa_insertEstructura(ByVal sCodigo As String, ByVal sDesc As String, ByVal sLabel As String, ByVal sMaxReg As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_insertEstructura", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_insertEstructuraResponse")>  _
        Function empresa_insertEstructuraAsync(ByVal sCodigo As String, ByVal sDesc As String, ByVal sLabel As String, ByVal sMaxReg As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_insertCaptDinamicas", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_insertCaptDinamicasResponse")>  _
        Function empresa_insertCaptDinamicas(ByVal sTipo As String, ByVal sNombre As String, ByVal sDesc As String, ByVal sTDato As String, ByVal sOpciones As String, ByVal sOrden As String, ByVal isIdLorrinix As String, ByVal sGrupo As String, ByVal sEstructura As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_insertCaptDinamicas", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_insertCaptDinamicasResponse")>  _
        Function empresa_insertCaptDinamicasAsync(ByVal sTipo As String, ByVal sNombre As String, ByVal sDesc As String, ByVal sTDato As String, ByVal sOpciones As String, ByVal sOrden As String, ByVal isIdLorrinix As String, ByVal sGrupo As String, ByVal sEstructura As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/persona_Solicitud", ReplyAction:="http://tempuri.org/ISRVLorrinix/persona_SolicitudResponse")>  _
        Function persona_Solicitud(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/persona_Solicitud", ReplyAction:="http://tempuri.org/ISRVLorrinix/persona_SolicitudResponse")>  _
        Function persona_SolicitudAsync(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Threading.Tasks.Task(Of Boolean)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_PersonaxIDGeneralN", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_PersonaxIDGeneralNResponse")>  _
        Function get_PersonaxIDGeneralN(ByVal isIdLorrinix As String, ByVal sTDoc As String, ByVal sNDoc As String) As Global.Fachada.SRVLorrinix7.PNatural
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_PersonaxIDGeneralN", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_PersonaxIDGeneralNResponse")>  _
        Function get_PersonaxIDGeneralNAsync(ByVal isIdLorrinix As String, ByVal sTDoc As String, ByVal sNDoc As String) As System.Threading.Tasks.Task(Of Global.Fachada.SRVLorrinix7.PNatural)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getNTDocUsuario", ReplyAction:="http://tempuri.org/ISRVLorrinix/getNTDocUsuarioResponse")>  _
        Function getNTDocUsuario(ByVal isIdUsuario As String, ByVal isIdLorrinix As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getNTDocUsuario", ReplyAction:="http://tempuri.org/ISRVLorrinix/getNTDocUsuarioResponse")>  _
        Function getNTDocUsuarioAsync(ByVal isIdUsuario As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_getUsuarioBusqueda", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_getUsuarioBusquedaResponse")>  _
        Function empresa_getUsuarioBusqueda(ByVal isIdUsuario As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_getUsuarioBusqueda", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_getUsuarioBusquedaResponse")>  _
        Function empresa_getUsuarioBusquedaAsync(ByVal isIdUsuario As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_getPersonaNGeneral", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_getPersonaNGeneralResponse")>  _
        Function empresa_getPersonaNGeneral(ByVal isIdUsuario As String, ByVal isIdLorrinix As String, ByVal isConsulta As Boolean) As Global.Fachada.SRVLorrinix7.PNatural
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_getPersonaNGeneral", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_getPersonaNGeneralResponse")>  _
        Function empresa_getPersonaNGeneralAsync(ByVal isIdUsuario As String, ByVal isIdLorrinix As String, ByVal isConsulta As Boolean) As System.Threading.Tasks.Task(Of Global.Fachada.SRVLorrinix7.PNatural)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_ListaTrxsV3", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_ListaTrxsV3Response")>  _
        Function empresa_ListaTrxsV3(ByVal isIdLorrinix As String, ByVal F1 As Date, ByVal F2 As Date, ByVal TP As String, ByVal isEstado As String, ByVal isCliente As String, ByVal isCuenta As String, ByVal isFlagFechaDia As String, ByVal isConsecutivos As String, ByVal isSolicitud As String, ByVal isCausal As String, ByVal isUsuarioActivo As String, ByVal isTercero As String, ByVal isComercial As String, ByVal isOficina As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_ListaTrxsV3", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_ListaTrxsV3Response")>  _
        Function empresa_ListaTrxsV3Async(ByVal isIdLorrinix As String, ByVal F1 As Date, ByVal F2 As Date, ByVal TP As String, ByVal isEstado As String, ByVal isCliente As String, ByVal isCuenta As String, ByVal isFlagFechaDia As String, ByVal isConsecutivos As String, ByVal isSolicitud As String, ByVal isCausal As String, ByVal isUsuarioActivo As String, ByVal isTercero As String, ByVal isComercial As String, ByVal isOficina As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getRutaXMLDiario", ReplyAction:="http://tempuri.org/ISRVLorrinix/getRutaXMLDiarioResponse")>  _
        Function getRutaXMLDiario(ByVal isIdLorrinix As String, ByVal sDiario As String, ByVal sRuta As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getRutaXMLDiario", ReplyAction:="http://tempuri.org/ISRVLorrinix/getRutaXMLDiarioResponse")>  _
        Function getRutaXMLDiarioAsync(ByVal isIdLorrinix As String, ByVal sDiario As String, ByVal sRuta As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_ListaTrxsSolicitud", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_ListaTrxsSolicitudResponse")>  _
        Function empresa_ListaTrxsSolicitud(ByVal isIdLorrinix As String, ByVal iIndice As Integer, ByVal isIdSolicitud As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_ListaTrxsSolicitud", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_ListaTrxsSolicitudResponse")>  _
        Function empresa_ListaTrxsSolicitudAsync(ByVal isIdLorrinix As String, ByVal iIndice As Integer, ByVal isIdSolicitud As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/Empresa_getPerfil", ReplyAction:="http://tempuri.org/ISRVLorrinix/Empresa_getPerfilResponse")>  _
        Function Empresa_getPerfil(ByVal isIdLorrinix As String, ByVal isPerfil As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/Empresa_getPerfil", ReplyAction:="http://tempuri.org/ISRVLorrinix/Empresa_getPerfilResponse")>  _
        Function Empresa_getPerfilAsync(ByVal isIdLorrinix As String, ByVal isPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_ProductosxFondo", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_ProductosxFondoResponse")>  _
        Function empresa_ProductosxFondo(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_ProductosxFondo", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_ProductosxFondoResponse")>  _
        Function empresa_ProductosxFondoAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_Solicitudes", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_SolicitudesResponse")>  _
        Function empresa_Solicitudes(ByVal isIdLorrinix As String, ByVal isIdUsuario As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_Solicitudes", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_SolicitudesResponse")>  _
        Function empresa_SolicitudesAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_SolicitudesxFondo", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_SolicitudesxFondoResponse")>  _
        Function empresa_SolicitudesxFondo(ByVal isIdLorrinix As String, ByVal iiTipo As Integer) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_SolicitudesxFondo", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_SolicitudesxFondoResponse")>  _
        Function empresa_SolicitudesxFondoAsync(ByVal isIdLorrinix As String, ByVal iiTipo As Integer) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_SolicitudesSinAsignar", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_SolicitudesSinAsignarResponse")>  _
        Function empresa_SolicitudesSinAsignar(ByVal isIdLorrinix As String, ByVal isEstadoP As String, ByVal isSubEstado As String, ByVal TDocFuncionario As String, ByVal NDocFuncionario As String, ByVal sIdProceso As String, ByVal sBusqueda As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_SolicitudesSinAsignar", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_SolicitudesSinAsignarResponse")>  _
        Function empresa_SolicitudesSinAsignarAsync(ByVal isIdLorrinix As String, ByVal isEstadoP As String, ByVal isSubEstado As String, ByVal TDocFuncionario As String, ByVal NDocFuncionario As String, ByVal sIdProceso As String, ByVal sBusqueda As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_MantCaptDinam", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_MantCaptDinamResponse")>  _
        Function empresa_MantCaptDinam(ByVal isTipo As String, ByVal tipoCapt As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_MantCaptDinam", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_MantCaptDinamResponse")>  _
        Function empresa_MantCaptDinamAsync(ByVal isTipo As String, ByVal tipoCapt As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_DinamicasXContrato", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_DinamicasXContratoResponse")>  _
        Function empresa_DinamicasXContrato(ByVal isTipo As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_DinamicasXContrato", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_DinamicasXContratoResponse")>  _
        Function empresa_DinamicasXContratoAsync(ByVal isTipo As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_SolicitudID", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_SolicitudIDResponse")>  _
        Function empresa_SolicitudID(ByVal isIdLorrinix As String, ByVal isSolicitud As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_SolicitudID", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_SolicitudIDResponse")>  _
        Function empresa_SolicitudIDAsync(ByVal isIdLorrinix As String, ByVal isSolicitud As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_Transacciones", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_TransaccionesResponse")>  _
        Function empresa_Transacciones(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_Transacciones", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_TransaccionesResponse")>  _
        Function empresa_TransaccionesAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_TransaccionesxFondo", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_TransaccionesxFondoResponse")>  _
        Function empresa_TransaccionesxFondo(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_TransaccionesxFondo", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_TransaccionesxFondoResponse")>  _
        Function empresa_TransaccionesxFondoAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_DetalleCuenta", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_DetalleCuentaResponse")>  _
        Function empresa_DetalleCuenta(ByVal isIdLorrinix As String, ByVal isIdCuenta As String, ByVal isParametros As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_DetalleCuenta", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_DetalleCuentaResponse")>  _
        Function empresa_DetalleCuentaAsync(ByVal isIdLorrinix As String, ByVal isIdCuenta As String, ByVal isParametros As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/agregarValorCapturaDinamica", ReplyAction:="http://tempuri.org/ISRVLorrinix/agregarValorCapturaDinamicaResponse")>  _
        Function agregarValorCapturaDinamica(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNAtributo As String, ByVal isVAtributo As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/agregarValorCapturaDinamica", ReplyAction:="http://tempuri.org/ISRVLorrinix/agregarValorCapturaDinamicaResponse")>  _
        Function agregarValorCapturaDinamicaAsync(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNAtributo As String, ByVal isVAtributo As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/usuario_Solicitud", ReplyAction:="http://tempuri.org/ISRVLorrinix/usuario_SolicitudResponse")>  _
        Function usuario_Solicitud(ByVal isIdLorrinix As String, ByVal isIdUser As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/usuario_Solicitud", ReplyAction:="http://tempuri.org/ISRVLorrinix/usuario_SolicitudResponse")>  _
        Function usuario_SolicitudAsync(ByVal isIdLorrinix As String, ByVal isIdUser As String) As System.Threading.Tasks.Task(Of Boolean)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/usuario_Grupos", ReplyAction:="http://tempuri.org/ISRVLorrinix/usuario_GruposResponse")>  _
        Function usuario_Grupos(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/usuario_Grupos", ReplyAction:="http://tempuri.org/ISRVLorrinix/usuario_GruposResponse")>  _
        Function usuario_GruposAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_Festivos", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_FestivosResponse")>  _
        Function get_Festivos(ByVal isIdLorrinix As String) As Festivos()
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_Festivos", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_FestivosResponse")>  _
        Function get_FestivosAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of Festivos())
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/informes_ResumenCarteraEdadesD", ReplyAction:="http://tempuri.org/ISRVLorrinix/informes_ResumenCarteraEdadesDResponse")>  _
        Function informes_ResumenCarteraEdadesD(ByVal IdLorrinix As String, ByVal sNovedad As String, ByVal sProducto As String, ByVal sID As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/informes_ResumenCarteraEdadesD", ReplyAction:="http://tempuri.org/ISRVLorrinix/informes_ResumenCarteraEdadesDResponse")>  _
        Function informes_ResumenCarteraEdadesDAsync(ByVal IdLorrinix As String, ByVal sNovedad As String, ByVal sProducto As String, ByVal sID As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/detalleC_cargarTRX", ReplyAction:="http://tempuri.org/ISRVLorrinix/detalleC_cargarTRXResponse")>  _
        Function detalleC_cargarTRX(ByVal IdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/detalleC_cargarTRX", ReplyAction:="http://tempuri.org/ISRVLorrinix/detalleC_cargarTRXResponse")>  _
        Function detalleC_cargarTRXAsync(ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AsociadaConfiguracion", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AsociadaConfiguracionResponse")>  _
        Function empresa_AsociadaConfiguracion(ByVal isIdLorrinix As String, ByVal sAsociada As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AsociadaConfiguracion", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AsociadaConfiguracionResponse")>  _
        Function empresa_AsociadaConfiguracionAsync(ByVal isIdLorrinix As String, ByVal sAsociada As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/TRXReversoV2", ReplyAction:="http://tempuri.org/ISRVLorrinix/TRXReversoV2Response")>  _
        Function TRXReversoV2(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategorias As String, ByVal idTotal As Double, ByVal isDato1 As String, ByVal isDato2 As String, ByVal isReferencia As String, ByVal isIdTrx As String, ByVal isAccion As String, ByVal isIdDiario As Long, ByVal isCuentaOrigen As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/TRXReversoV2", ReplyAction:="http://tempuri.org/ISRVLorrinix/TRXReversoV2Response")>  _
        Function TRXReversoV2Async(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategorias As String, ByVal idTotal As Double, ByVal isDato1 As String, ByVal isDato2 As String, ByVal isReferencia As String, ByVal isIdTrx As String, ByVal isAccion As String, ByVal isIdDiario As Long, ByVal isCuentaOrigen As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_CRIngresoVenta", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_CRIngresoVentaResponse")>  _
        Function caja_CRIngresoVenta(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal oNCuenta As Cuenta, ByVal oPrestamo As Prestamos) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/caja_CRIngresoVenta", ReplyAction:="http://tempuri.org/ISRVLorrinix/caja_CRIngresoVentaResponse")>  _
        Function caja_CRIngresoVentaAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isIPOrigen As String, ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategoria As String, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal oNCuenta As Cuenta, ByVal oPrestamo As Prestamos) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getAdicionalesxFondo", ReplyAction:="http://tempuri.org/ISRVLorrinix/getAdicionalesxFondoResponse")>  _
        Function getAdicionalesxFondo(ByVal NombreP As String, ByVal isIdLorrinix As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getAdicionalesxFondo", ReplyAction:="http://tempuri.org/ISRVLorrinix/getAdicionalesxFondoResponse")>  _
        Function getAdicionalesxFondoAsync(ByVal NombreP As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getProductosxFondoDocumentos", ReplyAction:="http://tempuri.org/ISRVLorrinix/getProductosxFondoDocumentosResponse")>  _
        Function getProductosxFondoDocumentos(ByVal isIdLorrinix As String, ByVal isPerfil As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getProductosxFondoDocumentos", ReplyAction:="http://tempuri.org/ISRVLorrinix/getProductosxFondoDocumentosResponse")>  _
        Function getProductosxFondoDocumentosAsync(ByVal isIdLorrinix As String, ByVal isPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_CuentaId", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_CuentaIdResponse")>  _
        Function get_CuentaId(ByVal isIdLorrinix As String, ByVal idCuenta As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_CuentaId", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_CuentaIdResponse")>  _
        Function get_CuentaIdAsync(ByVal isIdLorrinix As String, ByVal idCuenta As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getCuentaxNombre", ReplyAction:="http://tempuri.org/ISRVLorrinix/getCuentaxNombreResponse")>  _
        Function getCuentaxNombre(ByVal isIdLorrinix As String, ByVal nombre As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getCuentaxNombre", ReplyAction:="http://tempuri.org/ISRVLorrinix/getCuentaxNombreResponse")>  _
        Function getCuentaxNombreAsync(ByVal isIdLorrinix As String, ByVal nombre As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_IdCuentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_IdCuentasResponse")>  _
        Function get_IdCuentas(ByVal isIdLorrinix As String, ByVal idCuenta As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_IdCuentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_IdCuentasResponse")>  _
        Function get_IdCuentasAsync(ByVal isIdLorrinix As String, ByVal idCuenta As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cuenta_CategoriasxNegocio", ReplyAction:="http://tempuri.org/ISRVLorrinix/cuenta_CategoriasxNegocioResponse")>  _
        Function cuenta_CategoriasxNegocio(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cuenta_CategoriasxNegocio", ReplyAction:="http://tempuri.org/ISRVLorrinix/cuenta_CategoriasxNegocioResponse")>  _
        Function cuenta_CategoriasxNegocioAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cuenta_ListadeCuentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/cuenta_ListadeCuentasResponse")>  _
        Function cuenta_ListadeCuentas(ByVal idFI As Date, ByVal abInactivas As Boolean, ByVal isIdLorrinix As String, ByVal isIdUser As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cuenta_ListadeCuentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/cuenta_ListadeCuentasResponse")>  _
        Function cuenta_ListadeCuentasAsync(ByVal idFI As Date, ByVal abInactivas As Boolean, ByVal isIdLorrinix As String, ByVal isIdUser As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cuenta_Ingreso", ReplyAction:="http://tempuri.org/ISRVLorrinix/cuenta_IngresoResponse")>  _
        Function cuenta_Ingreso(ByVal isIdLorrinix As String, ByVal isIdCuenta As String, ByVal isCategoria As String, ByVal isNombre As String, ByVal isRef1 As String, ByVal isRef2 As String, ByVal idFechaInicial As Date, ByVal idSaldoinicial As String, ByVal isMoneda As String, ByVal isConversion As String, ByVal isTipo As String, ByVal idTasa As Decimal, ByVal isRef3 As String, ByVal isRef4 As String, ByVal isRef5 As String, ByVal isNumero As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal sKasociadas As String, ByVal sCtaContable As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cuenta_Ingreso", ReplyAction:="http://tempuri.org/ISRVLorrinix/cuenta_IngresoResponse")>  _
        Function cuenta_IngresoAsync(ByVal isIdLorrinix As String, ByVal isIdCuenta As String, ByVal isCategoria As String, ByVal isNombre As String, ByVal isRef1 As String, ByVal isRef2 As String, ByVal idFechaInicial As Date, ByVal idSaldoinicial As String, ByVal isMoneda As String, ByVal isConversion As String, ByVal isTipo As String, ByVal idTasa As Decimal, ByVal isRef3 As String, ByVal isRef4 As String, ByVal isRef5 As String, ByVal isNumero As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal sKasociadas As String, ByVal sCtaContable As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cuenta_ModificarDatos", ReplyAction:="http://tempuri.org/ISRVLorrinix/cuenta_ModificarDatosResponse")>  _
        Function cuenta_ModificarDatos(ByVal isIdLorrinix As String, ByVal isIdCuenta As String, ByVal isCategoria As String, ByVal isNombre As String, ByVal isMoneda As String, ByVal isConversion As String, ByVal isRef1 As String, ByVal isRef2 As String, ByVal isRef3 As String, ByVal isRef4 As String, ByVal isRef5 As String, ByVal isNumero As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isEstado As String, ByVal iiR1 As Integer, ByVal iiR2 As Integer) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/cuenta_ModificarDatos", ReplyAction:="http://tempuri.org/ISRVLorrinix/cuenta_ModificarDatosResponse")>  _
        Function cuenta_ModificarDatosAsync(ByVal isIdLorrinix As String, ByVal isIdCuenta As String, ByVal isCategoria As String, ByVal isNombre As String, ByVal isMoneda As String, ByVal isConversion As String, ByVal isRef1 As String, ByVal isRef2 As String, ByVal isRef3 As String, ByVal isRef4 As String, ByVal isRef5 As String, ByVal isNumero As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isEstado As String, ByVal iiR1 As Integer, ByVal iiR2 As Integer) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/informes_ResumenCarteraEdades", ReplyAction:="http://tempuri.org/ISRVLorrinix/informes_ResumenCarteraEdadesResponse")>  _
        Function informes_ResumenCarteraEdades(ByVal IdLorrinix As String, ByVal iTipo As Integer) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/informes_ResumenCarteraEdades", ReplyAction:="http://tempuri.org/ISRVLorrinix/informes_ResumenCarteraEdadesResponse")>  _
        Function informes_ResumenCarteraEdadesAsync(ByVal IdLorrinix As String, ByVal iTipo As Integer) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/informes_ResumenCarteraXEstados", ReplyAction:="http://tempuri.org/ISRVLorrinix/informes_ResumenCarteraXEstadosResponse")>  _
        Function informes_ResumenCarteraXEstados(ByVal IdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/informes_ResumenCarteraXEstados", ReplyAction:="http://tempuri.org/ISRVLorrinix/informes_ResumenCarteraXEstadosResponse")>  _
        Function informes_ResumenCarteraXEstadosAsync(ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/informes_ResumenCreditosEnTramite", ReplyAction:="http://tempuri.org/ISRVLorrinix/informes_ResumenCreditosEnTramiteResponse")>  _
        Function informes_ResumenCreditosEnTramite(ByVal IdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/informes_ResumenCreditosEnTramite", ReplyAction:="http://tempuri.org/ISRVLorrinix/informes_ResumenCreditosEnTramiteResponse")>  _
        Function informes_ResumenCreditosEnTramiteAsync(ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/informes_ResumenCarteraXCuotas", ReplyAction:="http://tempuri.org/ISRVLorrinix/informes_ResumenCarteraXCuotasResponse")>  _
        Function informes_ResumenCarteraXCuotas(ByVal IdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/informes_ResumenCarteraXCuotas", ReplyAction:="http://tempuri.org/ISRVLorrinix/informes_ResumenCarteraXCuotasResponse")>  _
        Function informes_ResumenCarteraXCuotasAsync(ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/iniciarEjecutableServicio", ReplyAction:="http://tempuri.org/ISRVLorrinix/iniciarEjecutableServicioResponse")>  _
        Function iniciarEjecutableServicio(ByVal rutaExe As String, ByVal parametros As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/iniciarEjecutableServicio", ReplyAction:="http://tempuri.org/ISRVLorrinix/iniciarEjecutableServicioResponse")>  _
        Function iniciarEjecutableServicioAsync(ByVal rutaExe As String, ByVal parametros As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_MonActividades", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_MonActividadesResponse")>  _
        Function empresa_MonActividades(ByVal idLorrinix As String, ByVal isProceso As String, ByVal isEstadoGeneral As String, ByVal isActividad As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_MonActividades", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_MonActividadesResponse")>  _
        Function empresa_MonActividadesAsync(ByVal idLorrinix As String, ByVal isProceso As String, ByVal isEstadoGeneral As String, ByVal isActividad As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_MonProceso", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_MonProcesoResponse")>  _
        Function empresa_MonProceso(ByVal idLorrinix As String, ByVal isProceso As String, ByVal isEstadoGeneral As String, ByVal isIDRegional As String, ByVal isIDOficina As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_MonProceso", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_MonProcesoResponse")>  _
        Function empresa_MonProcesoAsync(ByVal idLorrinix As String, ByVal isProceso As String, ByVal isEstadoGeneral As String, ByVal isIDRegional As String, ByVal isIDOficina As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddPCuenta", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddPCuentaResponse")>  _
        Function empresa_AddPCuenta(ByVal isCuentas As PCuentas, ByVal IdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddPCuenta", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddPCuentaResponse")>  _
        Function empresa_AddPCuentaAsync(ByVal isCuentas As PCuentas, ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_Devoluciones", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_DevolucionesResponse")>  _
        Function get_Devoluciones(ByVal ctivo As String, ByVal IdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_Devoluciones", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_DevolucionesResponse")>  _
        Function get_DevolucionesAsync(ByVal ctivo As String, ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_getPersonaProfile", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_getPersonaProfileResponse")>  _
        Function empresa_getPersonaProfile(ByVal IdLorrinix As String, ByVal tdoc As String, ByVal ndoc As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_getPersonaProfile", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_getPersonaProfileResponse")>  _
        Function empresa_getPersonaProfileAsync(ByVal IdLorrinix As String, ByVal tdoc As String, ByVal ndoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ContratosxPersona", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ContratosxPersonaResponse")>  _
        Function get_ContratosxPersona(ByVal isIdLorrinix As String, ByVal tdoc As String, ByVal ndoc As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_ContratosxPersona", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_ContratosxPersonaResponse")>  _
        Function get_ContratosxPersonaAsync(ByVal isIdLorrinix As String, ByVal tdoc As String, ByVal ndoc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_GETDetallexNombre", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_GETDetallexNombreResponse")>  _
        Function empresa_GETDetallexNombre(ByVal isIdLorrinix As String, ByVal isProcesos As String, ByVal tiempo As String, ByVal tipo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_GETDetallexNombre", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_GETDetallexNombreResponse")>  _
        Function empresa_GETDetallexNombreAsync(ByVal isIdLorrinix As String, ByVal isProcesos As String, ByVal tiempo As String, ByVal tipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_GETTEstadoProceso", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_GETTEstadoProcesoResponse")>  _
        Function empresa_GETTEstadoProceso(ByVal isIdLorrinix As String, ByVal isProcesos As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_GETTEstadoProceso", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_GETTEstadoProcesoResponse")>  _
        Function empresa_GETTEstadoProcesoAsync(ByVal isIdLorrinix As String, ByVal isProcesos As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_GETTEstadoTiempo", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_GETTEstadoTiempoResponse")>  _
        Function empresa_GETTEstadoTiempo(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_GETTEstadoTiempo", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_GETTEstadoTiempoResponse")>  _
        Function empresa_GETTEstadoTiempoAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_getGeneralProcesos", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_getGeneralProcesosResponse")>  _
        Function empresa_getGeneralProcesos(ByVal isIdLorrinix As String, ByVal isProcesos As String, ByVal isTiempo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_getGeneralProcesos", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_getGeneralProcesosResponse")>  _
        Function empresa_getGeneralProcesosAsync(ByVal isIdLorrinix As String, ByVal isProcesos As String, ByVal isTiempo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_GETdefProcesos", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_GETdefProcesosResponse")>  _
        Function empresa_GETdefProcesos(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_GETdefProcesos", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_GETdefProcesosResponse")>  _
        Function empresa_GETdefProcesosAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_defProcesos", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_defProcesosResponse")>  _
        Function empresa_defProcesos(ByVal isIdLorrinix As String, ByVal isCtivo As String, ByVal sIdProceso As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_defProcesos", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_defProcesosResponse")>  _
        Function empresa_defProcesosAsync(ByVal isIdLorrinix As String, ByVal isCtivo As String, ByVal sIdProceso As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_MatrizProcesos", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_MatrizProcesosResponse")>  _
        Function empresa_MatrizProcesos(ByVal isIdLorrinix As String, ByVal tipo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_MatrizProcesos", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_MatrizProcesosResponse")>  _
        Function empresa_MatrizProcesosAsync(ByVal isIdLorrinix As String, ByVal tipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/PersonasJuridicas_lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/PersonasJuridicas_listaResponse")>  _
        Function PersonasJuridicas_lista(ByVal idLorrinix As String, ByVal Busqueda As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/PersonasJuridicas_lista", ReplyAction:="http://tempuri.org/ISRVLorrinix/PersonasJuridicas_listaResponse")>  _
        Function PersonasJuridicas_listaAsync(ByVal idLorrinix As String, ByVal Busqueda As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_getEscalafon", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_getEscalafonResponse")>  _
        Function empresa_getEscalafon(ByVal isIdLorrinix As String, ByVal tipo As Integer) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_getEscalafon", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_getEscalafonResponse")>  _
        Function empresa_getEscalafonAsync(ByVal isIdLorrinix As String, ByVal tipo As Integer) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDetalleTRX", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDetalleTRXResponse")>  _
        Function getDetalleTRX(ByVal isIdTRX As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDetalleTRX", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDetalleTRXResponse")>  _
        Function getDetalleTRXAsync(ByVal isIdTRX As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/prestamo_getVentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/prestamo_getVentasResponse")>  _
        Function prestamo_getVentas(ByVal isPrestamo As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/prestamo_getVentas", ReplyAction:="http://tempuri.org/ISRVLorrinix/prestamo_getVentasResponse")>  _
        Function prestamo_getVentasAsync(ByVal isPrestamo As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/prestamo_getAmortizacionCliente", ReplyAction:="http://tempuri.org/ISRVLorrinix/prestamo_getAmortizacionClienteResponse")>  _
        Function prestamo_getAmortizacionCliente(ByVal isPrestamo As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/prestamo_getAmortizacionCliente", ReplyAction:="http://tempuri.org/ISRVLorrinix/prestamo_getAmortizacionClienteResponse")>  _
        Function prestamo_getAmortizacionClienteAsync(ByVal isPrestamo As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_addJPersonasCargue", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_addJPersonasCargueResponse")>  _
        Function empresa_addJPersonasCargue(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isTipoEntidad As String, ByVal isActividadEconomica As String, ByVal isTdocCrl As String, ByVal isNdocRl As String, ByVal isInfTribu As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_addJPersonasCargue", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_addJPersonasCargueResponse")>  _
        Function empresa_addJPersonasCargueAsync(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isTipoEntidad As String, ByVal isActividadEconomica As String, ByVal isTdocCrl As String, ByVal isNdocRl As String, ByVal isInfTribu As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_addNPersonasCargue", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_addNPersonasCargueResponse")>  _
        Function empresa_addNPersonasCargue(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isPERNombres As String, ByVal isPEREstadoCivil As String, ByVal isPERFechaNacimiento As String, ByVal isPERSexo As String, ByVal isPERNacionalidad As String, ByVal isPERLugarNacimiento As String, ByVal isPEREmailConyige As String, ByVal isPERNdocCYG As String, ByVal isPERTVivienda As String, ByVal isPERNTdocCYG As String, ByVal isPERDocCiudad As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_addNPersonasCargue", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_addNPersonasCargueResponse")>  _
        Function empresa_addNPersonasCargueAsync(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isPERNombres As String, ByVal isPEREstadoCivil As String, ByVal isPERFechaNacimiento As String, ByVal isPERSexo As String, ByVal isPERNacionalidad As String, ByVal isPERLugarNacimiento As String, ByVal isPEREmailConyige As String, ByVal isPERNdocCYG As String, ByVal isPERTVivienda As String, ByVal isPERNTdocCYG As String, ByVal isPERDocCiudad As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_addPersonaCargue", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_addPersonaCargueResponse")>  _
        Function empresa_addPersonaCargue(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNombre As String, ByVal isClave As String, ByVal isEmail As String, ByVal isEstado As String, ByVal isUsuariValido As String, ByVal isRecibirInfo As String, ByVal isFechaInsc As String, ByVal isIdKey As String, ByVal isPerDocDane As String, ByVal isFechaExpedicion As String, ByVal isTipoPersona As String, ByVal isCelular As String, ByVal isPerfil As String, ByVal isTipo As String, ByVal isIdTercero As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_addPersonaCargue", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_addPersonaCargueResponse")>  _
        Function empresa_addPersonaCargueAsync(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNombre As String, ByVal isClave As String, ByVal isEmail As String, ByVal isEstado As String, ByVal isUsuariValido As String, ByVal isRecibirInfo As String, ByVal isFechaInsc As String, ByVal isIdKey As String, ByVal isPerDocDane As String, ByVal isFechaExpedicion As String, ByVal isTipoPersona As String, ByVal isCelular As String, ByVal isPerfil As String, ByVal isTipo As String, ByVal isIdTercero As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_UpdateCapturaProfile", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_UpdateCapturaProfileResponse")>  _
        Function empresa_UpdateCapturaProfile(ByVal idLorrinix As String, ByVal NoIdenticacion As String, ByVal tIdentifacaion As String, ByVal xmlSolicitud As String, ByVal sIdSolicitud As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_UpdateCapturaProfile", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_UpdateCapturaProfileResponse")>  _
        Function empresa_UpdateCapturaProfileAsync(ByVal idLorrinix As String, ByVal NoIdenticacion As String, ByVal tIdentifacaion As String, ByVal xmlSolicitud As String, ByVal sIdSolicitud As String) As System.Threading.Tasks.Task(Of Boolean)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getXmlSolicitud", ReplyAction:="http://tempuri.org/ISRVLorrinix/getXmlSolicitudResponse")>  _
        Function getXmlSolicitud(ByVal isSolicitud As String, ByVal isIdkatios As String, ByVal isUsuarioActivo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getXmlSolicitud", ReplyAction:="http://tempuri.org/ISRVLorrinix/getXmlSolicitudResponse")>  _
        Function getXmlSolicitudAsync(ByVal isSolicitud As String, ByVal isIdkatios As String, ByVal isUsuarioActivo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_DuplicadosSolicitud", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_DuplicadosSolicitudResponse")>  _
        Function empresa_DuplicadosSolicitud(ByVal idLorrinix As String, ByVal Tipo As Integer, ByVal Placa As String, ByVal sSolicitud As String, ByVal NDoc As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_DuplicadosSolicitud", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_DuplicadosSolicitudResponse")>  _
        Function empresa_DuplicadosSolicitudAsync(ByVal idLorrinix As String, ByVal Tipo As Integer, ByVal Placa As String, ByVal sSolicitud As String, ByVal NDoc As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_tableroControl", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_tableroControlResponse")>  _
        Function get_tableroControl(ByVal isIdLorrinix As String, ByVal iTipo As Integer, ByVal sProcesos As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_tableroControl", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_tableroControlResponse")>  _
        Function get_tableroControlAsync(ByVal isIdLorrinix As String, ByVal iTipo As Integer, ByVal sProcesos As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/local_getFuncionario", ReplyAction:="http://tempuri.org/ISRVLorrinix/local_getFuncionarioResponse")>  _
        Function local_getFuncionario(ByVal idLorrinix As String, ByVal idSolicitud As String, ByVal estadoDest As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/local_getFuncionario", ReplyAction:="http://tempuri.org/ISRVLorrinix/local_getFuncionarioResponse")>  _
        Function local_getFuncionarioAsync(ByVal idLorrinix As String, ByVal idSolicitud As String, ByVal estadoDest As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/local_ActCDinamicas", ReplyAction:="http://tempuri.org/ISRVLorrinix/local_ActCDinamicasResponse")>  _
        Function local_ActCDinamicas(ByVal idLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isCapturas As String, ByVal oReferencias() As Fachada.SRVLorrinix7.IReferencias, ByVal Nombre As String, ByVal oDirecciones() As Fachada.SRVLorrinix7.Direccion, ByVal oContratos() As Fachada.SRVLorrinix7.PContrato, ByVal oCuentas() As Fachada.SRVLorrinix7.PCuentas, ByVal oInternacional As Fachada.SRVLorrinix7.OInternacionales) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/local_ActCDinamicas", ReplyAction:="http://tempuri.org/ISRVLorrinix/local_ActCDinamicasResponse")>  _
        Function local_ActCDinamicasAsync(ByVal idLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isCapturas As String, ByVal oReferencias() As Fachada.SRVLorrinix7.IReferencias, ByVal Nombre As String, ByVal oDirecciones() As Fachada.SRVLorrinix7.Direccion, ByVal oContratos() As Fachada.SRVLorrinix7.PContrato, ByVal oCuentas() As Fachada.SRVLorrinix7.PCuentas, ByVal oInternacional As Fachada.SRVLorrinix7.OInternacionales) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_get_PersonaxSol", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_get_PersonaxSolResponse")>  _
        Function empresa_get_PersonaxSol(ByVal isIdSolicitud As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_get_PersonaxSol", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_get_PersonaxSolResponse")>  _
        Function empresa_get_PersonaxSolAsync(ByVal isIdSolicitud As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_PersonaxCDID", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_PersonaxCDIDResponse")>  _
        Function get_PersonaxCDID(ByVal isIdUsuario As String, ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/get_PersonaxCDID", ReplyAction:="http://tempuri.org/ISRVLorrinix/get_PersonaxCDIDResponse")>  _
        Function get_PersonaxCDIDAsync(ByVal isIdUsuario As String, ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_festivos", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_festivosResponse")>  _
        Function empresa_festivos() As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_festivos", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_festivosResponse")>  _
        Function empresa_festivosAsync() As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_ConsultaTrx", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_ConsultaTrxResponse")>  _
        Function empresa_ConsultaTrx(ByVal isIdLorrinix As String, ByVal isConsecutivo As String, ByVal isCondicion As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_ConsultaTrx", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_ConsultaTrxResponse")>  _
        Function empresa_ConsultaTrxAsync(ByVal isIdLorrinix As String, ByVal isConsecutivo As String, ByVal isCondicion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_Sincronizacion", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_SincronizacionResponse")>  _
        Function empresa_Sincronizacion(ByVal IdLorrinix As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_Sincronizacion", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_SincronizacionResponse")>  _
        Function empresa_SincronizacionAsync(ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of Boolean)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_ActualizarSaldosLinea", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_ActualizarSaldosLineaResponse")>  _
        Function empresa_ActualizarSaldosLinea(ByVal isIdLorrinix As String, ByVal ixSaldos As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_ActualizarSaldosLinea", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_ActualizarSaldosLineaResponse")>  _
        Function empresa_ActualizarSaldosLineaAsync(ByVal isIdLorrinix As String, ByVal ixSaldos As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddTablaTemp", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddTablaTempResponse")>  _
        Function empresa_AddTablaTemp(ByVal IdLorrinix As String, ByVal query As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddTablaTemp", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddTablaTempResponse")>  _
        Function empresa_AddTablaTempAsync(ByVal IdLorrinix As String, ByVal query As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddRegistroTemp", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddRegistroTempResponse")>  _
        Function empresa_AddRegistroTemp(ByVal IdLorrinix As String, ByVal query As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddRegistroTemp", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddRegistroTempResponse")>  _
        Function empresa_AddRegistroTempAsync(ByVal IdLorrinix As String, ByVal query As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddRegistrosTabla", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddRegistrosTablaResponse")>  _
        Function empresa_AddRegistrosTabla(ByVal IdLorrinix As String, ByVal idPlantilla As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddRegistrosTabla", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddRegistrosTablaResponse")>  _
        Function empresa_AddRegistrosTablaAsync(ByVal IdLorrinix As String, ByVal idPlantilla As String) As System.Threading.Tasks.Task(Of Boolean)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_DropTablaTemp", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_DropTablaTempResponse")>  _
        Function empresa_DropTablaTemp(ByVal IdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_DropTablaTemp", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_DropTablaTempResponse")>  _
        Function empresa_DropTablaTempAsync(ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_getPlanCarga", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_getPlanCargaResponse")>  _
        Function empresa_getPlanCarga(ByVal IdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_getPlanCarga", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_getPlanCargaResponse")>  _
        Function empresa_getPlanCargaAsync(ByVal IdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddCuenta", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddCuentaResponse")>  _
        Function empresa_AddCuenta(ByVal idLorrinix As String, ByVal Plantilla As String, ByVal DescGeneral As String, ByVal Tipo As String, ByVal NombreCu As String, ByVal Numero As String, ByVal Banco As String, ByVal FechaActual As String, ByVal FechaPago As String, ByVal Disponible As Decimal, ByVal Canje As Decimal, ByVal Total As Decimal, ByVal variable1 As Decimal, ByVal moneda As String, ByVal idConexion As Decimal) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddCuenta", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddCuentaResponse")>  _
        Function empresa_AddCuentaAsync(ByVal idLorrinix As String, ByVal Plantilla As String, ByVal DescGeneral As String, ByVal Tipo As String, ByVal NombreCu As String, ByVal Numero As String, ByVal Banco As String, ByVal FechaActual As String, ByVal FechaPago As String, ByVal Disponible As Decimal, ByVal Canje As Decimal, ByVal Total As Decimal, ByVal variable1 As Decimal, ByVal moneda As String, ByVal idConexion As Decimal) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_UpdateCuenta", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_UpdateCuentaResponse")>  _
        Function empresa_UpdateCuenta(ByVal idLorrinix As String, ByVal Plantilla As String, ByVal DescGeneral As String, ByVal Tipo As String, ByVal NombreCu As String, ByVal Numero As String, ByVal Banco As String, ByVal FechaActual As String, ByVal FechaPago As String, ByVal Disponible As Decimal, ByVal Canje As Decimal, ByVal Total As Decimal, ByVal variable1 As Decimal, ByVal moneda As String, ByVal idConexion As Decimal) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_UpdateCuenta", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_UpdateCuentaResponse")>  _
        Function empresa_UpdateCuentaAsync(ByVal idLorrinix As String, ByVal Plantilla As String, ByVal DescGeneral As String, ByVal Tipo As String, ByVal NombreCu As String, ByVal Numero As String, ByVal Banco As String, ByVal FechaActual As String, ByVal FechaPago As String, ByVal Disponible As Decimal, ByVal Canje As Decimal, ByVal Total As Decimal, ByVal variable1 As Decimal, ByVal moneda As String, ByVal idConexion As Decimal) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_DelCuenta", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_DelCuentaResponse")>  _
        Function empresa_DelCuenta(ByVal idLorrinix As String, ByVal Numero As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_DelCuenta", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_DelCuentaResponse")>  _
        Function empresa_DelCuentaAsync(ByVal idLorrinix As String, ByVal Numero As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_CuentasLineaDetalles", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_CuentasLineaDetallesResponse")>  _
        Function empresa_CuentasLineaDetalles(ByVal isIdLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_CuentasLineaDetalles", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_CuentasLineaDetallesResponse")>  _
        Function empresa_CuentasLineaDetallesAsync(ByVal isIdLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDataCredDR", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDataCredDRResponse")>  _
        Function getDataCredDR(ByVal idLorrinix As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/getDataCredDR", ReplyAction:="http://tempuri.org/ISRVLorrinix/getDataCredDRResponse")>  _
        Function getDataCredDRAsync(ByVal idLorrinix As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_Comparativo", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_ComparativoResponse")>  _
        Function empresa_Comparativo(ByVal IdLorrinix As String, ByVal IdCuenta As String, ByVal fechaI As Date, ByVal fechaF As Date) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_Comparativo", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_ComparativoResponse")>  _
        Function empresa_ComparativoAsync(ByVal IdLorrinix As String, ByVal IdCuenta As String, ByVal fechaI As Date, ByVal fechaF As Date) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddUsuarioV2", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddUsuarioV2Response")>  _
        Function empresa_AddUsuarioV2(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isEmailUsuario As String, ByVal isNombres As String, ByVal isApellidos As String, ByVal isCelular As String, ByVal isFlagRecibir As String, ByVal isClave As String, ByVal isCCReferencia As String, ByVal isCelularRef As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddUsuarioV2", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddUsuarioV2Response")>  _
        Function empresa_AddUsuarioV2Async(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isEmailUsuario As String, ByVal isNombres As String, ByVal isApellidos As String, ByVal isCelular As String, ByVal isFlagRecibir As String, ByVal isClave As String, ByVal isCCReferencia As String, ByVal isCelularRef As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_RecuperarClave", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_RecuperarClaveResponse")>  _
        Function empresa_RecuperarClave(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isOrigen As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_RecuperarClave", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_RecuperarClaveResponse")>  _
        Function empresa_RecuperarClaveAsync(ByVal isIdLorrinix As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isOrigen As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddArchivoLA", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddArchivoLAResponse")>  _
        Function empresa_AddArchivoLA(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String, ByVal isNumero As String, ByVal isFecha As Date, ByVal isUbicacion As String, ByVal isNinterno As String, ByVal isExtension As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddArchivoLA", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddArchivoLAResponse")>  _
        Function empresa_AddArchivoLAAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String, ByVal isNumero As String, ByVal isFecha As Date, ByVal isUbicacion As String, ByVal isNinterno As String, ByVal isExtension As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddArchivoPersona", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddArchivoPersonaResponse")>  _
        Function empresa_AddArchivoPersona(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String, ByVal isNumero As String, ByVal isFecha As Date, ByVal isUbicacion As String, ByVal isNinterno As String, ByVal isExtension As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AddArchivoPersona", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AddArchivoPersonaResponse")>  _
        Function empresa_AddArchivoPersonaAsync(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String, ByVal isNumero As String, ByVal isFecha As Date, ByVal isUbicacion As String, ByVal isNinterno As String, ByVal isExtension As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AdicionarReferencia", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AdicionarReferenciaResponse")>  _
        Function empresa_AdicionarReferencia(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isNombreUsuario As String, ByVal isIdUsuarioRef As String, ByVal isCelUsuario As String, ByVal isNombre As String, ByVal isObsv1 As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AdicionarReferencia", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AdicionarReferenciaResponse")>  _
        Function empresa_AdicionarReferenciaAsync(ByVal isIdLorrinix As String, ByVal isIdUsuario As String, ByVal isNombreUsuario As String, ByVal isIdUsuarioRef As String, ByVal isCelUsuario As String, ByVal isNombre As String, ByVal isObsv1 As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_UpdTipoUsuariov2", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_UpdTipoUsuariov2Response")>  _
        Function empresa_UpdTipoUsuariov2(ByVal isIdLorrinix As String, ByVal isTipo As String, ByVal isIdUsuario As String, ByVal isPerfil As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_UpdTipoUsuariov2", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_UpdTipoUsuariov2Response")>  _
        Function empresa_UpdTipoUsuariov2Async(ByVal isIdLorrinix As String, ByVal isTipo As String, ByVal isIdUsuario As String, ByVal isPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AdicionarReferenciaPersona", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AdicionarReferenciaPersonaResponse")>  _
        Function empresa_AdicionarReferenciaPersona(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNombreUsuario As String, ByVal isIdUsuarioRef As String, ByVal isCelUsuario As String, ByVal isNombre As String, ByVal isObsv1 As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVLorrinix/empresa_AdicionarReferenciaPersona", ReplyAction:="http://tempuri.org/ISRVLorrinix/empresa_AdicionarReferenciaPersonaResponse")>  _
        Function empresa_AdicionarReferenciaPersonaAsync(ByVal isIdLorrinix As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNombreUsuario As String, ByVal isIdUsuarioRef As String, ByVal isCelUsuario As String, ByVal isNombre As String, ByVal isObsv1 As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
    End Interface
End Namespace
