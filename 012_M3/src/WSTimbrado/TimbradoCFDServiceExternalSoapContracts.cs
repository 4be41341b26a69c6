namespace M3.WSTimbrado {
    using System.Runtime.Serialization;
    using System.ServiceModel;

    // Message contracts of the stamping service's SOAP operations, written from the client's
    // calls: each request wraps a Body with the operation's parameters, each response a Body
    // with the operation's string result. The WSMasteredi reference uses the same contracts.

    [CollectionDataContract(Name = "ArrayOfString", Namespace = "http://tempuri.org/", ItemName = "string")]
    public class ArrayOfString : System.Collections.Generic.List<string> {
    }

    [MessageContract(IsWrapped = false)]
    public partial class EnviarXmlCancelacionCFDIUsrRequest {
        [MessageBodyMember(Name = "EnviarXmlCancelacionCFDIUsr", Namespace = "http://tempuri.org/", Order = 0)]
        public EnviarXmlCancelacionCFDIUsrRequestBody Body;
    }

    [DataContract(Namespace = "http://tempuri.org/")]
    public partial class EnviarXmlCancelacionCFDIUsrRequestBody {
        [DataMember(EmitDefaultValue = false, Order = 0)]
        public byte[] xmlCancelacion;
        [DataMember(EmitDefaultValue = false, Order = 1)]
        public string strUser;
        [DataMember(EmitDefaultValue = false, Order = 2)]
        public string strPwd;
    }

    [MessageContract(IsWrapped = false)]
    public partial class EnviarXmlCancelacionCFDIUsrResponse {
        [MessageBodyMember(Name = "EnviarXmlCancelacionCFDIUsrResponse", Namespace = "http://tempuri.org/", Order = 0)]
        public EnviarXmlCancelacionCFDIUsrResponseBody Body;
    }

    [DataContract(Namespace = "http://tempuri.org/")]
    public partial class EnviarXmlCancelacionCFDIUsrResponseBody {
        [DataMember(EmitDefaultValue = false, Order = 0)]
        public string EnviarXmlCancelacionCFDIUsrResult;
    }

    [MessageContract(IsWrapped = false)]
    public partial class ConsultaCancelacionCFDIUsrRequest {
        [MessageBodyMember(Name = "ConsultaCancelacionCFDIUsr", Namespace = "http://tempuri.org/", Order = 0)]
        public ConsultaCancelacionCFDIUsrRequestBody Body;
    }

    [DataContract(Namespace = "http://tempuri.org/")]
    public partial class ConsultaCancelacionCFDIUsrRequestBody {
        [DataMember(EmitDefaultValue = false, Order = 0)]
        public ArrayOfString UUIDs;
        [DataMember(EmitDefaultValue = false, Order = 1)]
        public string strUser;
        [DataMember(EmitDefaultValue = false, Order = 2)]
        public string strPwd;
    }

    [MessageContract(IsWrapped = false)]
    public partial class ConsultaCancelacionCFDIUsrResponse {
        [MessageBodyMember(Name = "ConsultaCancelacionCFDIUsrResponse", Namespace = "http://tempuri.org/", Order = 0)]
        public ConsultaCancelacionCFDIUsrResponseBody Body;
    }

    [DataContract(Namespace = "http://tempuri.org/")]
    public partial class ConsultaCancelacionCFDIUsrResponseBody {
        [DataMember(EmitDefaultValue = false, Order = 0)]
        public string ConsultaCancelacionCFDIUsrResult;
    }

    [MessageContract(IsWrapped = false)]
    public partial class TimbradoCFDStrXMLRequest {
        [MessageBodyMember(Name = "TimbradoCFDStrXML", Namespace = "http://tempuri.org/", Order = 0)]
        public TimbradoCFDStrXMLRequestBody Body;
    }

    [DataContract(Namespace = "http://tempuri.org/")]
    public partial class TimbradoCFDStrXMLRequestBody {
        [DataMember(EmitDefaultValue = false, Order = 0)]
        public string strXML;
        [DataMember(EmitDefaultValue = false, Order = 1)]
        public string strUser;
        [DataMember(EmitDefaultValue = false, Order = 2)]
        public string strPass;
    }

    [MessageContract(IsWrapped = false)]
    public partial class TimbradoCFDStrXMLResponse {
        [MessageBodyMember(Name = "TimbradoCFDStrXMLResponse", Namespace = "http://tempuri.org/", Order = 0)]
        public TimbradoCFDStrXMLResponseBody Body;
    }

    [DataContract(Namespace = "http://tempuri.org/")]
    public partial class TimbradoCFDStrXMLResponseBody {
        [DataMember(EmitDefaultValue = false, Order = 0)]
        public string TimbradoCFDStrXMLResult;
    }

    [MessageContract(IsWrapped = false)]
    public partial class GetEstatuUserRequest {
        [MessageBodyMember(Name = "GetEstatuUser", Namespace = "http://tempuri.org/", Order = 0)]
        public GetEstatuUserRequestBody Body;
    }

    [DataContract(Namespace = "http://tempuri.org/")]
    public partial class GetEstatuUserRequestBody {
        [DataMember(EmitDefaultValue = false, Order = 0)]
        public string strUser;
        [DataMember(EmitDefaultValue = false, Order = 1)]
        public string strPass;
    }

    [MessageContract(IsWrapped = false)]
    public partial class GetEstatuUserResponse {
        [MessageBodyMember(Name = "GetEstatuUserResponse", Namespace = "http://tempuri.org/", Order = 0)]
        public GetEstatuUserResponseBody Body;
    }

    [DataContract(Namespace = "http://tempuri.org/")]
    public partial class GetEstatuUserResponseBody {
        [DataMember(EmitDefaultValue = false, Order = 0)]
        public string GetEstatuUserResult;
    }

    [MessageContract(IsWrapped = false)]
    public partial class TimbradoCFDStrRequest {
        [MessageBodyMember(Name = "TimbradoCFDStr", Namespace = "http://tempuri.org/", Order = 0)]
        public TimbradoCFDStrRequestBody Body;
    }

    [DataContract(Namespace = "http://tempuri.org/")]
    public partial class TimbradoCFDStrRequestBody {
        [DataMember(EmitDefaultValue = false, Order = 0)]
        public string strXML;
        [DataMember(EmitDefaultValue = false, Order = 1)]
        public string strUser;
        [DataMember(EmitDefaultValue = false, Order = 2)]
        public string strPass;
    }

    [MessageContract(IsWrapped = false)]
    public partial class TimbradoCFDStrResponse {
        [MessageBodyMember(Name = "TimbradoCFDStrResponse", Namespace = "http://tempuri.org/", Order = 0)]
        public TimbradoCFDStrResponseBody Body;
    }

    [DataContract(Namespace = "http://tempuri.org/")]
    public partial class TimbradoCFDStrResponseBody {
        [DataMember(EmitDefaultValue = false, Order = 0)]
        public string TimbradoCFDStrResult;
    }
}
