Imports System
Imports System.data
Imports System.data.sqlclient
Imports System.configuration
Imports Fachada.wfAcciones
Imports ElraZo
Imports PrisaDex
Imports Trace

Partial Public Class FRNKatios

  Public Function AddIP(ByVal sIP As String, ByVal sActivo As String) As System.Xml.XmlDocument


    Dim iID As Long
    Dim oSQL As New GSQL(gsConexion)
    Dim sSQL, sRta As String
    Dim oRtaXML As New System.Xml.XmlDocument
    Dim sError As String

    sSQL = "INSERT INTO IPVALIDAS VALUES('" + Idkatios + "','" + Replace(sIP, "'", "''") + "','" + Replace(sActivo, "'", "''") + "')"

    If (oSQL.SQL_EjecutaSentencia(sSQL, iID, sError) = True) Then
      sRta = "<RESPUESTA><ERROR>0</ERROR></RESPUESTA>"
      oRtaXML.LoadXml(sRta)
      Return oRtaXML
    Else
      sRta = "<RESPUESTA><ERROR>" & iID & " </ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>"
      oRtaXML.LoadXml(sRta)
      Return oRtaXML
    End If

  End Function
  Public Function getConfiguracionMovil() As System.Xml.XmlDocument


    Dim iID As Long
    Dim sSolicitud As String

    Dim sRta As String
    Dim oRtaXML As New System.Xml.XmlDocument
    Dim oXsol As New System.Xml.XmlDocument

    Dim oSQL As GSQL
    Dim sError As String
    sRta = "<RESPUESTA>"
    sSolicitud = ""
    oXsol = New System.Xml.XmlDocument
    Dim sConsulta As String = ""
    oSQL = New GSQL(gsConexion)
    Dim sSQL As String

    sSQL = " SELECT AutenticacionMovil, LeeCodBarMovil FROM KATIOS WHERE IDKATIOS='" + Idkatios + "' FOR XML AUTO,TYPE"


    oXsol = oSQL.sql_SeleccionRegistrosXML(sSQL, iID, sError)


    If Not oXsol.SelectSingleNode("RESPUESTA/KATIOS") Is Nothing Then

      If Not oXsol.SelectSingleNode("RESPUESTA/KATIOS").Attributes("AutenticacionMovil") Is Nothing And
          Not oXsol.SelectSingleNode("RESPUESTA/KATIOS").Attributes("LeeCodBarMovil") Is Nothing Then

        sRta = sRta + "<AUTENTICACIONMOVIL>" + oXsol.SelectSingleNode("RESPUESTA/KATIOS").Attributes("AutenticacionMovil").Value + "</AUTENTICACIONMOVIL>"
        sRta = sRta + "<LEECODBARMOVIL>" + oXsol.SelectSingleNode("RESPUESTA/KATIOS").Attributes("LeeCodBarMovil").Value + "</LEECODBARMOVIL>"

      Else
        sRta = sRta + "<LEECODBARMOVIL>0</LEECODBARMOVIL>"
        sRta = sRta + "<AUTENTICACIONMOVIL>0</AUTENTICACIONMOVIL>"
      End If

    Else
      sRta = sRta + "<LEECODBARMOVIL>0</LEECODBARMOVIL>"
      sRta = sRta + "<AUTENTICACIONMOVIL>0</AUTENTICACIONMOVIL>"

    End If

    sRta = sRta + "</RESPUESTA>"
    oRtaXML.LoadXml(sRta)


    Try

      oSQL.closeConnection()
      oSQL = Nothing

    Catch ex As Exception

    End Try

    Return oRtaXML

  End Function
  Function empresa_AddPersonaMovil(ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNombre As String, ByVal sPerNombres As String, ByVal sPerApellidos As String, ByVal isNombre1 As String, ByVal isNombre2 As String, ByVal isApellido1 As String, ByVal isApellido2 As String, ByVal isCelular As String, ByVal isEmail As String, ByVal isFechaNacimiento As String, ByVal isFechaExp As String) As System.Xml.XmlDocument

    Dim y As New System.Xml.XmlDocument
    Dim x As New System.Xml.XmlDocument
    Dim isSQL As String
    Dim ipError As Long
    Dim isError As String
    Dim oSQL As New GSQL(gsConexion)
    Dim vGlo As Globales
    Dim PNombre As String


    vGlo = Globales.GetInstance

    Dim sClave As String = isTDoc + isNDoc
    If isNDoc.Length < 4 Then

      sClave = "9999"

    End If

    If isTDoc.Equals("3") Then

      PNombre = "JURIDICA"

    Else
      PNombre = "NATURAL"

    End If

    isSQL = "INSERT INTO PERSONAS (idkatios, TDoc, NDoc, Nombres,  Celular, TipoPersona  , email , clave , PERFechaExpedicion ) values ("
    isSQL = isSQL & "'" & gsIdKatios & "',"
    isSQL = isSQL & "'" & Replace(isTDoc, "'", "''") & "',"
    isSQL = isSQL & "'" & Replace(isNDoc, "'", "''") & "',"
    isSQL = isSQL & "'" & Replace(isNombre, "'", "''") & "',"
    isSQL = isSQL & "'" & Replace(isCelular, "'", "''") & "',"
    isSQL = isSQL & "'" & PNombre & "',"
    isSQL = isSQL & "'" & Replace(isEmail, "'", "''") & "',"
    isSQL = isSQL & "'" & Replace(Right(Trim(sClave), 4), "'", "''") & "',"
    isSQL = isSQL & "'" & Replace(isFechaExp, "'", "''")

    isSQL = isSQL & "' ) "
    If oSQL.SQL_EjecutaSentencia(isSQL, ipError, isError) Then

      If isTDoc.Equals("1") Or isTDoc.Trim.Equals("2") Then

        isSQL = "INSERT INTO PNGeneral (idkatios, TDOC, NDOC, PERNOMBRES, PERAPELLIDOS , PERNombre1 , PERNombre2 , PERApellido1, PERApellido2,PERFechaNacimiento) values ("
        isSQL = isSQL & "'" & gsIdKatios & "',"
        isSQL = isSQL & "'" & Replace(isTDoc, "'", "''") & "',"
        isSQL = isSQL & "'" & Replace(isNDoc, "'", "''") & "',"
        isSQL = isSQL & "'" & Replace(sPerNombres, "'", "''") & "',"
        isSQL = isSQL & "'" & Replace(sPerApellidos, "'", "''") & "',"
        isSQL = isSQL & "'" & Replace(isNombre1, "'", "''") & "',"
        isSQL = isSQL & "'" & Replace(isNombre2, "'", "''") & "',"
        isSQL = isSQL & "'" & Replace(isApellido1, "'", "''") & "',"
        isSQL = isSQL & "'" & Replace(isApellido2, "'", "''") & "',"
        isSQL = isSQL & "'" & Replace(isFechaNacimiento, "'", "''")
        isSQL = isSQL & "')"
      Else
        isSQL = "INSERT INTO PJGeneral (idkatios, TDOC, NDOC) values ("
        isSQL = isSQL & "'" & gsIdKatios & "',"
        isSQL = isSQL & "'" & Replace(isTDoc, "'", "''") & "',"
        isSQL = isSQL & "'" & Replace(isNDoc, "'", "''") & "')"

      End If

      If oSQL.SQL_EjecutaSentencia(isSQL, ipError, isError) Then
        Dim isSQL2 As String
        Dim isSQL3 As String


        isSQL2 = "INSERT INTO POcupacion (idkatios, TDOC, NDOC) values ("
        isSQL2 = isSQL2 & "'" & gsIdKatios & "',"
        isSQL2 = isSQL2 & "'" & Replace(isTDoc, "'", "''") & "',"
        isSQL2 = isSQL2 & "'" & Replace(isNDoc, "'", "''") & "')"


        isSQL3 = "INSERT INTO PFinancieros (idkatios, TDOC, NDOC) values ("
        isSQL3 = isSQL3 & "'" & gsIdKatios & "',"
        isSQL3 = isSQL3 & "'" & Replace(isTDoc, "'", "''") & "',"
        isSQL3 = isSQL3 & "'" & Replace(isNDoc, "'", "''") & "')"

        If oSQL.SQL_EjecutaSentencia(isSQL3, ipError, isError) And oSQL.SQL_EjecutaSentencia(isSQL2, ipError, isError) Then

          x.LoadXml("<RESPUESTA><ERROR>0</ERROR><CONTENIDO><NDOC>" + isNDoc + "</NDOC></CONTENIDO></RESPUESTA>")
          Return x

        Else
          Return vGlo.ArmarRtaError("10003", CStr(ipError) + isError)
        End If

      Else
        Dim isErrorIns As String = CStr(ipError) + isError
        oSQL.SQL_EjecutaSentencia("DELETE FROM PERSONAS WHERE idkatios='" & gsIdKatios & "' AND TDoc='" & Replace(isTDoc, "'", "''") & "' AND NDoc='" & Replace(isNDoc, "'", "''") & "'", ipError, isError)
        Return vGlo.ArmarRtaError("10003", isErrorIns)
      End If


    Else
      Return vGlo.ArmarRtaError("10003", CStr(ipError) + isError)
    End If

  End Function
  Function empresa_UPDPersonaMovil(ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNombre As String, ByVal sPerNombres As String, ByVal sPerApellidos As String, ByVal isNombre1 As String, ByVal isNombre2 As String, ByVal isApellido1 As String, ByVal isApellido2 As String, ByVal isCelular As String, ByVal isEmail As String, ByVal isFechaNacimiento As String, ByVal isFechaExp As String) As System.Xml.XmlDocument

    Dim y As New System.Xml.XmlDocument
    Dim x As New System.Xml.XmlDocument
    Dim isSQL, kSQL As String
    Dim ipError As Long
    Dim isError As String
    Dim oSQL As New GSQL(gsConexion)
    Dim vGlo As Globales
    Dim PNombre As String

    vGlo = Globales.GetInstance

    If isTDoc.Equals("3") Then

      PNombre = "JURIDICA"

    Else
      PNombre = "NATURAL"

    End If

    isSQL = "UPDATE PERSONAS " &
            "SET Nombres='" & Replace(isNombre, "'", "''") & "' , " &
            "Celular='" & Replace(isCelular, "'", "''") & "' , " &
            "email='" & Replace(isEmail, "'", "''") & "' , " &
            "PERFechaExpedicion='" & Replace(isFechaExp, "'", "''") & "' " &
            "WHERE NDoc ='" & Replace(isNDoc.Trim, "'", "''") & "' and TDoc='" & Replace(isTDoc.Trim, "'", "''") & "' and idkatios='" & Replace(isIdKatios.Trim, "'", "''") & "' "

    If oSQL.SQL_EjecutaSentencia(isSQL, ipError, isError) Then

      If isTDoc.Equals("1") Or isTDoc.Trim.Equals("2") Then
        isSQL = "UPDATE PNGeneral " &
              "SET PERNOMBRES= '" & Replace(sPerNombres, "'", "''") & "' , " &
              "PERAPELLIDOS='" & Replace(sPerApellidos, "'", "''") & "' , " &
              "PERNombre1='" & Replace(isNombre1, "'", "''") & "' , " &
              "PERNombre2='" & Replace(isNombre2, "'", "''") & "'  , " &
              "PERApellido1='" & Replace(isApellido1, "'", "''") & "' , " &
              "PERApellido2='" & Replace(isApellido2, "'", "''") & "' , " &
              "PERFechaNacimiento='" & Replace(isFechaNacimiento, "'", "''") & "' " &
              "WHERE NDoc ='" & Replace(isNDoc.Trim, "'", "''") & "' and TDoc='" & Replace(isTDoc.Trim, "'", "''") & "' and idkatios='" & Replace(isIdKatios.Trim, "'", "''") & "' "
      End If


      If oSQL.SQL_EjecutaSentencia(isSQL, ipError, isError) Then
        x.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Return x
      Else
        Return vGlo.ArmarRtaError("10003", CStr(ipError) + isError)
      End If


    Else
      Return vGlo.ArmarRtaError("10003", CStr(ipError) + isError)
    End If

  End Function
  Function empresa_AddSolicitudTemporal(ByVal isIdKatios As String, ByVal sDocParametros As String) As System.Xml.XmlDocument

    Dim ipError As Long
    Dim isIdent, isError As String
    Dim Pagaduria, Originador, Oficina, Comercial, Producto, Segmento, CCTitular, PersTipo, PersCC, Valor, Plazo, IngresosTitular As String
    Dim oSQL As New GSQL(gsConexion)
    Dim vGlo As Globales
    Dim oXsol, oXTVar As New System.Xml.XmlDocument
    Dim ioTrans As SqlClient.SqlCommand
    Dim x, y As String
    Dim iRet As Boolean


    oXsol.LoadXml(sDocParametros)
    iRet = False
    ioTrans = oSQL.crearTransaccion(ipError, isError)

    If ioTrans Is Nothing Then
      oSQL.closeConnection()
      Return Nothing
    Else
      vGlo = Globales.GetInstance
      If Not oXsol.SelectSingleNode("SOLICITUD/PAGADURIA") Is Nothing Then
        Pagaduria = oXsol.SelectSingleNode("SOLICITUD/PAGADURIA").InnerText
      End If
      If Not oXsol.SelectSingleNode("SOLICITUD/ORIGINADOR") Is Nothing Then
        Originador = oXsol.SelectSingleNode("SOLICITUD/ORIGINADOR").InnerText
      End If
      If Not oXsol.SelectSingleNode("SOLICITUD/PRODUCTO") Is Nothing Then
        Producto = oXsol.SelectSingleNode("SOLICITUD/PRODUCTO").InnerText
      End If
      If Not oXsol.SelectSingleNode("SOLICITUD/SEGMENTO") Is Nothing Then
        Segmento = oXsol.SelectSingleNode("SOLICITUD/SEGMENTO").InnerText
      End If
      If Not oXsol.SelectSingleNode("SOLICITUD/OFICINA") Is Nothing Then
        Oficina = oXsol.SelectSingleNode("SOLICITUD/OFICINA").InnerText
      End If
      If Not oXsol.SelectSingleNode("SOLICITUD/COMERCIAL") Is Nothing Then
        Comercial = oXsol.SelectSingleNode("SOLICITUD/COMERCIAL").InnerText
      End If
      If Not oXsol.SelectSingleNode("SOLICITUD/VALOR") Is Nothing Then
        Valor = oXsol.SelectSingleNode("SOLICITUD/VALOR").InnerText
      End If
      If Not oXsol.SelectSingleNode("SOLICITUD/PLAZO") Is Nothing Then
        Plazo = oXsol.SelectSingleNode("SOLICITUD/PLAZO").InnerText
      End If
      If Not oXsol.SelectSingleNode("SOLICITUD/CCTITULAR") Is Nothing Then
        CCTitular = oXsol.SelectSingleNode("SOLICITUD/CCTITULAR").InnerText
      End If
      If Not oXsol.SelectSingleNode("SOLICITUD/TXT_IngresosT") Is Nothing Then
        IngresosTitular = oXsol.SelectSingleNode("SOLICITUD/TXT_IngresosT").InnerText
      End If
      'Grabar en solicitudes temporal ENC_SOL_TEMP
      'Grabar los Referneciados en el DET_SOL_TEMP

      'Solicitud Principal
      x = "INSERT INTO ENC_SOL_TEMP (idkatios, Pagaduria, Originador, Producto, Segmento,  Oficina, Comercial  , Valor , Plazo , CCTitular, IngresosTitular) values ("
      x = x & "'" & gsIdKatios & "',"
      x = x & "'" & Replace(Pagaduria, "'", "''") & "',"
      x = x & "'" & Replace(Originador, "'", "''") & "',"
      x = x & "'" & Replace(Producto, "'", "''") & "',"
      x = x & "'" & Replace(Segmento, "'", "''") & "',"
      x = x & "'" & Replace(Oficina, "'", "''") & "',"
      x = x & "'" & Replace(Comercial, "'", "''") & "',"
      x = x & "'" & Replace(Valor, "'", "''") & "',"
      x = x & "'" & Replace(Plazo, "'", "''") & "',"
      x = x & "'" & Replace(CCTitular, "'", "''") & "',"
      x = x & "'" & Replace(IngresosTitular, "'", "''")
      x = x & "' ) "

      If oSQL.SQL_EjecutaSentencia(x, ioTrans, ipError, isError) Then
        y = "SELECT @@IDENTITY"
        isIdent = oSQL.sql_SeleccionValor(y, ioTrans, ipError, isError)
        For Each item As System.Xml.XmlNode In oXsol.SelectNodes("SOLICITUD/PERSONAS/PERSONA")
          If Not item.Attributes("TIPOPERSONA") Is Nothing Then
            PersTipo = item.Attributes("TIPOPERSONA").Value
          Else
            PersTipo = ""
          End If
          If Not item.Attributes("DOCUMENTO") Is Nothing Then
            PersCC = item.Attributes("DOCUMENTO").Value
          Else
            PersCC = ""
          End If


          'Solicitudes Referenciandos de Codeudores (Bienes raices...)
          y = "INSERT INTO DET_SOL_TEMP (idkatios, TipoPersona, CCPersona,CodigoEncabezado) values ("
          y = y & "'" & gsIdKatios & "',"
          y = y & "'" & Replace(PersTipo, "'", "''") & "',"
          y = y & "'" & Replace(PersCC, "'", "''") & "',"
          y = y & "'" & isIdent & "')"
          If oSQL.SQL_EjecutaSentencia(y, ioTrans, ipError, isError) Then
            iRet = True
          Else
            iRet = False
            Exit For
          End If
        Next
        If Not iRet Then

          oXTVar.LoadXml(vGlo.ArmarRtaError("10003", CStr(ipError) + isError).OuterXml)

        Else

          oXTVar.LoadXml("<RESPUESTA><ERROR>0</ERROR><CODIGO>" + isIdent + "</CODIGO></RESPUESTA>")

        End If

      Else
        oXTVar.LoadXml(vGlo.ArmarRtaError("10003", CStr(ipError) + isError).OuterXml)

      End If

      If CBool(ipError) OrElse Not iRet Then
        ioTrans.Transaction.Rollback()
        oSQL.closeConnection()
      Else
        ioTrans.Transaction.Commit()
        oSQL.closeConnection()

      End If

      Return oXTVar

    End If

  End Function
  Public Function get_PagaduriasInfoMovil() As System.Xml.XmlDocument

    Dim iID As Long
    Dim oSQL As New GSQL(gsConexion)
    Dim sSQL, sError As String
    sError = ""
    sSQL = "SELECT KaAsociada AS 'EmpresaAsociada', CodigoPag AS 'codigo', Nombre AS 'Descripcion' , productos, Segmentos FROM PagaduriaVF WHERE IdKatios = '" + Idkatios + "' ORDER BY Nombre FOR XML AUTO,TYPE"

    Return oSQL.sql_SeleccionRegistrosXML(sSQL, iID, sError)

  End Function
  Function getTableroContolMovil(ByVal isTDoc As String, ByVal isNDoc As String) As System.Xml.XmlDocument

    Dim iID As Long
    Dim oXsol, oXsol2 As New System.Xml.XmlDocument
    Dim Comando As SqlClient.SqlCommand
    Dim oSQL As New GSQL(gsConexion)

    Dim prmParam As New SqlClient.SqlParameter
    Dim sError As String

    Comando = oSQL.crearComando(iID, sError)

    'VALIDA CREACION DE COMANDO
    If Comando Is Nothing Then

      oSQL.closeConnection()
      Return Nothing
    End If

    'ASIGNA PROPIDEDADES PARA EL COMANDO
    Comando.CommandType = CommandType.StoredProcedure
    Comando.CommandText = "SP_GetTableroControlMovil"

    prmParam = Comando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
    prmParam.Value = gsIdKatios

    prmParam = Comando.Parameters.Add("@TDoc", SqlDbType.VarChar)
    prmParam.Value = isTDoc

    prmParam = Comando.Parameters.Add("@NDoc", SqlDbType.VarChar)
    prmParam.Value = isNDoc

    Dim Validar As New System.Xml.XmlDocument

    Validar = oSQL.sql_SeleccionRegistrosXMLExplicit(Comando, iID, sError, False)

    Try

      Comando.Connection.Close()
      oSQL.closeConnection()

    Catch ex As Exception

    End Try

    Return Validar

  End Function
  Function getInformacionComercial(ByVal isTDoc As String, ByVal isNDoc As String) As System.Xml.XmlDocument
    Dim iID As Long
    Dim iSQL As String
    Dim sError As String
    Dim oDoc As New System.Xml.XmlDocument
    Dim oSQL As New GSQL(gsConexion)


    iSQL = "select p.NDoc as NDocComercial , p.TDoc as TDocComercial , c.codOficina , ofi.OFNombre , p.Nombres as NombresComercial , ofi.OFCodigo  from Comerciales C with(nolock) inner join Personas P with(nolock)"

    iSQL += " on P.TDoc = C.TDoc and p.NDoc = c.NDoc and p.IdKatios = c.idKatios inner join "

    iSQL += " Oficinas ofi with(nolock) on ofi.OFCodigo = c.codOficina and ofi.IdKatios = c.idKatios  where"

    iSQL += " c.NDoc = '" + Replace(isNDoc.Trim, "'", "''") + "' and c.TDoc = '" + Replace(isTDoc.Trim, "'", "''") + "' and c.idKatios = '" + Idkatios.Trim + "' FOR XML RAW,TYPE "


    oDoc = oSQL.sql_SeleccionRegistrosXML(iSQL, iID, sError)
    Try

      oSQL.closeConnection()
      oSQL = Nothing

    Catch ex As Exception

    End Try

    Return oDoc


  End Function
  Public Function get_IDEmpresasAsociadas()

    Dim iID As Long
    Dim oSQL As New GSQL(gsConexion)
    Dim prmParam As New SqlClient.SqlParameter
    Dim sError As String
    Dim iSQL As String

    iSQL = "SELECT LTRIM(RTRIM(IdKatios)) as IdKatios , LTRIM(RTRIM(Empresa)) as Empresa FROM  Katios K WITH(NOLOCK) FOR XML AUTO,TYPE"


    Return oSQL.sql_SeleccionRegistrosXML(iSQL, iID, sError)

  End Function
  Function getSolicitudTemporal(ByVal sIdEncabezado As String) As System.Xml.XmlDocument

    Dim iID As Long
    Dim oDoc, oRta As New System.Xml.XmlDocument
    Dim sError As String
    Dim oSQL As New GSQL(gsConexion)
    Dim prmParam As New SqlClient.SqlParameter
    Dim Comando As SqlClient.SqlCommand
    Dim vGlo As Globales

    vGlo = Globales.GetInstance
    Comando = oSQL.crearComando(iID, sError)

    If Comando Is Nothing Then

      oSQL.closeConnection()
      Return Nothing

    End If

    Comando.CommandType = CommandType.StoredProcedure
    Comando.CommandText = "SP_GETXMLSOLICITUDTEMPORAL"

    prmParam = Comando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
    prmParam.Value = gsIdKatios

    prmParam = Comando.Parameters.Add("@IDENCABEZADO", SqlDbType.VarChar)
    prmParam.Value = sIdEncabezado

    Dim oXTVar As New System.Xml.XmlDocument

    oXTVar = oSQL.sql_SeleccionRegistrosXMLExplicit(Comando, iID, sError, False)

    If iID = 0 Then
      Try
        oSQL.closeConnection()
        oSQL = Nothing

      Catch ex As Exception

      End Try
      Return oXTVar

    Else
      Try
        oSQL.closeConnection()
        oSQL = Nothing

      Catch ex As Exception

      End Try
      oDoc.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" + CStr(iID) + sError + "</DESCRIPCION></RESPUESTA>")
      Return oDoc

    End If


  End Function
  Public Function ValidaIP(ByVal sIP As String, ByVal sApp As String) As System.Xml.XmlDocument
    Dim iID As Long
    Dim sSQL, sSolicitud, sRta As String

    Dim oXsol As System.Xml.XmlDocument
    Dim oRtaXML As New System.Xml.XmlDocument

    Dim oSQL As GSQL
    Dim sError As String

    sRta = "<RESPUESTA>"
    sSolicitud = ""
    oXsol = New System.Xml.XmlDocument
    Dim sConsulta As String = ""
    oSQL = New GSQL(gsConexion)

    sSQL = " SELECT IPValidas  FROM KATIOS WHERE IDKATIOS='" + Idkatios + "' FOR XML AUTO,TYPE"

    oXsol = oSQL.sql_SeleccionRegistrosXML(sSQL, iID, sError)
    If Not oXsol.SelectSingleNode("RESPUESTA/KATIOS") Is Nothing Then
      If Not oXsol.SelectSingleNode("RESPUESTA/KATIOS").Attributes("IPValidas") Is Nothing Then

        If CBool((oXsol.SelectSingleNode("RESPUESTA/KATIOS").Attributes("IPValidas").Value)) = True AndAlso sApp.Trim.ToUpper = "WEB" Then

          sSQL = " SELECT * FROM IPVALIDAS WHERE IP='" + Replace(sIP, "'", "''") + "' AND IDKATIOS='" + Idkatios + "' FOR XML AUTO,TYPE"

          oXsol = oSQL.sql_SeleccionRegistrosXML(sSQL, iID, sError)

          If Not oXsol.SelectSingleNode("RESPUESTA/IPVALIDAS") Is Nothing Then

            If Not oXsol.SelectSingleNode("RESPUESTA/IPVALIDAS").Attributes("Activo") Is Nothing Then

              If CBool(oXsol.SelectSingleNode("RESPUESTA/IPVALIDAS").Attributes("Activo").Value) = True Then
                sRta = sRta + "<ERROR>0</ERROR><DESCRIPCION>IP VALIDA</DESCRIPCION>"
              Else
                sRta = sRta + "<ERROR>10000</ERROR><DESCRIPCION>IP VALIDA Inactiva</DESCRIPCION>"
              End If
            Else
              sRta = sRta + "<ERROR>10000</ERROR><DESCRIPCION>IP VALIDA Inactiva</DESCRIPCION>"
            End If

          Else
            sRta = sRta + "<ERROR>10000</ERROR><DESCRIPCION>IP No registrada</DESCRIPCION>"
          End If

        Else

          sRta = sRta + "<ERROR>0</ERROR><DESCRIPCION>IP VALIDA</DESCRIPCION>"
        End If
      Else
        sRta = sRta + "<ERROR>0</ERROR><DESCRIPCION>IP VALIDA</DESCRIPCION>"
      End If

    Else

      sRta = sRta + "<ERROR>0</ERROR><DESCRIPCION>IP VALIDA</DESCRIPCION>"
    End If
    sRta = sRta + "</RESPUESTA>"
    oRtaXML.LoadXml(sRta)

    Try

      oSQL.closeConnection()
      oSQL = Nothing

    Catch ex As Exception

    End Try

    Return oRtaXML

  End Function
  Private Function ga_pt_escribirLineaArch(ByVal pi_sCadena As String, ByVal pi_sNombreArch As String) As Boolean
    Trace.we7Trace.GetInstance().escribir(1, "Escribir lienas ", "Entro")
    Dim CLSID_FileSystemObject As New _
       System.Guid("0D43FE01-F093-11CF-8940-00A0C9054228")
    Dim oFs As New Scripting.FileSystemObject
    Dim f As Object

    If pi_sNombreArch <> "" Then

      f = oFs.OpenTextFile(pi_sNombreArch, Scripting.IOMode.ForAppending, True)
    End If


    Try

      f.WriteLine(pi_sCadena)
      f.Close()
      Trace.we7Trace.GetInstance().escribir(1, "Escribir lienas ", "Salio")

      Return True

    Catch ex As Exception
      Trace.we7Trace.GetInstance().escribir(1, "Escribir lienas ", "Error ex: " & ex.Message)

      If f IsNot Nothing Then f.Close()
      Return False

    End Try


  End Function
  Public Function empresa_Dinamicas_ContratosxTipo(ByVal idKatios As String, ByVal isTipo As String) As System.Xml.XmlDocument


    Dim iID As Long
    Dim sError As String = ""
    Dim oSQL As New GSQL(gsConexion)
    Dim iSQL As String = ""
    Dim sRta As New System.Xml.XmlDocument

    If isTipo <> "" Then

      iSQL = "select * from CaptDinamicasXFondo "
      iSQL = iSQL + "where tipo = '" + Replace(isTipo, "'", "''") + "' and IdKatios = '" + Replace(idKatios, "'", "''") & "' FOR xml auto, type"

      empresa_Dinamicas_ContratosxTipo = oSQL.sql_SeleccionRegistrosXML(iSQL, iID, sError)

    Else

    End If

  End Function

End Class
