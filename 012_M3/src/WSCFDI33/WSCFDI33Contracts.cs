namespace M3.WSCFDI33 {
    using System.Runtime.Serialization;

    // Data contracts of the CFDI stamping service, written from IWSCFDI33's operations and the
    // members the code reads from their answers.

    [DataContract(Namespace = "http://tempuri.org/WSCFDI33")]
    public partial class RespuestaTFD33 {
        [DataMember] public string CodigoRespuesta { get; set; }
        [DataMember] public string MensajeError { get; set; }
        [DataMember] public string MensajeErrorDetallado { get; set; }
        [DataMember] public bool OperacionExitosa { get; set; }
        [DataMember] public string XMLResultado { get; set; }
    }

    [DataContract(Namespace = "http://tempuri.org/WSCFDI33")]
    public partial class RespuestaCancelacion {
        [DataMember] public DetalleCancelacion[] DetallesCancelacion { get; set; }
        [DataMember] public string MensajeError { get; set; }
        [DataMember] public string MensajeErrorDetallado { get; set; }
        [DataMember] public bool OperacionExitosa { get; set; }
    }

    [DataContract(Namespace = "http://tempuri.org/WSCFDI33")]
    public partial class DetalleCancelacion {
        [DataMember] public string CodigoResultado { get; set; }
        [DataMember] public string MensajeResultado { get; set; }
        [DataMember] public string UUID { get; set; }
    }

    [DataContract(Namespace = "http://tempuri.org/WSCFDI33")]
    public partial class RespuestaCancelacionAsincrona { }

    [DataContract(Namespace = "http://tempuri.org/WSCFDI33")]
    public partial class RespuestaEstatusCancelacionAsincrona { }

    [DataContract(Namespace = "http://tempuri.org/WSCFDI33")]
    public partial class RespuestaCreditos { }

    [DataContract(Namespace = "http://tempuri.org/WSCFDI33")]
    public partial class RespuestaReporte { }

    [DataContract(Namespace = "http://tempuri.org/WSCFDI33")]
    public partial class RespuestaValidacionRFC { }

    [DataContract(Namespace = "http://tempuri.org/WSCFDI33")]
    public partial class RespuestaPeticionesPendientes { }

    [DataContract(Namespace = "http://tempuri.org/WSCFDI33")]
    public partial class RespuestaAceptacionRechazo { }

    [DataContract(Namespace = "http://tempuri.org/WSCFDI33")]
    public partial class RespuestaRelacionados { }

    [DataContract(Namespace = "http://tempuri.org/WSCFDI33")]
    public partial class UUIDProcesarRespuesta { }

    [DataContract(Namespace = "http://tempuri.org/WSCFDI33")]
    public partial class DetalleCFDICancelacion { }
}
