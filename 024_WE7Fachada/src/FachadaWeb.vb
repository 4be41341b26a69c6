Imports System.Xml
Imports PrisaDex
Imports RenveRex

''' <summary>
''' Fachada web de una empresa: las operaciones del servicio SRVLorrinix7 que usa Motor2, hechas
''' aqui mismo sobre RenveRex (FRNLorrinix, FRNGenerales, RNProceso) en vez de por WCF. New recibe
''' la empresa (carpeta) y el usuario activo; locparametros, cuando se asigna, da el usuario, su
''' tipo de documento y la IP con que se contabiliza.
''' </summary>
Public Class FachadaWeb

    Private ReadOnly gsIdLorrinix As String
    Private ReadOnly gsUsuarioActivo As String
    Private ReadOnly goFrnLorrinix As FRNLorrinix
    Private goParametros As Parametros

    Public Sub New(ByVal sIdLorrinix As String, ByVal sUsuarioActivo As String)
        gsIdLorrinix = sIdLorrinix
        gsUsuarioActivo = sUsuarioActivo
        goFrnLorrinix = New FRNLorrinix(sIdLorrinix)
        goFrnLorrinix.UsuarioActual = sUsuarioActivo
    End Sub

    Public Property locparametros As Parametros
        Get
            Return goParametros
        End Get
        Set(value As Parametros)
            goParametros = value
            If value IsNot Nothing Then
                goFrnLorrinix.UsuarioActual = value.UsuarioActivo
                goFrnLorrinix.TDocUsuarioActual = value.TipoDocUsuarioActivo
                goFrnLorrinix.IPOrigen = value.IPOrigen
            End If
        End Set
    End Property

    ''' <summary>
    ''' Deja el hilo en la cultura con que RenveRex lee y escribe fechas y numeros (FRNKatios.culture).
    ''' </summary>
    Public Sub Culture()
        goFrnLorrinix.culture()
    End Sub

    Private Function nuevoRNProceso() As RNProceso
        Return New RNProceso(gsIdLorrinix, goFrnLorrinix.TDocUsuarioActual, goFrnLorrinix.UsuarioActual)
    End Function

    Public Function empresa_getPersonaNGeneral(ByVal isIdUsuario As String, ByVal isIdLorrinix As String, ByVal isConsulta As Boolean) As PNatural
        Return nuevoRNProceso().empresa_getPersonaNGeneral(isIdUsuario, isIdLorrinix, isConsulta)
    End Function

    Public Function empresa_getPersonaJGeneral(ByVal isIdUsuario As String, ByVal isIdLorrinix As String, ByVal isConsulta As Boolean) As PJuridica
        Return nuevoRNProceso().empresa_getPersonaJGeneral(isIdUsuario, isIdLorrinix, isConsulta)
    End Function

    Public Function empresa_Configuracion(ByVal isIdLorrinix As String) As XmlDocument
        Dim xDoc As New XmlDocument
        xDoc.AppendChild(xDoc.ImportNode(nuevoRNProceso().empresa_Configuracion(isIdLorrinix), True))
        Return xDoc
    End Function

    ''' <summary>
    ''' Definicion del proceso sIdProceso para el consecutivo isCtivo de la empresa isIdLorrinix.
    ''' </summary>
    Public Function empresa_defProcesos(ByVal isIdLorrinix As String, ByVal isCtivo As String, ByVal sIdProceso As String) As XmlDocument
        Return New FRNLorrinix(isIdLorrinix).empresa_defProcesos(isCtivo, sIdProceso)
    End Function

    ''' <summary>
    ''' La solicitud con sus personas, codeudores, empresa y usuarios (SolicitudesxFondo).
    ''' </summary>
    Public Function getXmlSolicitud(ByVal isSolicitud As String) As XmlDocument
        Return nuevoRNProceso().getXmlSolicitud(isSolicitud, gsIdLorrinix, gsUsuarioActivo)
    End Function

    ''' <summary>
    ''' Usuarios del sistema que coinciden con el documento dado.
    ''' </summary>
    Public Function usuariosSistema_listaXdoc(ByVal isNDoc As String) As XmlDocument
        Return goFrnLorrinix.usuariosSistema_lista(isNDoc)
    End Function

    Public Function PagaduriaBusqueda(ByVal isPagaduria As String, ByVal isIdLorrinix As String) As XmlDocument
        Return New FRNLorrinix(isIdLorrinix).get_PagaduriaBusqueda(isPagaduria, isIdLorrinix)
    End Function

    Public Function insertUpdateArchivoLocal(ByVal isNDoc As String, ByVal isIdLorrinix As String, ByVal isTipo As String, ByVal isMemo As String,
                                             ByVal isFecha As String, ByVal isPath As String, ByVal isPathLocal As String, ByVal carpetaRaiz As String,
                                             ByVal isNInterno As String, ByVal isExtension As String, ByVal isTDoc As String, ByVal isFechaMod As String,
                                             ByVal isNombre As String, ByVal isTag As String, ByVal isTipoProd As String, ByVal isIdProducto As String,
                                             ByVal isOrigen As String, ByVal isTipoEjecucion As String) As XmlDocument
        Return New FRNGenerales(isIdLorrinix).insertUpdateArchivoLocal(isNDoc, isIdLorrinix, isTipo, isMemo, isFecha, isPath, isPathLocal, carpetaRaiz,
                                                                       isNInterno, isExtension, isTDoc, isFechaMod, isNombre, isTag, isTipoProd, isIdProducto,
                                                                       isOrigen, isTipoEjecucion)
    End Function

    ''' <summary>
    ''' Movimiento administrativo (transaccion idTrx) a nombre de isTDoc-isNDoc.
    ''' </summary>
    Public Function caja_Administrativo(ByVal idfecha As Date, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isDescripcion As String,
                                        ByVal ixCategoria As XmlDocument, ByVal idTotal As Double, ByVal isCuentaOrigen As String,
                                        ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idTrx As String,
                                        ByVal isRef2 As String) As XmlDocument
        Return goFrnLorrinix.caja_Administrativo(idfecha, isTDoc, isNDoc, isDescripcion, ixCategoria, idTotal, isCuentaOrigen,
                                                 isDato1, isDato2, idTasa, idTrx, isRef2, Nothing)
    End Function

    ''' <summary>
    ''' Movimiento administrativo sobre una solicitud (isDato2: CRSL crea, ADSL actualiza sus datos,
    ''' AESL su estado, ACPR la prioriza). Con ibAplicaProceso y la contabilizacion en ERROR 0, la
    ''' solicitud pasa tambien en el motor de procesos (SOLICITUDES) de EstadoPA/EstadoA a
    ''' EstadoP/Estado, con el IdDiario del movimiento.
    ''' </summary>
    Public Function caja_AdministrativoSolicitud(ByVal idfecha As Date, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isDescripcion As String,
                                                 ByVal ixCategoria As XmlDocument, ByVal idTotal As Double, ByVal isCuentaOrigen As String,
                                                 ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idTrx As String,
                                                 ByVal isRef2 As String, ByVal ioSolicitud As Solicitud, ByVal xParametros As XmlDocument,
                                                 ByVal ibAplicaProceso As Boolean) As XmlDocument
        Dim xRespuesta As XmlDocument = goFrnLorrinix.caja_Administrativo(idfecha, isTDoc, isNDoc, isDescripcion, ixCategoria, idTotal, isCuentaOrigen,
                                                                          isDato1, isDato2, idTasa, idTrx, isRef2, xParametros, ioSolicitud)
        If ibAplicaProceso AndAlso ioSolicitud IsNot Nothing AndAlso xRespuesta.SelectSingleNode("/RESPUESTA/ERROR") IsNot Nothing AndAlso
           xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" AndAlso xRespuesta.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario") IsNot Nothing Then
            Dim iResultado As Integer = nuevoRNProceso().cambiarEstado(gsIdLorrinix, "SOLICITUDES", ioSolicitud.IdSolicitud, ioSolicitud.EstadoP, ioSolicitud.Estado,
                                                                       ioSolicitud.EstadoPA, ioSolicitud.EstadoA, ioSolicitud.EstadoGeneral,
                                                                       ioSolicitud.TDocFuncionarioA, ioSolicitud.NDocFuncionarioA,
                                                                       xRespuesta.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").Value)
            If iResultado <> 0 Then
                xRespuesta.LoadXml("<RESPUESTA><ERROR>" & iResultado & "</ERROR><DESCRIPCION>No fue posible cambiar el estado de la solicitud " &
                                   System.Security.SecurityElement.Escape(ioSolicitud.IdSolicitud) & "</DESCRIPCION></RESPUESTA>")
            End If
        End If
        Return xRespuesta
    End Function

End Class
