namespace M3.WSMasteredi {
    using M3.WSTimbrado;
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class TimbradoCFDServiceExternalSoapClient : System.ServiceModel.ClientBase<TimbradoCFDServiceExternalSoap>, TimbradoCFDServiceExternalSoap {
        
        public TimbradoCFDServiceExternalSoapClient() {
        }
        
        public TimbradoCFDServiceExternalSoapClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public TimbradoCFDServiceExternalSoapClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public TimbradoCFDServiceExternalSoapClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public TimbradoCFDServiceExternalSoapClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        EnviarXmlCancelacionCFDIUsrResponse TimbradoCFDServiceExternalSoap.EnviarXmlCancelacionCFDIUsr(EnviarXmlCancelacionCFDIUsrRequest request) {
            return base.Channel.EnviarXmlCancelacionCFDIUsr(request);
        }
        
        public string EnviarXmlCancelacionCFDIUsr(byte[] xmlCancelacion, string strUser, string strPwd) {
            EnviarXmlCancelacionCFDIUsrRequest inValue = new EnviarXmlCancelacionCFDIUsrRequest();
            inValue.Body = new EnviarXmlCancelacionCFDIUsrRequestBody();
            inValue.Body.xmlCancelacion = xmlCancelacion;
            inValue.Body.strUser = strUser;
            inValue.Body.strPwd = strPwd;
            EnviarXmlCancelacionCFDIUsrResponse retVal = ((TimbradoCFDServiceExternalSoap)(this)).EnviarXmlCancelacionCFDIUsr(inValue);
            return retVal.Body.EnviarXmlCancelacionCFDIUsrResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<EnviarXmlCancelacionCFDIUsrResponse> TimbradoCFDServiceExternalSoap.EnviarXmlCancelacionCFDIUsrAsync(EnviarXmlCancelacionCFDIUsrRequest request) {
            return base.Channel.EnviarXmlCancelacionCFDIUsrAsync(request);
        }
        
        public System.Threading.Tasks.Task<EnviarXmlCancelacionCFDIUsrResponse> EnviarXmlCancelacionCFDIUsrAsync(byte[] xmlCancelacion, string strUser, string strPwd) {
            EnviarXmlCancelacionCFDIUsrRequest inValue = new EnviarXmlCancelacionCFDIUsrRequest();
            inValue.Body = new EnviarXmlCancelacionCFDIUsrRequestBody();
            inValue.Body.xmlCancelacion = xmlCancelacion;
            inValue.Body.strUser = strUser;
            inValue.Body.strPwd = strPwd;
            return ((TimbradoCFDServiceExternalSoap)(this)).EnviarXmlCancelacionCFDIUsrAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ConsultaCancelacionCFDIUsrResponse TimbradoCFDServiceExternalSoap.ConsultaCancelacionCFDIUsr(ConsultaCancelacionCFDIUsrRequest request) {
            return base.Channel.ConsultaCancelacionCFDIUsr(request);
        }
        
        public string ConsultaCancelacionCFDIUsr(ArrayOfString UUIDs, string strUser, string strPwd) {
            ConsultaCancelacionCFDIUsrRequest inValue = new ConsultaCancelacionCFDIUsrRequest();
            inValue.Body = new ConsultaCancelacionCFDIUsrRequestBody();
            inValue.Body.UUIDs = UUIDs;
            inValue.Body.strUser = strUser;
            inValue.Body.strPwd = strPwd;
            ConsultaCancelacionCFDIUsrResponse retVal = ((TimbradoCFDServiceExternalSoap)(this)).ConsultaCancelacionCFDIUsr(inValue);
            return retVal.Body.ConsultaCancelacionCFDIUsrResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ConsultaCancelacionCFDIUsrResponse> TimbradoCFDServiceExternalSoap.ConsultaCancelacionCFDIUsrAsync(ConsultaCancelacionCFDIUsrRequest request) {
            return base.Channel.ConsultaCancelacionCFDIUsrAsync(request);
        }
        
        public System.Threading.Tasks.Task<ConsultaCancelacionCFDIUsrResponse> ConsultaCancelacionCFDIUsrAsync(ArrayOfString UUIDs, string strUser, string strPwd) {
            ConsultaCancelacionCFDIUsrRequest inValue = new ConsultaCancelacionCFDIUsrRequest();
            inValue.Body = new ConsultaCancelacionCFDIUsrRequestBody();
            inValue.Body.UUIDs = UUIDs;
            inValue.Body.strUser = strUser;
            inValue.Body.strPwd = strPwd;
            return ((TimbradoCFDServiceExternalSoap)(this)).ConsultaCancelacionCFDIUsrAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        TimbradoCFDStrXMLResponse TimbradoCFDServiceExternalSoap.TimbradoCFDStrXML(TimbradoCFDStrXMLRequest request) {
            return base.Channel.TimbradoCFDStrXML(request);
        }
        
        public string TimbradoCFDStrXML(string strXML, string strUser, string strPass) {
            TimbradoCFDStrXMLRequest inValue = new TimbradoCFDStrXMLRequest();
            inValue.Body = new TimbradoCFDStrXMLRequestBody();
            inValue.Body.strXML = strXML;
            inValue.Body.strUser = strUser;
            inValue.Body.strPass = strPass;
            TimbradoCFDStrXMLResponse retVal = ((TimbradoCFDServiceExternalSoap)(this)).TimbradoCFDStrXML(inValue);
            return retVal.Body.TimbradoCFDStrXMLResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<TimbradoCFDStrXMLResponse> TimbradoCFDServiceExternalSoap.TimbradoCFDStrXMLAsync(TimbradoCFDStrXMLRequest request) {
            return base.Channel.TimbradoCFDStrXMLAsync(request);
        }
        
        public System.Threading.Tasks.Task<TimbradoCFDStrXMLResponse> TimbradoCFDStrXMLAsync(string strXML, string strUser, string strPass) {
            TimbradoCFDStrXMLRequest inValue = new TimbradoCFDStrXMLRequest();
            inValue.Body = new TimbradoCFDStrXMLRequestBody();
            inValue.Body.strXML = strXML;
            inValue.Body.strUser = strUser;
            inValue.Body.strPass = strPass;
            return ((TimbradoCFDServiceExternalSoap)(this)).TimbradoCFDStrXMLAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetEstatuUserResponse TimbradoCFDServiceExternalSoap.GetEstatuUser(GetEstatuUserRequest request) {
            return base.Channel.GetEstatuUser(request);
        }
        
        public string GetEstatuUser(string strUser, string strPass) {
            GetEstatuUserRequest inValue = new GetEstatuUserRequest();
            inValue.Body = new GetEstatuUserRequestBody();
            inValue.Body.strUser = strUser;
            inValue.Body.strPass = strPass;
            GetEstatuUserResponse retVal = ((TimbradoCFDServiceExternalSoap)(this)).GetEstatuUser(inValue);
            return retVal.Body.GetEstatuUserResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<GetEstatuUserResponse> TimbradoCFDServiceExternalSoap.GetEstatuUserAsync(GetEstatuUserRequest request) {
            return base.Channel.GetEstatuUserAsync(request);
        }
        
        public System.Threading.Tasks.Task<GetEstatuUserResponse> GetEstatuUserAsync(string strUser, string strPass) {
            GetEstatuUserRequest inValue = new GetEstatuUserRequest();
            inValue.Body = new GetEstatuUserRequestBody();
            inValue.Body.strUser = strUser;
            inValue.Body.strPass = strPass;
            return ((TimbradoCFDServiceExternalSoap)(this)).GetEstatuUserAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        TimbradoCFDStrResponse TimbradoCFDServiceExternalSoap.TimbradoCFDStr(TimbradoCFDStrRequest request) {
            return base.Channel.TimbradoCFDStr(request);
        }
        
        public string TimbradoCFDStr(string strXML, string strUser, string strPass) {
            TimbradoCFDStrRequest inValue = new TimbradoCFDStrRequest();
            inValue.Body = new TimbradoCFDStrRequestBody();
            inValue.Body.strXML = strXML;
            inValue.Body.strUser = strUser;
            inValue.Body.strPass = strPass;
            TimbradoCFDStrResponse retVal = ((TimbradoCFDServiceExternalSoap)(this)).TimbradoCFDStr(inValue);
            return retVal.Body.TimbradoCFDStrResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<TimbradoCFDStrResponse> TimbradoCFDServiceExternalSoap.TimbradoCFDStrAsync(TimbradoCFDStrRequest request) {
            return base.Channel.TimbradoCFDStrAsync(request);
        }
        
        public System.Threading.Tasks.Task<TimbradoCFDStrResponse> TimbradoCFDStrAsync(string strXML, string strUser, string strPass) {
            TimbradoCFDStrRequest inValue = new TimbradoCFDStrRequest();
            inValue.Body = new TimbradoCFDStrRequestBody();
            inValue.Body.strXML = strXML;
            inValue.Body.strUser = strUser;
            inValue.Body.strPass = strPass;
            return ((TimbradoCFDServiceExternalSoap)(this)).TimbradoCFDStrAsync(inValue);
        }
    }
}
