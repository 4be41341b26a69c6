Imports PrisaDex
Imports System.Data.SqlClient
Imports System.IO

Partial Public Class FRNKatios

    Public Function empresa_UPDConfiguracionV2(oParamN As PrisaDex.Parametros) As String

        Dim oXmlDatosOperacion As New Xml.XmlDocument
        Dim oXmlParametros As New Xml.XmlDocument
        Dim msCmd As String
        Dim mvNRegs As Long
        Dim mRes As String
        Dim msg As String
        Dim sLFP As String
        Dim mDAlerta As String
        Dim sLF As String
        Dim mDSE As String
        Dim sL_MorosidadNoPC As String
        Dim sL_DAccesoABasica As String
        Dim sL_ReplicarContrato As String
        Dim sL_ReasignarUsuario As String
        Dim oSQLE As New GSQL(gsConexion)
        Dim gDtaGlobal As Globales = Globales.GetInstance
        Dim sIncluirCtaCerrada As String
        Dim sLectorCodigo As String

        If oParamN.IncluirCtasCerradas = True Then
            sIncluirCtaCerrada = "True"
        Else
            sIncluirCtaCerrada = "False"
        End If

        If oParamN.DIVIDENA = True Then
            mDAlerta = "1"
        Else
            mDAlerta = "0"
        End If

        If oParamN.DIVDIRECCION = True Then
            sLF = "1"
        Else
            sLF = "0"
        End If

        If oParamN.BloqueaDBasicos <> "" Then
            If oParamN.BloqueaDBasicos = True Then
                sL_DAccesoABasica = "1"
            Else
                sL_DAccesoABasica = "0"
            End If
        Else
            sL_DAccesoABasica = "0"
        End If

        If oParamN.ContratoXTercero = True Then
            mDSE = "1"
        Else
            mDSE = "0"
        End If

        If oParamN.VAmortizacion = True Then
            sL_MorosidadNoPC = "1"
        Else
            sL_MorosidadNoPC = "0"
        End If

        If oParamN.Alertas = True Then
            sLFP = "1"
        Else
            sLFP = "0"
        End If

        If oParamN.LectorCodigo <> "" Then
            If oParamN.LectorCodigo = True Then
                sLectorCodigo = "1"
            Else
                sLectorCodigo = "0"
            End If
        Else
            sLectorCodigo = "0"
        End If

        If oParamN.ReplicaContratos <> "" Then
            If oParamN.ReplicaContratos = True Then
                sL_ReplicarContrato = "1"
            Else
                sL_ReplicarContrato = "0"
            End If
        Else
            sL_ReplicarContrato = "0"
        End If

        If oParamN.ReasignaUsuario <> "" Then
            If oParamN.ReasignaUsuario = True Then
                sL_ReasignarUsuario = "1"
            Else
                sL_ReasignarUsuario = "0"
            End If
        Else
            sL_ReasignarUsuario = "0"
        End If

        msCmd = "SP_UPDConfiguracion '" & Trim(Idkatios) & "','" & Replace(Trim(oParamN.IUEmpresa), "'", "''") & "','" & Replace(Trim(oParamN.CtaPCurso), "'", "''") & "','" &
        Replace(Trim(oParamN.CtaCRCurso), "'", "''") & "','" & Replace(Trim(oParamN.CtaERecibidos), "'", "''") & "','" & sIncluirCtaCerrada & "','" & Replace(Trim(oParamN.Aproximacion), "'", "''") & "','" &
        Replace(Trim(oParamN.CtaEPagados), "'", "''") & "','" & Replace(Trim(oParamN.Ctivo), "'", "''") & "','" & Replace(Trim(oParamN.IURepresentante), "'", "''") & "','" & Replace(Trim(oParamN.IUAdministrativo), "'", "''") &
        "','" & Replace(Trim(oParamN.IdTrxPCuota), "'", "''") & "','" & Replace(Trim(oParamN.FLiqParcial), "'", "''") & "','" & Replace(Trim(oParamN.SuperUsuario), "'", "''") & "','" &
        Replace(Trim(oParamN.ModeloVenta), "'", "''") & "','" & Replace(Trim(oParamN.TDocIUEmpresa), "'", "''") & "'," & mDSE & "," & sL_MorosidadNoPC & "," &
        sLFP & ",'" & Replace(Trim(oParamN.UnidadTiempo), "'", "''") & "'," & sLectorCodigo & "," & sL_ReplicarContrato & "," & sL_ReasignarUsuario & "," &
        mDAlerta & "," & sLF & "," & sL_DAccesoABasica & ",'" & Replace(CStr(oParamN.KatiosFin.DTF), "'", "''") & "','" & Replace(CStr(oParamN.KatiosFin.SMLV), "'", "''") & "','" & Replace(CStr(oParamN.KatiosFin.USURA), "'", "''") & "','" & Replace(CStr(oParamN.KatiosTec.FVERSIONLOCAL), "'", "''") & "','" &
        Replace(Trim(oParamN.KatiosTec.RVERSIONLOCAL), "'", "''") & "','" & Replace(Trim(oParamN.KatiosTec.FTPDescarga), "'", "''") & "'"

        mRes = oSQLE.SQL_EjecutaSentencia(msCmd, mvNRegs, msg)
        Return mRes
    End Function

    Public Function fondeador_listaVA() As System.Xml.XmlDocument
        Dim sReturn As String
        Dim msCmd As String
        Dim mXmlResultado As Xml.XmlDocument
        Dim mvNRegs As Long
        Dim oSQLE As New GSQL(gsConexion)
        mXmlResultado = New Xml.XmlDocument
        Dim gDtaGlobal As Globales = Globales.GetInstance

        msCmd = " SELECT IdKatios,TDoc,NDoc,isnull(Anualidad,'') as Anualidad,isnull(Tasa,0) as Tasa,isnull(FReserva,0) as FReserva," &
                "isnull(Habiles, 0 ) as Habiles, ISNULL(IdCuentaFR,0) AS IdCuentaFR,isnull(AplicaIva,0) as AplicaIva,isnull(ISeguros,0) as ISeguros," &
                "Nombre,isnull(Cargo,'') as Cargo, ISNULL(FRAval,'') as ProcesoFR,ISNULL(FDMetodologiaPago,'') as Metodologia,ISNULL(FDCuentaRecaudo,'') AS CuentaRecaudo, " &
                "ISNULL(FDFechaPago,'') as FechaRecaudo,ISNULL(FReserva2,0) AS FReserva2, ISNULL(IdCuentaFR2, 0) AS IdCuentaFR2, ISNULL(FDSaldo, 0) AS FDSaldo," &
                "isnull(XMilContable,0) as XMilContable , ISNULL(FDPlantillas,'') as FDPlantillas, ISNULL(FDPlantillasN1,'')  as FDPlantillasN1," &
                "isnull(IncrementaDTF,0) as IncrementaDTF, ISNULL(FechaLimiteVTA,'') as FechaLimiteVTA, ISNULL(tipoCtivo,'')  as tipoCtivo, " &
                "ISNULL(XMLVALIDACIONES, '') AS XMLVALIDACIONES, ISNULL(condicionesOperacion, '') AS condicionesOperacion , ISNULL(aplicaReCompraParcial, 0) AS aplicaReCompraParcial, " &
                "ISNULL(estado, 0) AS estado FROM Fondeador LEFT JOIN TBLParametros TBP ON FDMetodologiaPago=TBP.Nivel AND TBP.Grupo=9  left join TBLParametros TBP1 On " &
                " FRAval = TBP1.Nivel and TBP1.Grupo=6 WHERE IDKATIOS='" & gsIdKatios & "' for xml auto"

        mXmlResultado = oSQLE.sql_SeleccionRegistrosXMLExplicit(msCmd, mvNRegs, sReturn)
        If mvNRegs = 0 Then
            Return mXmlResultado
        Else
            mXmlResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & mvNRegs & sReturn & "</DESCRIPCION></RESPUESTA>")
            Return mXmlResultado
        End If
    End Function

    Public Function fondeador_lista() As System.Xml.XmlDocument
        Dim sReturn As String
        Dim msCmd As String
        Dim mXmlResultado As Xml.XmlDocument
        Dim mvNRegs As Long
        Dim oSQLE As New GSQL(gsConexion)
        mXmlResultado = New Xml.XmlDocument
        Dim gDtaGlobal As Globales = Globales.GetInstance

        msCmd = " SELECT IdKatios,TDoc,NDoc,isnull(Anualidad,'') as Anualidad,isnull(Tasa,0) as Tasa,isnull(FReserva,0) as FReserva," &
                "isnull(Habiles, 0 ) as Habiles, ISNULL(IdCuentaFR,0) AS IdCuentaFR,isnull(AplicaIva,0) as AplicaIva,isnull(ISeguros,0) as ISeguros," &
                "Nombre,isnull(Cargo,'') as Cargo, ISNULL(FRAval,'') as ProcesoFR,ISNULL(FDMetodologiaPago,'') as Metodologia,ISNULL(FDCuentaRecaudo,'') AS CuentaRecaudo, " &
                "ISNULL(FDFechaPago,'') as FechaRecaudo,ISNULL(FReserva2,0) AS FReserva2, ISNULL(IdCuentaFR2, 0) AS IdCuentaFR2, ISNULL(FDSaldo, 0) AS FDSaldo," &
                "isnull(XMilContable,0) as XMilContable , ISNULL(FDPlantillas,'') as FDPlantillas, ISNULL(FDPlantillasN1,'')  as FDPlantillasN1," &
                "isnull(IncrementaDTF,0) as IncrementaDTF, ISNULL(FechaLimiteVTA,'') as FechaLimiteVTA, ISNULL(tipoCtivo,'')  as tipoCtivo, " &
                "ISNULL(XMLVALIDACIONES, '') AS XMLVALIDACIONES, ISNULL(condicionesOperacion, '') AS condicionesOperacion , ISNULL(aplicaReCompraParcial, 0) AS aplicaReCompraParcial, " &
                "ISNULL(estado, 0) AS estado, ISNULL(MetodologiaCont,'1') AS MetodologiaCont,ISNULL(CuotaTotal,'0') AS CuotaTotal,ISNULL(TipoFondeador,'1') AS TipoFondeador " &
                " FROM Fondeador WHERE IDKATIOS='" & gsIdKatios & "' for xml auto"

        mXmlResultado = oSQLE.sql_SeleccionRegistrosXMLExplicit(msCmd, mvNRegs, sReturn)
        If mvNRegs = 0 Then
            Return mXmlResultado
        Else
            mXmlResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & mvNRegs & sReturn & "</DESCRIPCION></RESPUESTA>")
            Return mXmlResultado
        End If
    End Function

    Public Function get_Fondeadores() As List(Of Fondeador)
        Dim oFondeadors As New NFondeador(gsConexion, gsIdKatios)
        Return oFondeadors.Fondeadores
    End Function

    Public Function get_FondeadoreXDocumentoTrx(ByVal isDocumento As String, ByVal oCmdEjecutar As SqlCommand) As Fondeador
        Dim oFondeadors As New NFondeador(gsConexion, gsIdKatios)
        Return oFondeadors.FondeadoreXDocumentoTrx(isDocumento, oCmdEjecutar)
    End Function

    Public Function get_FondeadoreXDocumento(ByVal isDocumento As String) As Fondeador
        Dim oFondeadors As New NFondeador(gsConexion, gsIdKatios)
        Return oFondeadors.FondeadoreXDocumento(isDocumento)
    End Function

    Public Function getPlantillasFondeador(ByVal isDocumento As String) As Xml.XmlElement
        Dim oFondeador As New NFondeador(gsConexion, gsIdKatios)
        Dim sReturn As Xml.XmlDocument = oFondeador.getPlantillasFondeador(isDocumento)
        Return sReturn.DocumentElement
    End Function

    Public Function getValorCapturaDinamica(isTDoc As String, isNDoc As String, isNAtributo As String, isIdKatios As String) As String
        Dim mvNRegs As Long
        Dim oSQLE As New GSQL(gsConexion)
        Dim msCmd As String
        Dim sReturn As String = ""
        msCmd = "select VALOR from ValoresCapturasDinamicas WHERE TDocUsuario='" & Replace(isTDoc, "'", "''") & "' and NDocUsuario='" & Replace(isNDoc, "'", "''") & "' and IdCaptura='" & Replace(isNAtributo, "'", "''") & "' and IdKatios='" & Replace(isIdKatios, "'", "''") & "'"
        Dim sValor As String
        sValor = oSQLE.sql_SeleccionValor(msCmd, mvNRegs, sReturn)
        Return sValor
    End Function

    Public Function registrar_CambioProyPagoDetalle(oPrestamo As PrisaDex.Prestamos, iProyVentasDetalle As ProYPagoDetalle, sNDocUsuarioActivo As String, sTDocUsuarioActivo As String) As ProYPagoDetalle
        Dim oRespuesta As ProYPagoDetalle = iProyVentasDetalle
        Dim oXMLPres As New Xml.XmlDocument
        Dim oSerializer As Xml.Serialization.XmlSerializer
        oSerializer = New Xml.Serialization.XmlSerializer(GetType(PrisaDex.Prestamos))
        Using oMs As New MemoryStream
            oSerializer.Serialize(oMs, oPrestamo)
            oMs.Flush()
            oMs.Seek(0, SeekOrigin.Begin)
            oXMLPres.Load(oMs)
        End Using
        oRespuesta.XMLTrx = oXMLPres.OuterXml
        Dim oXMLResp As Xml.XmlDocument = Me.ProyPagoDetalle_add(oRespuesta)
        Dim oRTA As New AdminXml(oXMLResp)
        If oRTA.XmlTraerValor("/RESPUESTA/ERROR") <> "0" Then
            oRespuesta.Ctivo = -1
            Return oRespuesta
        End If
        Return oRespuesta
    End Function

    Public Function empresa_AsociadaConfiguracion(ByVal sAsociada As String) As System.Xml.XmlDocument
        Dim mvNRegs As Long
        Dim msCmd As String
        Dim mXmlResultado As New Xml.XmlDocument
        Dim oXmlResultado As Xml.XmlDocument
        Dim oSQLE As New GSQL(gsConexion)
        Dim sReturn As String
        msCmd = " SELECT   * from katios with(nolock) "
        msCmd = msCmd & " where IdKatios='" & Replace(sAsociada, "'", "''") & "' for xml auto,type "
        oXmlResultado = oSQLE.sql_SeleccionRegistrosXML(msCmd, mvNRegs, sReturn)
        If mvNRegs = 0 Then
            Return oXmlResultado
        Else
            mXmlResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & mvNRegs & sReturn & "</DESCRIPCION></RESPUESTA>")
            Return mXmlResultado
        End If
    End Function

    Public Function getNTDocUsuario(ByVal isIdUsuario As String, ByVal isIdKatios As String) As String
        Dim mvNRegs As Long
        Dim oSQLE As New GSQL(gsConexion)
        Dim msCmd As String
        Dim sReturn As String = ""
        msCmd = "select TDOC from PERSONAS WITH(NOLOCK) WHERE NDoc='" & Replace(isIdUsuario, "'", "''") & "' AND IdKatios='" & Replace(isIdKatios, "'", "''") & "'"
        sReturn = oSQLE.sql_SeleccionValor(msCmd, mvNRegs, sReturn)
        Return sReturn
    End Function

    Public Function agregarValorCapturaDinamica(isTDoc As String, isNDoc As String, isNAtributo As String, isVAtributo As String,
                                         isIdKatios As String, Optional descripcion As String = "", Optional nProducto As String = "") As Xml.XmlDocument
        Dim mvNRegs As Long
        Dim bExiste As Boolean
        Dim msCmd As String
        Dim oXMLResp As Xml.XmlDocument
        Dim oSQLE As New GSQL(gsConexion)
        Dim sReturn As String = ""
        msCmd = ""
        oXMLResp = New Xml.XmlDocument
        Dim iExiste As Integer = 0
        If nProducto = "" Then
            Dim valorBuscar As Integer = Integer.Parse(oSQLE.sql_SeleccionValor("SELECT COUNT(*) FROM ValoresCapturasDinamicas WHERE IDKATIOS='" & Replace(isIdKatios, "'", "''") & "' AND TDocUsuario='" & Replace(isTDoc, "'", "''") & "' AND NDocUsuario='" & Replace(isNDoc, "'", "''") & "' AND IdCaptura='" & Replace(isNAtributo, "'", "''") & "'",
                  mvNRegs, sReturn))
            If valorBuscar > 0 Then
                iExiste = 1
            End If
        End If
        If iExiste <> 0 Then
            msCmd = "UPDATE ValoresCapturasDinamicas SET Valor='" & Replace(isVAtributo, "'", "''") & "' WHERE    "
            msCmd = msCmd & "IdKatios='" & Replace(isIdKatios, "'", "''") & "' AND  "
            msCmd = msCmd & "TDocUsuario='" & Replace(isTDoc, "'", "''") & "' AND  "
            msCmd = msCmd & "NDocUsuario='" & Replace(isNDoc, "'", "''") & "' AND  "
            msCmd = msCmd & "IdCaptura='" & Replace(isNAtributo, "'", "''") & "'  "
        Else
            msCmd = "INSERT INTO ValoresCapturasDinamicas(IdKatios,TDocUsuario,NDocUsuario,IdCaptura,Descripcion,noProducto,Valor) VALUES ("
            msCmd = msCmd & "'" & Replace(isIdKatios, "'", "''") & "',"
            msCmd = msCmd & "'" & Replace(isTDoc, "'", "''") & "',"
            msCmd = msCmd & "'" & Replace(isNDoc, "'", "''") & "',"
            msCmd = msCmd & "'" & Replace(isNAtributo, "'", "''") & "',"
            msCmd = msCmd & "'" & Replace(descripcion, "'", "''") & "',"
            msCmd = msCmd & "'" & Replace(nProducto, "'", "''") & "',"
            msCmd = msCmd & "'" & Replace(isVAtributo, "'", "''") & "')"
        End If

        bExiste = oSQLE.SQL_EjecutaSentencia(msCmd, mvNRegs, sReturn)
        If bExiste Then
            oXMLResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oXMLResp.LoadXml("<RESPUESTA><ERROR>12</ERROR></RESPUESTA>")
        End If
        Return (oXMLResp)
    End Function

    Public Function get_PersonaxIDGeneralNTrx(ByVal sTDoc As String, ByVal sNDoc As String, ByVal oCmdEjecutar As SqlCommand) As PNatural
        Dim oPNaturals As New NPersona(gsConexion, gsIdKatios)
        Return oPNaturals.get_PersonaxIDGeneralNTrx(sTDoc, sNDoc, oCmdEjecutar)
    End Function

    Public Function get_PersonaxIDGeneralN(ByVal sTDoc As String, ByVal sNDoc As String) As PNatural
        Dim oPNaturals As New NPersona(gsConexion, gsIdKatios)
        Return oPNaturals.get_PersonaxIDGeneralN(sTDoc, sNDoc)
    End Function

    Public Function empresa_getCapturasDinamicasEmp(isIdKatios As String) As Xml.XmlDocument

        Dim mvNRegs As Long
        Dim oSQLE As New GSQL(gsConexion)
        Dim msCmd As String
        Dim sReturn As String = ""

        msCmd = "select Tipo, Nombre ,Descripcion,TipoDato,Opciones from CaptDinamicasXFondo WHERE IDKATIOS='" & Replace(isIdKatios, "'", "''") & "' AND Tipo in ('FinAct','FinGas','FinIng','FinPas','General','Ocupacion') FOR xml auto, type"

        Return oSQLE.sql_SeleccionRegistrosXML(msCmd, mvNRegs, sReturn)
    End Function

    Public Function actualizarValoresCapturasDinamicasLocal(isIdKatios As String) As Xml.XmlDocument

        Dim mvNRegs As Long
        Dim oSQLE As New GSQL(gsConexion)
        Dim msCmd As String
        Dim sReturn As String = ""
        msCmd = "select * from ValoresCapturasDinamicas WHERE IDKATIOS='" & Replace(isIdKatios, "'", "''") & "' FOR xml auto, type"

        Return oSQLE.sql_SeleccionRegistrosXML(msCmd, mvNRegs, sReturn)
    End Function

    Public Function getPersonasCTA(isValor As String, isIdKatios As String, isLLave As Boolean, Optional isTipoEntidad As String = "") As Xml.XmlDocument
        Dim mvNRegs As Long
        Dim oSQLE As New GSQL(gsConexion)
        Dim msCmd As String
        Dim sReturn As String = ""
        Dim strTipo As String
        msCmd = "SELECT TDOC FROM PERSONA per WITH(NOLOCK) WHERE per.NDOC='" & Replace(isValor, "'", "''") & "' AND per.IDKATIOS='" & Idkatios & "'"
        strTipo = oSQLE.sql_SeleccionValor(msCmd, 0, "")

        msCmd = "SELECT TOP 10 personas.* " &
                "FROM ( " &
                "SELECT DISTINCT " &
                "PER.tdoc , "

        If isTipoEntidad.Trim().ToUpper() = "PAGADURIA" Then
            msCmd &= " PG.CodigoPag AS ndoc, cast(PER.tdoc as varchar)+'-'+cast(PG.CodigoPag as varchar) as tndoc"
        Else
            msCmd &= " PER.ndoc, PER.tdoc+'-'+PER.ndoc as tndoc "
        End If

        msCmd &= " , PER.clave , PER.nombres , " &
                "USM.Nomperfil as perfil , " &
                "PER.estado , " &
                "RTRIM(LTRIM(PER.tipo)) AS tipo, " &
                "PER.Celular, " &
                "ISNULL(PNG.PERNombres,'') AS PERNombres, " &
                "ISNULL(PNG.PERApellidos,'') AS PERApellidos, " &
                "PNG.PERFechaNacimiento AS PERNacimiento " &
                " FROM PERSONAS PER WITH(NOLOCK) "
        If isTipoEntidad.Trim().ToUpper() = "FONDEADOR" Then
            msCmd &= " INNER JOIN Fondeador FN WITH(NOLOCK) ON PER.IdKatios=FN.IdKatios AND PER.TDoc=FN.TDoc AND PER.NDoc=FN.NDoc "
        ElseIf isTipoEntidad.Trim().ToUpper() = "PAGADURIA" Then
            msCmd &= " INNER JOIN PagaduriaVF PG WITH(NOLOCK) ON PER.IdKatios=PG.IdKatios AND PER.TDoc=PG.TDoc AND PER.NDoc=PG.NDoc "
        End If

        msCmd &= " LEFT JOIN PNGENERAL PNG WITH(NOLOCK) ON PER.IdKatios=PNG.idKatios AND PER.TDoc=PNG.TDoc AND PER.NDoc=PNG.NDoc " &
           " LEFT JOIN UsuariosSistema USM WITH(NOLOCK) ON PER.IdKatios=USM.idKatios AND PER.TDoc=USM.TDoc AND PER.NDoc=USM.NDoc " &
           " WHERE PER.idkatios='" & Replace(isIdKatios, "'", "''") & "' "
        If isTipoEntidad.Trim().ToUpper() = "CLIENTE" AndAlso IsNumeric(strTipo) AndAlso strTipo <> 3 Then
            msCmd &= " AND PER.TDoc='1' "
        ElseIf isTipoEntidad.Trim().ToUpper() = "CLIENTE" AndAlso IsNumeric(strTipo) AndAlso strTipo = 3 Then
            msCmd &= " AND PER.TDoc='3' "
        End If

        If isTipoEntidad.Trim().ToUpper() = "PAGADURIA" Then
            msCmd = msCmd & " AND (PG.CodigoPag = '" & Replace(isValor, "'", "''") & "' or PG.nombre LIKE'%" & Replace(isValor, "'", "''") & "%') "
        Else
            msCmd = msCmd & " AND (PER.ndoc = '" & Replace(isValor, "'", "''") & "' or nombres LIKE'%" & Replace(isValor, "'", "''") & "%') "
        End If
        msCmd = msCmd & " ) as personas FOR xml auto, type"

        Return oSQLE.sql_SeleccionRegistrosXML(msCmd, mvNRegs, sReturn)
    End Function

    Public Function empresa_getUsuarioBusqueda(isIdUsuario As String, isIdKatios As String) As Xml.XmlDocument
        Dim mvNRegs As Long
        Dim oSQLE As New GSQL(gsConexion)
        Dim msCmd As String
        Dim sReturn As String = ""
        If isIdUsuario.Contains("-") Then
            msCmd = "SELECT tdoc , ndoc FROM Personas WITH(NOLOCK) WHERE idkatios='" & Replace(isIdKatios, "'", "''") & "' AND (ndoc LIKE'%" & Replace(isIdUsuario.Split("-").ElementAt(1).ToString(), "'", "''") & "%') FOR xml auto, type"
        Else
            msCmd = "SELECT tdoc , ndoc FROM Personas WITH(NOLOCK) WHERE idkatios='" & Replace(isIdKatios, "'", "''") & "' AND (ndoc LIKE'%" & Replace(isIdUsuario, "'", "''") & "%' or nombres LIKE'%" & Replace(isIdUsuario, "'", "''") & "%') FOR xml auto, type"
        End If
        Return oSQLE.sql_SeleccionRegistrosXML(msCmd, mvNRegs, sReturn)
    End Function

    Public Function empresa_getPersona(isTDocNDoc As String, isIdKatios As String, ibDetalle As Boolean) As Persona
        Dim oPersonaN As NPersona
        Dim oSQLE As New GSQL(gsConexion)
        oPersonaN = New NPersona(gsConexion, isIdKatios)
        Return oPersonaN.get_Persona(isTDocNDoc.Split("-").ToArray.ElementAt(0), isTDocNDoc.Split("-").ToArray.ElementAt(1), ibDetalle)
    End Function

    Public Function empresa_getPersonaXml(isTDocNDoc As String, isIdKatios As String, ibDetalle As Boolean) As Xml.XmlDocument
        Dim oPersonaN As NPersona
        Dim oSQLE As New GSQL(gsConexion)
        oPersonaN = New NPersona(gsConexion, isIdKatios)
        Return oPersonaN.get_PersonaXml(isTDocNDoc.Split("-").ToArray.ElementAt(0), isTDocNDoc.Split("-").ToArray.ElementAt(1), ibDetalle)
    End Function

    Public Function get_Prestamos() As Xml.XmlDocument
        Dim sReturn As String
        Dim msCmd As String
        Dim mXmlResultado As Xml.XmlDocument
        Dim mvNRegs As Long
        Dim oSQLE As New GSQL(gsConexion)
        mXmlResultado = New Xml.XmlDocument
        Dim gDtaGlobal As Globales = Globales.GetInstance

        msCmd = " SELECT * FROM Prestamos with(nolock) WHERE IDKATIOS='" & gsIdKatios & "' for xml auto"

        mXmlResultado = oSQLE.sql_SeleccionRegistrosXMLExplicit(msCmd, mvNRegs, sReturn)
        If mvNRegs = 0 Then
            Return mXmlResultado
        Else
            mXmlResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & mvNRegs & sReturn & "</DESCRIPCION></RESPUESTA>")
            Return mXmlResultado
        End If

    End Function

    Public Function get_PrestamosxEstado(idEstado As String) As Xml.XmlDocument
        Dim sReturn As String
        Dim msCmd As String
        Dim mXmlResultado As Xml.XmlDocument
        Dim mvNRegs As Long
        Dim oSQLE As New GSQL(gsConexion)
        mXmlResultado = New Xml.XmlDocument
        Dim gDtaGlobal As Globales = Globales.GetInstance

        msCmd = " SELECT * FROM Prstms P  with(nolock) INNER JOIN TProcesos T ON RTRIM(T.Ctivo) =P.IdPrestamo AND T.IDKatios=P.IdKatios " &
                " WHERE P.IDKATIOS='" & Idkatios & "' AND T.SubEstado='" & Replace(idEstado, "'", "''") & "' for xml auto"

        mXmlResultado = oSQLE.sql_SeleccionRegistrosXMLExplicit(msCmd, mvNRegs, sReturn)
        If mvNRegs = 0 Then
            Return mXmlResultado
        Else
            mXmlResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & mvNRegs & sReturn & "</DESCRIPCION></RESPUESTA>")
            Return mXmlResultado
        End If
    End Function

    Public Function get_PrestamosxEmpresa() As Xml.XmlDocument
        Dim sReturn As String
        Dim msCmd As String
        Dim mXmlResultado As Xml.XmlDocument
        Dim mvNRegs As Long
        Dim oSQLE As New GSQL(gsConexion)
        mXmlResultado = New Xml.XmlDocument
        Dim gDtaGlobal As Globales = Globales.GetInstance

        msCmd = " SELECT P.IdPrestamo ,P.FechaInicial, P.Ctivo , P.Interes , p.Plazo , p.CapitalSolicitado , p.CapitalInicial , p.SaldoInicial, " &
                " p.ValorCuotaCorriente , p.ValorCuotaTotal , p.DIASVENCIDOS , p.EdadMora , s.Cpagadas , s.Ccausadas , s.FechaUltimoPago , s.SaldoAFavor , s.SaldoCapital , s.SCAK , s.SCAI , s.SCActual , s.IMTOTAL , s.KPAGADO , S.IPAGADO , S.BUsura " &
                " FROM Prstms P WITH(NOLOCK) INNER JOIN"
        msCmd = msCmd & " PrstmsSaldos S WITH(NOLOCK) ON P.IdPrestamo = S.IdPrestamo "

        msCmd = msCmd & " AND P.IdKatios = S.IDKATIOS " &
                " WHERE p.IDKATIOS='" & gsIdKatios & "' FOR XML raw , type "

        mXmlResultado = oSQLE.sql_SeleccionRegistrosXMLExplicit(msCmd, mvNRegs, sReturn)
        If mvNRegs = 0 Then
            Return mXmlResultado
        Else
            mXmlResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & mvNRegs & sReturn & "</DESCRIPCION></RESPUESTA>")
            Return mXmlResultado
        End If
    End Function

End Class
