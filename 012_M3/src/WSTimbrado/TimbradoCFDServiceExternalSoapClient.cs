namespace M3.WSTimbrado {
    [System.Diagnostics.DebuggerStepThrough()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class TimbradoCFDServiceExternalSoapClient : System.ServiceModel.ClientBase<M3.WSTimbrado.TimbradoCFDServiceExternalSoap>, M3.WSTimbrado.TimbradoCFDServiceExternalSoap {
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
        M3.WSTimbrado.EnviarXmlCancelacionCFDIUsrResponse M3.WSTimbrado.TimbradoCFDServiceExternalSoap.EnviarXmlCancelacionCFDIUsr(M3.WSTimbrado.EnviarXmlCancelacionCFDIUsrRequest request) {
            return base.Channel.EnviarXmlCancelacionCFDIUsr(request);
        }
        
        public string EnviarXmlCancelacionCFDIUsr(byte[] xmlCancelacion, string strUser, string strPwd) {
            M3.WSTimbrado.EnviarXmlCancelacionCFDIUsrRequest inValue = new M3.WSTimbrado.EnviarXmlCancelacionCFDIUsrRequest();
            inValue.Body = new M3.WSTimbrado.EnviarXmlCancelacionCFDIUsrRequestBody();
            inValue.Body.xmlCancelacion = xmlCancelacion;
            inValue.Body.strUser = strUser;
            inValue.Body.strPwd = strPwd;
            M3.WSTimbrado.EnviarXmlCancelacionCFDIUsrResponse retVal = ((M3.WSTimbrado.TimbradoCFDServiceExternalSoap)(this)).EnviarXmlCancelacionCFDIUsr(inValue);
            return retVal.Body.EnviarXmlCancelacionCFDIUsrResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<M3.WSTimbrado.EnviarXmlCancelacionCFDIUsrResponse> M3.WSTimbrado.TimbradoCFDServiceExternalSoap.EnviarXmlCancelacionCFDIUsrAsync(M3.WSTimbrado.EnviarXmlCancelacionCFDIUsrRequest request) {
            return base.Channel.EnviarXmlCancelacionCFDIUsrAsync(request);
        }
        
        public System.Threading.Tasks.Task<M3.WSTimbrado.EnviarXmlCancelacionCFDIUsrResponse> EnviarXmlCancelacionCFDIUsrAsync(byte[] xmlCancelacion, string strUser, string strPwd) {
            M3.WSTimbrado.EnviarXmlCancelacionCFDIUsrRequest inValue = new M3.WSTimbrado.EnviarXmlCancelacionCFDIUsrRequest();
            inValue.Body = new M3.WSTimbrado.EnviarXmlCancelacionCFDIUsrRequestBody();
            inValue.Body.xmlCancelacion = xmlCancelacion;
            inValue.Body.strUser = strUser;
            inValue.Body.strPwd = strPwd;
            return ((M3.WSTimbrado.TimbradoCFDServiceExternalSoap)(this)).EnviarXmlCancelacionCFDIUsrAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        M3.WSTimbrado.ConsultaCancelacionCFDIUsrResponse M3.WSTimbrado.TimbradoCFDServiceExternalSoap.ConsultaCancelacionCFDIUsr(M3.WSTimbrado.ConsultaCancelacionCFDIUsrRequest request) {
            return base.Channel.ConsultaCancelacionCFDIUsr(request);
        }
        
        public string ConsultaCancelacionCFDIUsr(M3.WSTimbrado.ArrayOfString UUIDs, string strUser, string strPwd) {
            M3.WSTimbrado.ConsultaCancelacionCFDIUsrRequest inValue = new M3.WSTimbrado.ConsultaCancelacionCFDIUsrRequest();
            inValue.Body = new M3.WSTimbrado.ConsultaCancelacionCFDIUsrRequestBody();
            inValue.Body.UUIDs = UUIDs;
            inValue.Body.strUser = strUser;
            inValue.Body.strPwd = strPwd;
            M3.WSTimbrado.ConsultaCancelacionCFDIUsrResponse retVal = ((M3.WSTimbrado.TimbradoCFDServiceExternalSoap)(this)).ConsultaCancelacionCFDIUsr(inValue);
            return retVal.Body.ConsultaCancelacionCFDIUsrResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<M3.WSTimbrado.ConsultaCancelacionCFDIUsrResponse> M3.WSTimbrado.TimbradoCFDServiceExternalSoap.ConsultaCancelacionCFDIUsrAsync(M3.WSTimbrado.ConsultaCancelacionCFDIUsrRequest request) {
            return base.Channel.ConsultaCancelacionCFDIUsrAsync(request);
        }
        
        public System.Threading.Tasks.Task<M3.WSTimbrado.ConsultaCancelacionCFDIUsrResponse> ConsultaCancelacionCFDIUsrAsync(M3.WSTimbrado.ArrayOfString UUIDs, string strUser, string strPwd) {
            M3.WSTimbrado.ConsultaCancelacionCFDIUsrRequest inValue = new M3.WSTimbrado.ConsultaCancelacionCFDIUsrRequest();
            inValue.Body = new M3.WSTimbrado.ConsultaCancelacionCFDIUsrRequestBody();
            inValue.Body.UUIDs = UUIDs;
            inValue.Body.strUser = strUser;
            inValue.Body.strPwd = strPwd;
            return ((M3.WSTimbrado.TimbradoCFDServiceExternalSoap)(this)).ConsultaCancelacionCFDIUsrAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        M3.WSTimbrado.TimbradoCFDStrXMLResponse M3.WSTimbrado.TimbradoCFDServiceExternalSoap.TimbradoCFDStrXML(M3.WSTimbrado.TimbradoCFDStrXMLRequest request) {
            return base.Channel.TimbradoCFDStrXML(request);
        }
        
        public string TimbradoCFDStrXML(string strXML, string strUser, string strPass) {
            M3.WSTimbrado.TimbradoCFDStrXMLRequest inValue = new M3.WSTimbrado.TimbradoCFDStrXMLRequest();
            inValue.Body = new M3.WSTimbrado.TimbradoCFDStrXMLRequestBody();
            inValue.Body.strXML = strXML;
            inValue.Body.strUser = strUser;
            inValue.Body.strPass = strPass;
            M3.WSTimbrado.TimbradoCFDStrXMLResponse retVal = ((M3.WSTimbrado.TimbradoCFDServiceExternalSoap)(this)).TimbradoCFDStrXML(inValue);
            return retVal.Body.TimbradoCFDStrXMLResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<M3.WSTimbrado.TimbradoCFDStrXMLResponse> M3.WSTimbrado.TimbradoCFDServiceExternalSoap.TimbradoCFDStrXMLAsync(M3.WSTimbrado.TimbradoCFDStrXMLRequest request) {
            return base.Channel.TimbradoCFDStrXMLAsync(request);
        }
        
        public System.Threading.Tasks.Task<M3.WSTimbrado.TimbradoCFDStrXMLResponse> TimbradoCFDStrXMLAsync(string strXML, string strUser, string strPass) {
            M3.WSTimbrado.TimbradoCFDStrXMLRequest inValue = new M3.WSTimbrado.TimbradoCFDStrXMLRequest();
            inValue.Body = new M3.WSTimbrado.TimbradoCFDStrXMLRequestBody();
            inValue.Body.strXML = strXML;
            inValue.Body.strUser = strUser;
            inValue.Body.strPass = strPass;
            return ((M3.WSTimbrado.TimbradoCFDServiceExternalSoap)(this)).TimbradoCFDStrXMLAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        M3.WSTimbrado.GetEstatuUserResponse M3.WSTimbrado.TimbradoCFDServiceExternalSoap.GetEstatuUser(M3.WSTimbrado.GetEstatuUserRequest request) {
            return base.Channel.GetEstatuUser(request);
        }
        
        public string GetEstatuUser(string strUser, string strPass) {
            M3.WSTimbrado.GetEstatuUserRequest inValue = new M3.WSTimbrado.GetEstatuUserRequest();
            inValue.Body = new M3.WSTimbrado.GetEstatuUserRequestBody();
            inValue.Body.strUser = strUser;
            inValue.Body.strPass = strPass;
            M3.WSTimbrado.GetEstatuUserResponse retVal = ((M3.WSTimbrado.TimbradoCFDServiceExternalSoap)(this)).GetEstatuUser(inValue);
            return retVal.Body.GetEstatuUserResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<M3.WSTimbrado.GetEstatuUserResponse> M3.WSTimbrado.TimbradoCFDServiceExternalSoap.GetEstatuUserAsync(M3.WSTimbrado.GetEstatuUserRequest request) {
            return base.Channel.GetEstatuUserAsync(request);
        }
        
        public System.Threading.Tasks.Task<M3.WSTimbrado.GetEstatuUserResponse> GetEstatuUserAsync(string strUser, string strPass) {
            M3.WSTimbrado.GetEstatuUserRequest inValue = new M3.WSTimbrado.GetEstatuUserRequest();
            inValue.Body = new M3.WSTimbrado.GetEstatuUserRequestBody();
            inValue.Body.strUser = strUser;
            inValue.Body.strPass = strPass;
            return ((M3.WSTimbrado.TimbradoCFDServiceExternalSoap)(this)).GetEstatuUserAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        M3.WSTimbrado.TimbradoCFDStrResponse M3.WSTimbrado.TimbradoCFDServiceExternalSoap.TimbradoCFDStr(M3.WSTimbrado.TimbradoCFDStrRequest request) {
            return base.Channel.TimbradoCFDStr(request);
        }
        
        public string TimbradoCFDStr(string strXML, string strUser, string strPass) {
            M3.WSTimbrado.TimbradoCFDStrRequest inValue = new M3.WSTimbrado.TimbradoCFDStrRequest();
            inValue.Body = new M3.WSTimbrado.TimbradoCFDStrRequestBody();
            inValue.Body.strXML = strXML;
            inValue.Body.strUser = strUser;
            inValue.Body.strPass = strPass;
            M3.WSTimbrado.TimbradoCFDStrResponse retVal = ((M3.WSTimbrado.TimbradoCFDServiceExternalSoap)(this)).TimbradoCFDStr(inValue);
            return retVal.Body.TimbradoCFDStrResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<M3.WSTimbrado.TimbradoCFDStrResponse> M3.WSTimbrado.TimbradoCFDServiceExternalSoap.TimbradoCFDStrAsync(M3.WSTimbrado.TimbradoCFDStrRequest request) {
            return base.Channel.TimbradoCFDStrAsync(request);
        }
        
        public System.Threading.Tasks.Task<M3.WSTimbrado.TimbradoCFDStrResponse> TimbradoCFDStrAsync(string strXML, string strUser, string strPass) {
            M3.WSTimbrado.TimbradoCFDStrRequest inValue = new M3.WSTimbrado.TimbradoCFDStrRequest();
            inValue.Body = new M3.WSTimbrado.TimbradoCFDStrRequestBody();
            inValue.Body.strXML = strXML;
            inValue.Body.strUser = strUser;
            inValue.Body.strPass = strPass;
            return ((M3.WSTimbrado.TimbradoCFDServiceExternalSoap)(this)).TimbradoCFDStrAsync(inValue);
        }
    }
}
