' Los niveles con que los llamadores de we7Trace.escribir marcan sus líneas (0 error, 1 información, 2 o más detalle).

Public Enum TipoTrace
    [ERROR] = 0
    INFO = 1
    INFORMACION = 1
    DEBUG = 2
    DATOS = 3
End Enum

Public Enum TipoTraza
    AtencionMuestra = 1
    CompPolaris = 2
End Enum

Public Enum TiposTraza
    TRAZA_INFORMACION = 1
End Enum

Public Enum TraceNivel
    Cero = 0
    Cinco = 5
    DESTRUCTOR_ = 9
End Enum

Public Enum E_TipoMensaje
    toError = 0
End Enum

Public Enum enumTipoMensaje
    Informacion = 1
End Enum

Public Enum CategoriasEnumeration
    Information = 1
End Enum

Public Enum Level
    Exception = 0
    Debug = 2
End Enum

Public Enum LogLevel
    [error] = 0
    informativo = 1
    debug = 2
End Enum

Public Enum MSGTYPE
    [ERROR] = 0
End Enum

Public Enum TipoL
    Info = 1
End Enum

Public Enum eTypeTrace
    Debug = 2
End Enum

Public Enum TypesTrace
    NIVEL0 = 0
    NIVEL1 = 1
End Enum

Public Enum TTrace
    TraceInfo = 1
End Enum

Public Enum TraceServiceCategory
    AppMessage = 1
End Enum

Public Class LogTrace
    Public Enum Level
        [ERROR] = 0
        INFO = 1
    End Enum
End Class

Public Class TiposTrace
    Public Enum enumTipoLinea
        liProceso = 1
    End Enum
End Class

Public Class KTSConstantes
    Public Enum TraceLevel
        Util = 2
    End Enum
End Class

Public Class TraceInfoKTS
    Public Enum ContextoEnum
        General = 1
        Plantillas = 2
    End Enum
End Class

Public Class TrazasBAS
    Public Enum enumTipoTrace
        [Error] = 0
    End Enum
End Class

Public Class He_Trace
    Public Enum TraceTipos
        INFO = 1
    End Enum
End Class
