namespace M3.WSTimbrado {
    using System;
    using System.ServiceModel;
    using System.Threading.Tasks;

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="WSTimbrado.TimbradoCFDServiceExternalSoap")]
    public interface TimbradoCFDServiceExternalSoap {
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/EnviarXmlCancelacionCFDIUsr", ReplyAction="*")]
        EnviarXmlCancelacionCFDIUsrResponse EnviarXmlCancelacionCFDIUsr(EnviarXmlCancelacionCFDIUsrRequest request);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/EnviarXmlCancelacionCFDIUsr", ReplyAction="*")]
        System.Threading.Tasks.Task<EnviarXmlCancelacionCFDIUsrResponse> EnviarXmlCancelacionCFDIUsrAsync(EnviarXmlCancelacionCFDIUsrRequest request);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ConsultaCancelacionCFDIUsr", ReplyAction="*")]
        ConsultaCancelacionCFDIUsrResponse ConsultaCancelacionCFDIUsr(ConsultaCancelacionCFDIUsrRequest request);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ConsultaCancelacionCFDIUsr", ReplyAction="*")]
        System.Threading.Tasks.Task<ConsultaCancelacionCFDIUsrResponse> ConsultaCancelacionCFDIUsrAsync(ConsultaCancelacionCFDIUsrRequest request);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/TimbradoCFDStrXML", ReplyAction="*")]
        TimbradoCFDStrXMLResponse TimbradoCFDStrXML(TimbradoCFDStrXMLRequest request);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/TimbradoCFDStrXML", ReplyAction="*")]
        System.Threading.Tasks.Task<TimbradoCFDStrXMLResponse> TimbradoCFDStrXMLAsync(TimbradoCFDStrXMLRequest request);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/GetEstatuUser", ReplyAction="*")]
        GetEstatuUserResponse GetEstatuUser(GetEstatuUserRequest request);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/GetEstatuUser", ReplyAction="*")]
        System.Threading.Tasks.Task<GetEstatuUserResponse> GetEstatuUserAsync(GetEstatuUserRequest request);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/TimbradoCFDStr", ReplyAction="*")]
        TimbradoCFDStrResponse TimbradoCFDStr(TimbradoCFDStrRequest request);
        
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/TimbradoCFDStr", ReplyAction="*")]
        System.Threading.Tasks.Task<TimbradoCFDStrResponse> TimbradoCFDStrAsync(TimbradoCFDStrRequest request);
    }
}
