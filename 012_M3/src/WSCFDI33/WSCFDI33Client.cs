namespace M3.WSCFDI33
{
    using System.ServiceModel;
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class WSCFDI33Client : System.ServiceModel.ClientBase<IWSCFDI33>, IWSCFDI33 {
        
        public WSCFDI33Client() {
        }
        
        public WSCFDI33Client(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public WSCFDI33Client(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public WSCFDI33Client(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public WSCFDI33Client(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public M3.WSCFDI33.RespuestaTFD33 TimbrarCFDI(string usuario, string password, string cadenaXML, string referencia) {
            return base.Channel.TimbrarCFDI(usuario, password, cadenaXML, referencia);
        }
        
        public System.Threading.Tasks.Task<M3.WSCFDI33.RespuestaTFD33> TimbrarCFDIAsync(string usuario, string password, string cadenaXML, string referencia) {
            return base.Channel.TimbrarCFDIAsync(usuario, password, cadenaXML, referencia);
        }
        
        public M3.WSCFDI33.RespuestaCancelacion CancelarCFDI(string usuario, string password, string rFCEmisor, string[] listaCFDI, string clavePrivada_Base64, string passwordClavePrivada) {
            return base.Channel.CancelarCFDI(usuario, password, rFCEmisor, listaCFDI, clavePrivada_Base64, passwordClavePrivada);
        }
        
        public System.Threading.Tasks.Task<M3.WSCFDI33.RespuestaCancelacion> CancelarCFDIAsync(string usuario, string password, string rFCEmisor, string[] listaCFDI, string clavePrivada_Base64, string passwordClavePrivada) {
            return base.Channel.CancelarCFDIAsync(usuario, password, rFCEmisor, listaCFDI, clavePrivada_Base64, passwordClavePrivada);
        }
        
        public M3.WSCFDI33.RespuestaCancelacionAsincrona CancelacionAsincrona(string usuario, string password, string rFCEmisor, string[] listaCFDI, string clavePrivada_Base64, string passwordClavePrivada) {
            return base.Channel.CancelacionAsincrona(usuario, password, rFCEmisor, listaCFDI, clavePrivada_Base64, passwordClavePrivada);
        }
        
        public System.Threading.Tasks.Task<M3.WSCFDI33.RespuestaCancelacionAsincrona> CancelacionAsincronaAsync(string usuario, string password, string rFCEmisor, string[] listaCFDI, string clavePrivada_Base64, string passwordClavePrivada) {
            return base.Channel.CancelacionAsincronaAsync(usuario, password, rFCEmisor, listaCFDI, clavePrivada_Base64, passwordClavePrivada);
        }
        
        public M3.WSCFDI33.RespuestaEstatusCancelacionAsincrona EstatusCancelacionAsincrona(string usuario, string password, string referencia) {
            return base.Channel.EstatusCancelacionAsincrona(usuario, password, referencia);
        }
        
        public System.Threading.Tasks.Task<M3.WSCFDI33.RespuestaEstatusCancelacionAsincrona> EstatusCancelacionAsincronaAsync(string usuario, string password, string referencia) {
            return base.Channel.EstatusCancelacionAsincronaAsync(usuario, password, referencia);
        }
        
        public M3.WSCFDI33.RespuestaTFD33 ObtenerPDF(string usuario, string password, string uUID, string LogoBase64) {
            return base.Channel.ObtenerPDF(usuario, password, uUID, LogoBase64);
        }
        
        public System.Threading.Tasks.Task<M3.WSCFDI33.RespuestaTFD33> ObtenerPDFAsync(string usuario, string password, string uUID, string LogoBase64) {
            return base.Channel.ObtenerPDFAsync(usuario, password, uUID, LogoBase64);
        }
        
        public M3.WSCFDI33.RespuestaTFD33 ObtenerAcuseEnvio(string usuario, string password, string uUID) {
            return base.Channel.ObtenerAcuseEnvio(usuario, password, uUID);
        }
        
        public System.Threading.Tasks.Task<M3.WSCFDI33.RespuestaTFD33> ObtenerAcuseEnvioAsync(string usuario, string password, string uUID) {
            return base.Channel.ObtenerAcuseEnvioAsync(usuario, password, uUID);
        }
        
        public M3.WSCFDI33.RespuestaTFD33 ObtenerAcuseCancelacion(string usuario, string password, string uUID) {
            return base.Channel.ObtenerAcuseCancelacion(usuario, password, uUID);
        }
        
        public System.Threading.Tasks.Task<M3.WSCFDI33.RespuestaTFD33> ObtenerAcuseCancelacionAsync(string usuario, string password, string uUID) {
            return base.Channel.ObtenerAcuseCancelacionAsync(usuario, password, uUID);
        }
        
        public M3.WSCFDI33.RespuestaTFD33 CambiarPassword(string usuario, string passwordActual, string passwordNuevo) {
            return base.Channel.CambiarPassword(usuario, passwordActual, passwordNuevo);
        }
        
        public System.Threading.Tasks.Task<M3.WSCFDI33.RespuestaTFD33> CambiarPasswordAsync(string usuario, string passwordActual, string passwordNuevo) {
            return base.Channel.CambiarPasswordAsync(usuario, passwordActual, passwordNuevo);
        }
        
        public M3.WSCFDI33.RespuestaTFD33 ConsultarComplementoTimbre(string usuario, string password, string uUID) {
            return base.Channel.ConsultarComplementoTimbre(usuario, password, uUID);
        }
        
        public System.Threading.Tasks.Task<M3.WSCFDI33.RespuestaTFD33> ConsultarComplementoTimbreAsync(string usuario, string password, string uUID) {
            return base.Channel.ConsultarComplementoTimbreAsync(usuario, password, uUID);
        }
        
        public M3.WSCFDI33.RespuestaTFD33 ConsultarTimbrePorReferencia(string usuario, string password, string referencia) {
            return base.Channel.ConsultarTimbrePorReferencia(usuario, password, referencia);
        }
        
        public System.Threading.Tasks.Task<M3.WSCFDI33.RespuestaTFD33> ConsultarTimbrePorReferenciaAsync(string usuario, string password, string referencia) {
            return base.Channel.ConsultarTimbrePorReferenciaAsync(usuario, password, referencia);
        }
        
        public M3.WSCFDI33.RespuestaTFD33 ConsultarTimbrePorSello(string usuario, string password, string sello) {
            return base.Channel.ConsultarTimbrePorSello(usuario, password, sello);
        }
        
        public System.Threading.Tasks.Task<M3.WSCFDI33.RespuestaTFD33> ConsultarTimbrePorSelloAsync(string usuario, string password, string sello) {
            return base.Channel.ConsultarTimbrePorSelloAsync(usuario, password, sello);
        }
        
        public M3.WSCFDI33.RespuestaCreditos ConsultarCreditos(string usuario, string password) {
            return base.Channel.ConsultarCreditos(usuario, password);
        }
        
        public System.Threading.Tasks.Task<M3.WSCFDI33.RespuestaCreditos> ConsultarCreditosAsync(string usuario, string password) {
            return base.Channel.ConsultarCreditosAsync(usuario, password);
        }
        
        public M3.WSCFDI33.RespuestaReporte ConsultarComprobantes(string usuario, string password, System.DateTime fechaInicial, System.DateTime fechaFinal, int filaInicial) {
            return base.Channel.ConsultarComprobantes(usuario, password, fechaInicial, fechaFinal, filaInicial);
        }
        
        public System.Threading.Tasks.Task<M3.WSCFDI33.RespuestaReporte> ConsultarComprobantesAsync(string usuario, string password, System.DateTime fechaInicial, System.DateTime fechaFinal, int filaInicial) {
            return base.Channel.ConsultarComprobantesAsync(usuario, password, fechaInicial, fechaFinal, filaInicial);
        }
        
        public M3.WSCFDI33.RespuestaValidacionRFC ValidarRFC(string usuario, string password, string rfc) {
            return base.Channel.ValidarRFC(usuario, password, rfc);
        }
        
        public System.Threading.Tasks.Task<M3.WSCFDI33.RespuestaValidacionRFC> ValidarRFCAsync(string usuario, string password, string rfc) {
            return base.Channel.ValidarRFCAsync(usuario, password, rfc);
        }
        
        public M3.WSCFDI33.RespuestaPeticionesPendientes ObtenerPeticionesPendientesCancelacion(string usuario, string password, string rFCReceptor) {
            return base.Channel.ObtenerPeticionesPendientesCancelacion(usuario, password, rFCReceptor);
        }
        
        public System.Threading.Tasks.Task<M3.WSCFDI33.RespuestaPeticionesPendientes> ObtenerPeticionesPendientesCancelacionAsync(string usuario, string password, string rFCReceptor) {
            return base.Channel.ObtenerPeticionesPendientesCancelacionAsync(usuario, password, rFCReceptor);
        }
        
        public M3.WSCFDI33.RespuestaAceptacionRechazo ProcesarAceptacionRechazo(string usuario, string password, string rFCReceptor, M3.WSCFDI33.UUIDProcesarRespuesta[] uUIDs, string clavePrivada_Base64, string passwordClavePrivada) {
            return base.Channel.ProcesarAceptacionRechazo(usuario, password, rFCReceptor, uUIDs, clavePrivada_Base64, passwordClavePrivada);
        }
        
        public System.Threading.Tasks.Task<M3.WSCFDI33.RespuestaAceptacionRechazo> ProcesarAceptacionRechazoAsync(string usuario, string password, string rFCReceptor, M3.WSCFDI33.UUIDProcesarRespuesta[] uUIDs, string clavePrivada_Base64, string passwordClavePrivada) {
            return base.Channel.ProcesarAceptacionRechazoAsync(usuario, password, rFCReceptor, uUIDs, clavePrivada_Base64, passwordClavePrivada);
        }
        
        public M3.WSCFDI33.RespuestaCancelacion CancelarCFDIConValidacion(string usuario, string password, string rFCEmisor, M3.WSCFDI33.DetalleCFDICancelacion[] listaCFDI, string clavePrivada_Base64, string passwordClavePrivada) {
            return base.Channel.CancelarCFDIConValidacion(usuario, password, rFCEmisor, listaCFDI, clavePrivada_Base64, passwordClavePrivada);
        }
        
        public System.Threading.Tasks.Task<M3.WSCFDI33.RespuestaCancelacion> CancelarCFDIConValidacionAsync(string usuario, string password, string rFCEmisor, M3.WSCFDI33.DetalleCFDICancelacion[] listaCFDI, string clavePrivada_Base64, string passwordClavePrivada) {
            return base.Channel.CancelarCFDIConValidacionAsync(usuario, password, rFCEmisor, listaCFDI, clavePrivada_Base64, passwordClavePrivada);
        }
        
        public M3.WSCFDI33.RespuestaRelacionados ConsultarComprobantesRelacionados(string usuario, string password, string UUID, string RFCReceptor, string pfxReceptorBase64, string passwdPfx) {
            return base.Channel.ConsultarComprobantesRelacionados(usuario, password, UUID, RFCReceptor, pfxReceptorBase64, passwdPfx);
        }
        
        public System.Threading.Tasks.Task<M3.WSCFDI33.RespuestaRelacionados> ConsultarComprobantesRelacionadosAsync(string usuario, string password, string UUID, string RFCReceptor, string pfxReceptorBase64, string passwdPfx) {
            return base.Channel.ConsultarComprobantesRelacionadosAsync(usuario, password, UUID, RFCReceptor, pfxReceptorBase64, passwdPfx);
        }
    }
}
