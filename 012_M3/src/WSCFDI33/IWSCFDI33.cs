namespace M3.WSCFDI33 {
    using System;
    using System.ServiceModel;
    using System.Threading.Tasks;


    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName = "WSCFDI33.IWSCFDI33")]
    public interface IWSCFDI33 {
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/TimbrarCFDI", ReplyAction = "http://tempuri.org/IWSCFDI33/TimbrarCFDIResponse")]
        RespuestaTFD33 TimbrarCFDI(string usuario, string password, string cadenaXML, string referencia);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/TimbrarCFDI", ReplyAction = "http://tempuri.org/IWSCFDI33/TimbrarCFDIResponse")]
        System.Threading.Tasks.Task<RespuestaTFD33> TimbrarCFDIAsync(string usuario, string password, string cadenaXML, string referencia);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/CancelarCFDI", ReplyAction = "http://tempuri.org/IWSCFDI33/CancelarCFDIResponse")]
        RespuestaCancelacion CancelarCFDI(string usuario, string password, string rFCEmisor, string[] listaCFDI, string clavePrivada_Base64, string passwordClavePrivada);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/CancelarCFDI", ReplyAction = "http://tempuri.org/IWSCFDI33/CancelarCFDIResponse")]
        System.Threading.Tasks.Task<RespuestaCancelacion> CancelarCFDIAsync(string usuario, string password, string rFCEmisor, string[] listaCFDI, string clavePrivada_Base64, string passwordClavePrivada);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/CancelacionAsincrona", ReplyAction = "http://tempuri.org/IWSCFDI33/CancelacionAsincronaResponse")]
        RespuestaCancelacionAsincrona CancelacionAsincrona(string usuario, string password, string rFCEmisor, string[] listaCFDI, string clavePrivada_Base64, string passwordClavePrivada);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/CancelacionAsincrona", ReplyAction = "http://tempuri.org/IWSCFDI33/CancelacionAsincronaResponse")]
        System.Threading.Tasks.Task<RespuestaCancelacionAsincrona> CancelacionAsincronaAsync(string usuario, string password, string rFCEmisor, string[] listaCFDI, string clavePrivada_Base64, string passwordClavePrivada);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/EstatusCancelacionAsincrona", ReplyAction = "http://tempuri.org/IWSCFDI33/EstatusCancelacionAsincronaResponse")]
        RespuestaEstatusCancelacionAsincrona EstatusCancelacionAsincrona(string usuario, string password, string referencia);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/EstatusCancelacionAsincrona", ReplyAction = "http://tempuri.org/IWSCFDI33/EstatusCancelacionAsincronaResponse")]
        System.Threading.Tasks.Task<RespuestaEstatusCancelacionAsincrona> EstatusCancelacionAsincronaAsync(string usuario, string password, string referencia);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ObtenerPDF", ReplyAction = "http://tempuri.org/IWSCFDI33/ObtenerPDFResponse")]
        RespuestaTFD33 ObtenerPDF(string usuario, string password, string uUID, string LogoBase64);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ObtenerPDF", ReplyAction = "http://tempuri.org/IWSCFDI33/ObtenerPDFResponse")]
        System.Threading.Tasks.Task<RespuestaTFD33> ObtenerPDFAsync(string usuario, string password, string uUID, string LogoBase64);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ObtenerAcuseEnvio", ReplyAction = "http://tempuri.org/IWSCFDI33/ObtenerAcuseEnvioResponse")]
        RespuestaTFD33 ObtenerAcuseEnvio(string usuario, string password, string uUID);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ObtenerAcuseEnvio", ReplyAction = "http://tempuri.org/IWSCFDI33/ObtenerAcuseEnvioResponse")]
        System.Threading.Tasks.Task<RespuestaTFD33> ObtenerAcuseEnvioAsync(string usuario, string password, string uUID);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ObtenerAcuseCancelacion", ReplyAction = "http://tempuri.org/IWSCFDI33/ObtenerAcuseCancelacionResponse")]
        RespuestaTFD33 ObtenerAcuseCancelacion(string usuario, string password, string uUID);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ObtenerAcuseCancelacion", ReplyAction = "http://tempuri.org/IWSCFDI33/ObtenerAcuseCancelacionResponse")]
        System.Threading.Tasks.Task<RespuestaTFD33> ObtenerAcuseCancelacionAsync(string usuario, string password, string uUID);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/CambiarPassword", ReplyAction = "http://tempuri.org/IWSCFDI33/CambiarPasswordResponse")]
        RespuestaTFD33 CambiarPassword(string usuario, string passwordActual, string passwordNuevo);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/CambiarPassword", ReplyAction = "http://tempuri.org/IWSCFDI33/CambiarPasswordResponse")]
        System.Threading.Tasks.Task<RespuestaTFD33> CambiarPasswordAsync(string usuario, string passwordActual, string passwordNuevo);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ConsultarComplementoTimbre", ReplyAction = "http://tempuri.org/IWSCFDI33/ConsultarComplementoTimbreResponse")]
        RespuestaTFD33 ConsultarComplementoTimbre(string usuario, string password, string uUID);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ConsultarComplementoTimbre", ReplyAction = "http://tempuri.org/IWSCFDI33/ConsultarComplementoTimbreResponse")]
        System.Threading.Tasks.Task<RespuestaTFD33> ConsultarComplementoTimbreAsync(string usuario, string password, string uUID);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ConsultarTimbrePorReferencia", ReplyAction = "http://tempuri.org/IWSCFDI33/ConsultarTimbrePorReferenciaResponse")]
        RespuestaTFD33 ConsultarTimbrePorReferencia(string usuario, string password, string referencia);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ConsultarTimbrePorReferencia", ReplyAction = "http://tempuri.org/IWSCFDI33/ConsultarTimbrePorReferenciaResponse")]
        System.Threading.Tasks.Task<RespuestaTFD33> ConsultarTimbrePorReferenciaAsync(string usuario, string password, string referencia);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ConsultarTimbrePorSello", ReplyAction = "http://tempuri.org/IWSCFDI33/ConsultarTimbrePorSelloResponse")]
        RespuestaTFD33 ConsultarTimbrePorSello(string usuario, string password, string sello);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ConsultarTimbrePorSello", ReplyAction = "http://tempuri.org/IWSCFDI33/ConsultarTimbrePorSelloResponse")]
        System.Threading.Tasks.Task<RespuestaTFD33> ConsultarTimbrePorSelloAsync(string usuario, string password, string sello);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ConsultarCreditos", ReplyAction = "http://tempuri.org/IWSCFDI33/ConsultarCreditosResponse")]
        RespuestaCreditos ConsultarCreditos(string usuario, string password);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ConsultarCreditos", ReplyAction = "http://tempuri.org/IWSCFDI33/ConsultarCreditosResponse")]
        System.Threading.Tasks.Task<RespuestaCreditos> ConsultarCreditosAsync(string usuario, string password);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ConsultarComprobantes", ReplyAction = "http://tempuri.org/IWSCFDI33/ConsultarComprobantesResponse")]
        RespuestaReporte ConsultarComprobantes(string usuario, string password, System.DateTime fechaInicial, System.DateTime fechaFinal, int filaInicial);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ConsultarComprobantes", ReplyAction = "http://tempuri.org/IWSCFDI33/ConsultarComprobantesResponse")]
        System.Threading.Tasks.Task<RespuestaReporte> ConsultarComprobantesAsync(string usuario, string password, System.DateTime fechaInicial, System.DateTime fechaFinal, int filaInicial);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ValidarRFC", ReplyAction = "http://tempuri.org/IWSCFDI33/ValidarRFCResponse")]
        RespuestaValidacionRFC ValidarRFC(string usuario, string password, string rfc);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ValidarRFC", ReplyAction = "http://tempuri.org/IWSCFDI33/ValidarRFCResponse")]
        System.Threading.Tasks.Task<RespuestaValidacionRFC> ValidarRFCAsync(string usuario, string password, string rfc);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ObtenerPeticionesPendientesCancelacion", ReplyAction = "http://tempuri.org/IWSCFDI33/ObtenerPeticionesPendientesCancelacionResponse")]
        RespuestaPeticionesPendientes ObtenerPeticionesPendientesCancelacion(string usuario, string password, string rFCReceptor);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ObtenerPeticionesPendientesCancelacion", ReplyAction = "http://tempuri.org/IWSCFDI33/ObtenerPeticionesPendientesCancelacionResponse")]
        System.Threading.Tasks.Task<RespuestaPeticionesPendientes> ObtenerPeticionesPendientesCancelacionAsync(string usuario, string password, string rFCReceptor);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ProcesarAceptacionRechazo", ReplyAction = "http://tempuri.org/IWSCFDI33/ProcesarAceptacionRechazoResponse")]
        RespuestaAceptacionRechazo ProcesarAceptacionRechazo(string usuario, string password, string rFCReceptor, UUIDProcesarRespuesta[] uUIDs, string clavePrivada_Base64, string passwordClavePrivada);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ProcesarAceptacionRechazo", ReplyAction = "http://tempuri.org/IWSCFDI33/ProcesarAceptacionRechazoResponse")]
        System.Threading.Tasks.Task<RespuestaAceptacionRechazo> ProcesarAceptacionRechazoAsync(string usuario, string password, string rFCReceptor, UUIDProcesarRespuesta[] uUIDs, string clavePrivada_Base64, string passwordClavePrivada);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/CancelarCFDIConValidacion", ReplyAction = "http://tempuri.org/IWSCFDI33/CancelarCFDIConValidacionResponse")]
        RespuestaCancelacion CancelarCFDIConValidacion(string usuario, string password, string rFCEmisor, DetalleCFDICancelacion[] listaCFDI, string clavePrivada_Base64, string passwordClavePrivada);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/CancelarCFDIConValidacion", ReplyAction = "http://tempuri.org/IWSCFDI33/CancelarCFDIConValidacionResponse")]
        System.Threading.Tasks.Task<RespuestaCancelacion> CancelarCFDIConValidacionAsync(string usuario, string password, string rFCEmisor, DetalleCFDICancelacion[] listaCFDI, string clavePrivada_Base64, string passwordClavePrivada);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ConsultarComprobantesRelacionados", ReplyAction = "http://tempuri.org/IWSCFDI33/ConsultarComprobantesRelacionadosResponse")]
        RespuestaRelacionados ConsultarComprobantesRelacionados(string usuario, string password, string UUID, string RFCReceptor, string pfxReceptorBase64, string passwdPfx);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://tempuri.org/IWSCFDI33/ConsultarComprobantesRelacionados", ReplyAction = "http://tempuri.org/IWSCFDI33/ConsultarComprobantesRelacionadosResponse")]
        System.Threading.Tasks.Task<RespuestaRelacionados> ConsultarComprobantesRelacionadosAsync(string usuario, string password, string UUID, string RFCReceptor, string pfxReceptorBase64, string passwdPfx);
    }
}
