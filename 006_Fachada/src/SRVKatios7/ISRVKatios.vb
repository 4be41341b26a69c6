Namespace SRVKatios7
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="SRVKatios7.ISRVKatios")>  _
    Public Interface ISRVKatios
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_getPersonaNGeneralXml", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_getPersonaNGeneralXmlResponse")>  _
        Function empresa_getPersonaNGeneralXml(ByVal isIdUsuario As String, ByVal isIdKatios As String, ByVal isConsulta As Boolean) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_getPersonaNGeneralXml", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_getPersonaNGeneralXmlResponse")>  _
        Function empresa_getPersonaNGeneralXmlAsync(ByVal isIdUsuario As String, ByVal isIdKatios As String, ByVal isConsulta As Boolean) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_getPersonaJGeneral", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_getPersonaJGeneralResponse")>  _
        Function empresa_getPersonaJGeneral(ByVal isIdUsuario As String, ByVal isIdKatios As String, ByVal isConsulta As Boolean) As Fachada.SRVLorrinix7.PJuridica
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_getPersonaJGeneral", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_getPersonaJGeneralResponse")>  _
        Function empresa_getPersonaJGeneralAsync(ByVal isIdUsuario As String, ByVal isIdKatios As String, ByVal isConsulta As Boolean) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.PJuridica)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_getTipoPersona", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_getTipoPersonaResponse")>  _
        Function empresa_getTipoPersona(ByVal isIdUsuario As String, ByVal isIdKatios As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_getTipoPersona", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_getTipoPersonaResponse")>  _
        Function empresa_getTipoPersonaAsync(ByVal isIdUsuario As String, ByVal isIdKatios As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/get_Asociados", ReplyAction:="http://tempuri.org/ISRVKatios/get_AsociadosResponse")>  _
        Function get_Asociados(ByVal isIdKatios As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/get_Asociados", ReplyAction:="http://tempuri.org/ISRVKatios/get_AsociadosResponse")>  _
        Function get_AsociadosAsync(ByVal isIdKatios As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/get_AsociadoxID", ReplyAction:="http://tempuri.org/ISRVKatios/get_AsociadoxIDResponse")>  _
        Function get_AsociadoxID(ByVal sTDoc As String, ByVal sNDoc As String, ByVal isIdKatios As String) As Fachada.SRVLorrinix7.Persona
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/get_AsociadoxID", ReplyAction:="http://tempuri.org/ISRVKatios/get_AsociadoxIDResponse")>  _
        Function get_AsociadoxIDAsync(ByVal sTDoc As String, ByVal sNDoc As String, ByVal isIdKatios As String) As System.Threading.Tasks.Task(Of Fachada.SRVLorrinix7.Persona)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_UpdTipoPersona", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_UpdTipoPersonaResponse")>  _
        Function empresa_UpdTipoPersona(ByVal isIdKatios As String, ByVal isTipo As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isPerfil As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_UpdTipoPersona", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_UpdTipoPersonaResponse")>  _
        Function empresa_UpdTipoPersonaAsync(ByVal isIdKatios As String, ByVal isTipo As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_DelArchivo", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_DelArchivoResponse")>  _
        Function empresa_DelArchivo(ByVal isIdKatios As String, ByVal isIdUsuario As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_DelArchivo", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_DelArchivoResponse")>  _
        Function empresa_DelArchivoAsync(ByVal isIdKatios As String, ByVal isIdUsuario As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_DelArchivoPersona", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_DelArchivoPersonaResponse")>  _
        Function empresa_DelArchivoPersona(ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_DelArchivoPersona", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_DelArchivoPersonaResponse")>  _
        Function empresa_DelArchivoPersonaAsync(ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/getValorCapturaDinamica", ReplyAction:="http://tempuri.org/ISRVKatios/getValorCapturaDinamicaResponse")>  _
        Function getValorCapturaDinamica(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNAtributo As String, ByVal isIdKatios As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/getValorCapturaDinamica", ReplyAction:="http://tempuri.org/ISRVKatios/getValorCapturaDinamicaResponse")>  _
        Function getValorCapturaDinamicaAsync(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNAtributo As String, ByVal isIdKatios As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/Empresa_Perfileslista", ReplyAction:="http://tempuri.org/ISRVKatios/Empresa_PerfileslistaResponse")>  _
        Function Empresa_Perfileslista(ByVal isIdKatios As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/Empresa_Perfileslista", ReplyAction:="http://tempuri.org/ISRVKatios/Empresa_PerfileslistaResponse")>  _
        Function Empresa_PerfileslistaAsync(ByVal isIdKatios As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_AddTercero", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_AddTerceroResponse")>  _
        Function empresa_AddTercero(ByVal isIdKatios As String, ByVal isIdTercero As String, ByVal isNombre As String, ByVal isIdUsuario As String, ByVal isCantEmpleados As Decimal, ByVal isVentas As Decimal, ByVal isRepresentanteLegal As String, ByVal isIdRepresentante As String, ByVal isEmailRepresentante As String, ByVal isActividad As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_AddTercero", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_AddTerceroResponse")>  _
        Function empresa_AddTerceroAsync(ByVal isIdKatios As String, ByVal isIdTercero As String, ByVal isNombre As String, ByVal isIdUsuario As String, ByVal isCantEmpleados As Decimal, ByVal isVentas As Decimal, ByVal isRepresentanteLegal As String, ByVal isIdRepresentante As String, ByVal isEmailRepresentante As String, ByVal isActividad As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_AddUsuario", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_AddUsuarioResponse")>  _
        Function empresa_AddUsuario(ByVal isIdKatios As String, ByVal isIdUsuario As String, ByVal isNombre As String, ByVal isDir1 As String, ByVal isTel1 As String, ByVal isDir2 As String, ByVal isTel2 As String, ByVal isCelular As String, ByVal isEmail As String, ByVal isFax As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_AddUsuario", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_AddUsuarioResponse")>  _
        Function empresa_AddUsuarioAsync(ByVal isIdKatios As String, ByVal isIdUsuario As String, ByVal isNombre As String, ByVal isDir1 As String, ByVal isTel1 As String, ByVal isDir2 As String, ByVal isTel2 As String, ByVal isCelular As String, ByVal isEmail As String, ByVal isFax As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_AddPersona", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_AddPersonaResponse")>  _
        Function empresa_AddPersona(ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNombre As String, ByVal isCelular As String, ByVal isEmail As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_AddPersona", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_AddPersonaResponse")>  _
        Function empresa_AddPersonaAsync(ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNombre As String, ByVal isCelular As String, ByVal isEmail As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_updTercero", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_updTerceroResponse")>  _
        Function empresa_updTercero(ByVal isIdKatios As String, ByVal isIdTercero As String, ByVal isNombre As String, ByVal isIdUsuario As String, ByVal isCantEmpleados As Decimal, ByVal isVentas As Decimal, ByVal isRepresentanteLegal As String, ByVal isIdRepresentante As String, ByVal isEmailRepresentante As String, ByVal isActividad As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_updTercero", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_updTerceroResponse")>  _
        Function empresa_updTerceroAsync(ByVal isIdKatios As String, ByVal isIdTercero As String, ByVal isNombre As String, ByVal isIdUsuario As String, ByVal isCantEmpleados As Decimal, ByVal isVentas As Decimal, ByVal isRepresentanteLegal As String, ByVal isIdRepresentante As String, ByVal isEmailRepresentante As String, ByVal isActividad As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/get_prestamos", ReplyAction:="http://tempuri.org/ISRVKatios/get_prestamosResponse")>  _
        Function get_prestamos(ByVal idKatios As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/get_prestamos", ReplyAction:="http://tempuri.org/ISRVKatios/get_prestamosResponse")>  _
        Function get_prestamosAsync(ByVal idKatios As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/get_prestamosDetalle", ReplyAction:="http://tempuri.org/ISRVKatios/get_prestamosDetalleResponse")>  _
        Function get_prestamosDetalle(ByVal idKatios As String, ByVal isDescripcion As String, ByVal isEstado As String, ByVal isEstadoA As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/get_prestamosDetalle", ReplyAction:="http://tempuri.org/ISRVKatios/get_prestamosDetalleResponse")>  _
        Function get_prestamosDetalleAsync(ByVal idKatios As String, ByVal isDescripcion As String, ByVal isEstado As String, ByVal isEstadoA As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/getPrestamosAvanzado", ReplyAction:="http://tempuri.org/ISRVKatios/getPrestamosAvanzadoResponse")>  _
        Function getPrestamosAvanzado(ByVal idkatios As String, ByVal sCompania As String, ByVal sFondeador As String, ByVal sNPagaduria As String, ByVal sTPagaduria As String, ByVal sOficina As String, ByVal sComercial As String, ByVal valorI As String, ByVal valorF As String, ByVal plazoI As String, ByVal plazoF As String, ByVal cuotasPI As String, ByVal cuotasPF As String, ByVal cuotasPPI As String, ByVal cuotasPPF As String, ByVal fCreacionI As String, ByVal fcreacionf As String, ByVal fDesembolsoI As String, ByVal fDesembolsoF As String, ByVal fPagoI As String, ByVal fPagoF As String, ByVal sTipoProd As String, ByVal sEstado As String, ByVal sCalI As String, ByVal sCalF As String, ByVal sValPI As String, ByVal sValPF As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/getPrestamosAvanzado", ReplyAction:="http://tempuri.org/ISRVKatios/getPrestamosAvanzadoResponse")>  _
        Function getPrestamosAvanzadoAsync(ByVal idkatios As String, ByVal sCompania As String, ByVal sFondeador As String, ByVal sNPagaduria As String, ByVal sTPagaduria As String, ByVal sOficina As String, ByVal sComercial As String, ByVal valorI As String, ByVal valorF As String, ByVal plazoI As String, ByVal plazoF As String, ByVal cuotasPI As String, ByVal cuotasPF As String, ByVal cuotasPPI As String, ByVal cuotasPPF As String, ByVal fCreacionI As String, ByVal fcreacionf As String, ByVal fDesembolsoI As String, ByVal fDesembolsoF As String, ByVal fPagoI As String, ByVal fPagoF As String, ByVal sTipoProd As String, ByVal sEstado As String, ByVal sCalI As String, ByVal sCalF As String, ByVal sValPI As String, ByVal sValPF As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_AddFondo", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_AddFondoResponse")>  _
        Function empresa_AddFondo(ByVal isIdKatios As String, ByVal isIdUsuario As String, ByVal isNombres As String, ByVal isApellidos As String, ByVal isCelular As String, ByVal isDocumento As String, ByVal isCIUDocumento As String, ByVal isTipoFondo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_AddFondo", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_AddFondoResponse")>  _
        Function empresa_AddFondoAsync(ByVal isIdKatios As String, ByVal isIdUsuario As String, ByVal isNombres As String, ByVal isApellidos As String, ByVal isCelular As String, ByVal isDocumento As String, ByVal isCIUDocumento As String, ByVal isTipoFondo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_AddPersonaFondo", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_AddPersonaFondoResponse")>  _
        Function empresa_AddPersonaFondo(ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNdoc As String, ByVal isNombres As String, ByVal isApellidos As String, ByVal isCelular As String, ByVal isDocumento As String, ByVal isFechaNacimiento As String, ByVal isTipoFondo As String, ByVal isCiuDocumento As String, ByVal isTDocConyuge As String, ByVal isNDocConyuge As String, ByVal sexo As String, ByVal ibExistePersona As Boolean, ByVal nombre1 As String, ByVal nombre2 As String, ByVal apellido1 As String, ByVal apellido2 As String, ByVal codigo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_AddPersonaFondo", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_AddPersonaFondoResponse")>  _
        Function empresa_AddPersonaFondoAsync(ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNdoc As String, ByVal isNombres As String, ByVal isApellidos As String, ByVal isCelular As String, ByVal isDocumento As String, ByVal isFechaNacimiento As String, ByVal isTipoFondo As String, ByVal isCiuDocumento As String, ByVal isTDocConyuge As String, ByVal isNDocConyuge As String, ByVal sexo As String, ByVal ibExistePersona As Boolean, ByVal nombre1 As String, ByVal nombre2 As String, ByVal apellido1 As String, ByVal apellido2 As String, ByVal codigo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_AddPerfil", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_AddPerfilResponse")>  _
        Function empresa_AddPerfil(ByVal isIdKatios As String, ByVal isNomPerfil As String, ByVal isNivel As String, ByVal isAut1 As String, ByVal isAut2 As String, ByVal isTipoPerfil As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_AddPerfil", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_AddPerfilResponse")>  _
        Function empresa_AddPerfilAsync(ByVal isIdKatios As String, ByVal isNomPerfil As String, ByVal isNivel As String, ByVal isAut1 As String, ByVal isAut2 As String, ByVal isTipoPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/updateFileSystem", ReplyAction:="http://tempuri.org/ISRVKatios/updateFileSystemResponse")>  _
        Function updateFileSystem(ByVal isIdKatios As String, ByVal isNomAnt As String, ByVal isNomNew As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/updateFileSystem", ReplyAction:="http://tempuri.org/ISRVKatios/updateFileSystemResponse")>  _
        Function updateFileSystemAsync(ByVal isIdKatios As String, ByVal isNomAnt As String, ByVal isNomNew As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_updPerfil", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_updPerfilResponse")>  _
        Function empresa_updPerfil(ByVal isIdKatios As String, ByVal isNomPerfil As String, ByVal isNivel As String, ByVal isAut1 As String, ByVal isAut2 As String, ByVal isTipoPerfil As String, ByVal ixPerfil As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_updPerfil", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_updPerfilResponse")>  _
        Function empresa_updPerfilAsync(ByVal isIdKatios As String, ByVal isNomPerfil As String, ByVal isNivel As String, ByVal isAut1 As String, ByVal isAut2 As String, ByVal isTipoPerfil As String, ByVal ixPerfil As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/getCDinamicos", ReplyAction:="http://tempuri.org/ISRVKatios/getCDinamicosResponse")>  _
        Function getCDinamicos(ByVal NombreP As String, ByVal isIdKatios As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/getCDinamicos", ReplyAction:="http://tempuri.org/ISRVKatios/getCDinamicosResponse")>  _
        Function getCDinamicosAsync(ByVal NombreP As String, ByVal isIdKatios As String) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_AddProducto", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_AddProductoResponse")>  _
        Function empresa_AddProducto(ByVal isIdKatios As String, ByVal isNombre As String, ByVal isTipo As String, ByVal isCtivo As String, ByVal isMora As Decimal, ByVal isObserv1 As String, ByVal isObserv2 As String, ByVal isCtaIntCorrientes As String, ByVal isCtaIntMora As String, ByVal isCtaSeguro As String, ByVal isCtaOtros As String, ByVal isDocumentos As String, ByVal isCapturas As String, ByVal isEmail As String, ByVal isLinea As String, ByVal isIDAdministrativo As String, ByVal isClasificacion As String, ByVal isCExtras As String, ByVal idSEGFactor As Decimal, ByVal isSEGTApl As String, ByVal idICorrientes As Decimal, ByVal iiFAdministrativos As Integer, ByVal idPorcAdmin As Decimal, ByVal idValorAdmin As Decimal, ByVal idAdminIncluido As Integer, ByVal cDinamicas As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_AddProducto", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_AddProductoResponse")>  _
        Function empresa_AddProductoAsync(ByVal isIdKatios As String, ByVal isNombre As String, ByVal isTipo As String, ByVal isCtivo As String, ByVal isMora As Decimal, ByVal isObserv1 As String, ByVal isObserv2 As String, ByVal isCtaIntCorrientes As String, ByVal isCtaIntMora As String, ByVal isCtaSeguro As String, ByVal isCtaOtros As String, ByVal isDocumentos As String, ByVal isCapturas As String, ByVal isEmail As String, ByVal isLinea As String, ByVal isIDAdministrativo As String, ByVal isClasificacion As String, ByVal isCExtras As String, ByVal idSEGFactor As Decimal, ByVal isSEGTApl As String, ByVal idICorrientes As Decimal, ByVal iiFAdministrativos As Integer, ByVal idPorcAdmin As Decimal, ByVal idValorAdmin As Decimal, ByVal idAdminIncluido As Integer, ByVal cDinamicas As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_updProducto", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_updProductoResponse")>  _
        Function empresa_updProducto(ByVal isIdKatios As String, ByVal isNombre As String, ByVal isTipo As String, ByVal isCtivo As String, ByVal isMora As Decimal, ByVal isObserv1 As String, ByVal isObserv2 As String, ByVal isCtaIntCorrientes As String, ByVal isCtaIntMora As String, ByVal isCtaSeguro As String, ByVal isCtaOtros As String, ByVal isDocumentos As String, ByVal isCapturas As String, ByVal isEmail As String, ByVal isLinea As String, ByVal isIUAdministrativo As String, ByVal isClasificacion As String, ByVal isCExtras As String, ByVal idSEGFactor As Decimal, ByVal isSEGTApl As String, ByVal idICorrientes As Decimal, ByVal iiFAdministrativos As Integer, ByVal idPorcAdmin As Decimal, ByVal idValorAdmin As Decimal, ByVal idAdminIncluido As Integer, ByVal cDinamicas As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_updProducto", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_updProductoResponse")>  _
        Function empresa_updProductoAsync(ByVal isIdKatios As String, ByVal isNombre As String, ByVal isTipo As String, ByVal isCtivo As String, ByVal isMora As Decimal, ByVal isObserv1 As String, ByVal isObserv2 As String, ByVal isCtaIntCorrientes As String, ByVal isCtaIntMora As String, ByVal isCtaSeguro As String, ByVal isCtaOtros As String, ByVal isDocumentos As String, ByVal isCapturas As String, ByVal isEmail As String, ByVal isLinea As String, ByVal isIUAdministrativo As String, ByVal isClasificacion As String, ByVal isCExtras As String, ByVal idSEGFactor As Decimal, ByVal isSEGTApl As String, ByVal idICorrientes As Decimal, ByVal iiFAdministrativos As Integer, ByVal idPorcAdmin As Decimal, ByVal idValorAdmin As Decimal, ByVal idAdminIncluido As Integer, ByVal cDinamicas As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_UPDConfiguracion", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_UPDConfiguracionResponse")>  _
        Function empresa_UPDConfiguracion(ByVal isIdKatios As String, ByVal ixConfig As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_UPDConfiguracion", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_UPDConfiguracionResponse")>  _
        Function empresa_UPDConfiguracionAsync(ByVal isIdKatios As String, ByVal ixConfig As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_GetCtivoxProducto", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_GetCtivoxProductoResponse")>  _
        Function empresa_GetCtivoxProducto(ByVal isIdKatios As String, ByVal isNombre As String) As Decimal
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_GetCtivoxProducto", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_GetCtivoxProductoResponse")>  _
        Function empresa_GetCtivoxProductoAsync(ByVal isIdKatios As String, ByVal isNombre As String) As System.Threading.Tasks.Task(Of Decimal)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_CertReferencia", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_CertReferenciaResponse")>  _
        Function empresa_CertReferencia(ByVal isIdKatios As String, ByVal isIdCertificacion As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_CertReferencia", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_CertReferenciaResponse")>  _
        Function empresa_CertReferenciaAsync(ByVal isIdKatios As String, ByVal isIdCertificacion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_CertEstudioCredito", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_CertEstudioCreditoResponse")>  _
        Function empresa_CertEstudioCredito(ByVal isIdKatios As String, ByVal isIdCertificacion As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_CertEstudioCredito", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_CertEstudioCreditoResponse")>  _
        Function empresa_CertEstudioCreditoAsync(ByVal isIdKatios As String, ByVal isIdCertificacion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_CertUsuario", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_CertUsuarioResponse")>  _
        Function empresa_CertUsuario(ByVal isIdKatios As String, ByVal isIdCertificacion As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_CertUsuario", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_CertUsuarioResponse")>  _
        Function empresa_CertUsuarioAsync(ByVal isIdKatios As String, ByVal isIdCertificacion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_ResetClv", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_ResetClvResponse")>  _
        Function empresa_ResetClv(ByVal isIdKatios As String, ByVal isIdKey As String, ByVal isClaveNueva As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_ResetClv", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_ResetClvResponse")>  _
        Function empresa_ResetClvAsync(ByVal isIdKatios As String, ByVal isIdKey As String, ByVal isClaveNueva As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_CambioClv", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_CambioClvResponse")>  _
        Function empresa_CambioClv(ByVal isIdKatios As String, ByVal isTDocUsuario As String, ByVal isNDocUsuario As String, ByVal isClaveActual As String, ByVal isClaveNueva As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_CambioClv", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_CambioClvResponse")>  _
        Function empresa_CambioClvAsync(ByVal isIdKatios As String, ByVal isTDocUsuario As String, ByVal isNDocUsuario As String, ByVal isClaveActual As String, ByVal isClaveNueva As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_DetalleTrxV3", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_DetalleTrxV3Response")>  _
        Function empresa_DetalleTrxV3(ByVal isIdKatios As String, ByVal isIdtrx As Decimal, ByVal idDiarioEnc As String, ByVal idTipoEnc As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_DetalleTrxV3", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_DetalleTrxV3Response")>  _
        Function empresa_DetalleTrxV3Async(ByVal isIdKatios As String, ByVal isIdtrx As Decimal, ByVal idDiarioEnc As String, ByVal idTipoEnc As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_DetalleTrx", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_DetalleTrxResponse")>  _
        Function empresa_DetalleTrx(ByVal isIdKatios As String, ByVal isIdtrx As Decimal) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_DetalleTrx", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_DetalleTrxResponse")>  _
        Function empresa_DetalleTrxAsync(ByVal isIdKatios As String, ByVal isIdtrx As Decimal) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_DetalleConexion", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_DetalleConexionResponse")>  _
        Function empresa_DetalleConexion(ByVal isIdKatios As String, ByVal isConexion As String, ByVal isNomCuenta As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_DetalleConexion", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_DetalleConexionResponse")>  _
        Function empresa_DetalleConexionAsync(ByVal isIdKatios As String, ByVal isConexion As String, ByVal isNomCuenta As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_MovLinea", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_MovLineaResponse")>  _
        Function empresa_MovLinea(ByVal isIdKatios As String, ByVal isIdCuenta As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_MovLinea", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_MovLineaResponse")>  _
        Function empresa_MovLineaAsync(ByVal isIdKatios As String, ByVal isIdCuenta As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_Procesos", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_ProcesosResponse")>  _
        Function empresa_Procesos(ByVal isIdKatios As String, ByVal tipo As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_Procesos", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_ProcesosResponse")>  _
        Function empresa_ProcesosAsync(ByVal isIdKatios As String, ByVal tipo As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_UpdUsuariov2", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_UpdUsuariov2Response")>  _
        Function empresa_UpdUsuariov2(ByVal isIdKatios As String, ByVal ixUsuario As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_UpdUsuariov2", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_UpdUsuariov2Response")>  _
        Function empresa_UpdUsuariov2Async(ByVal isIdKatios As String, ByVal ixUsuario As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_UpdPersona", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_UpdPersonaResponse")>  _
        Function empresa_UpdPersona(ByVal isIdKatios As String, ByVal ixUsuario As String, ByVal contratos() As Fachada.SRVLorrinix7.PContrato, ByVal direcciones() As Fachada.SRVLorrinix7.Direccion) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_UpdPersona", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_UpdPersonaResponse")>  _
        Function empresa_UpdPersonaAsync(ByVal isIdKatios As String, ByVal ixUsuario As String, ByVal contratos() As Fachada.SRVLorrinix7.PContrato, ByVal direcciones() As Fachada.SRVLorrinix7.Direccion) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_UPDConfiguracionV2", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_UPDConfiguracionV2Response")>  _
        Function empresa_UPDConfiguracionV2(ByVal isIdKatios As String, ByVal oParamN As Fachada.SRVLorrinix7.Parametros) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_UPDConfiguracionV2", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_UPDConfiguracionV2Response")>  _
        Function empresa_UPDConfiguracionV2Async(ByVal isIdKatios As String, ByVal oParamN As Fachada.SRVLorrinix7.Parametros) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_TraerUsuario", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_TraerUsuarioResponse")>  _
        Function empresa_TraerUsuario(ByVal isIdKatios As String, ByVal isIdUsuario As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_TraerUsuario", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_TraerUsuarioResponse")>  _
        Function empresa_TraerUsuarioAsync(ByVal isIdKatios As String, ByVal isIdUsuario As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_Configuracion", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_ConfiguracionResponse")>  _
        Function empresa_Configuracion(ByVal isIdKatios As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_Configuracion", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_ConfiguracionResponse")>  _
        Function empresa_ConfiguracionAsync(ByVal isIdKatios As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_DetalleInfCuenta", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_DetalleInfCuentaResponse")>  _
        Function empresa_DetalleInfCuenta(ByVal isIdKatios As String, ByVal isIdCuenta As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_DetalleInfCuenta", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_DetalleInfCuentaResponse")>  _
        Function empresa_DetalleInfCuentaAsync(ByVal isIdKatios As String, ByVal isIdCuenta As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_Diario", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_DiarioResponse")>  _
        Function empresa_Diario(ByVal isIdKatios As String, ByVal indice As Integer, ByVal IdTrxs As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_Diario", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_DiarioResponse")>  _
        Function empresa_DiarioAsync(ByVal isIdKatios As String, ByVal indice As Integer, ByVal IdTrxs As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_ListaTrxs", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_ListaTrxsResponse")>  _
        Function empresa_ListaTrxs(ByVal isIdKatios As String, ByVal F1 As Date, ByVal F2 As Date, ByVal TP As String, ByVal isEstado As String, ByVal isCliente As String, ByVal isCuenta As String, ByVal isFlagFechaDia As String, ByVal isConsecutivos As String, ByVal isSolicitud As String, ByVal isCausal As String, ByVal isUsuarioActivo As String, ByVal isTercero As String, ByVal isComercial As String, ByVal isOficina As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISRVKatios/empresa_ListaTrxs", ReplyAction:="http://tempuri.org/ISRVKatios/empresa_ListaTrxsResponse")>  _
        Function empresa_ListaTrxsAsync(ByVal isIdKatios As String, ByVal F1 As Date, ByVal F2 As Date, ByVal TP As String, ByVal isEstado As String, ByVal isCliente As String, ByVal isCuenta As String, ByVal isFlagFechaDia As String, ByVal isConsecutivos As String, ByVal isSolicitud As String, ByVal isCausal As String, ByVal isUsuarioActivo As String, ByVal isTercero As String, ByVal isComercial As String, ByVal isOficina As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
    End Interface
End Namespace
