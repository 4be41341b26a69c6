Imports System.Xml
Imports PrisaDex
Imports ElraZo.ElraZo

Partial Public Class FRNKatios

    Public Function empresa_Procesos(tipo As String) As XmlDocument
        Dim mRespuesta As New XmlDocument
        Dim mRta As XmlDocument

        Dim oSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales
        oGlobales = Globales.GetInstance()

        Dim lError As Long
        Dim sError As String

        Dim unXML As XmlDocument
        Dim instruc As String
        If tipo <> "" Then
            instruc = " SELECT DISTINCT PR.EPPAL,PRS.DESTINO,PRS.TRX,PRS.EORIGEN,ISNULL(PRS.BOTON,'') AS NBOTON, ISNULL(PRS.Accion,'') as Accion from PROCESOS PR INNER JOIN PROCESOS PRS ON PR.EPPAL=PRS.EPPAL  AND PR.IDKATIOS=PRS.IDKATIOS WHERE PR.IDKATIOS='" + gsIdKatios + "' and pr.PROCESO='" + Replace(tipo, "'", "''") + "' FOR XML AUTO,TYPE"
        Else
            instruc = "select IDProceso, DescripcionProceso  from TDefProceso where IDKatios = '" + gsIdKatios + "' FOR XML AUTO,TYPE"
        End If
        unXML = oSQL.sql_SeleccionRegistrosXML(instruc, lError, sError)
        If lError = 0 Or lError = 1 Then
            Return unXML
        Else
            Return oGlobales.ArmarRtaError("10003", lError & sError)
        End If

    End Function


    Public Function get_PagaduriasUsuario(ByVal isTDoc As String,
                                          ByVal isNDoc As String) As XmlDocument

        'declaracion de variables para llamar al método 
        Dim mRta As XmlDocument
        Dim lError As Long
        Dim sError As String

        'Haciendo la consulta en la base del katios
        Dim oSQL As New GSQL(getEmpresaBDat)
        Dim xmlDocRta As New XmlDocument
        Dim sequ As String = "SELECT CodigoPag, pvf.KaAsociada.value('(Empresa/PL/@DescripcionEmpresa)[1]', 'nvarchar(max)') +' - ' + CAST(CodigoPag AS VARCHAR(20)) + ' - ' + Nombre AS Nombre " _
                           + "FROM PagaduriaVF pvf WITH(NOLOCK) WHERE pvf.idKatios = '" + gsIdKatios + "' AND pvf.TDoc = '" + Replace(isTDoc, "'", "''") + "' AND pvf.NDoc = '" + Replace(isNDoc, "'", "''") + "' FOR XML RAW('AUD'), TYPE"

        xmlDocRta = oSQL.sql_SeleccionRegistrosXML(sequ,
                                                       lError,
                                                       sError)

        If lError = 0 Or lError = 1 Then
            Return xmlDocRta
        Else
            Return Globales.GetInstance().ArmarRtaError("10003", lError & sError)
        End If

    End Function

    Public Function cargarMovLineaSinPagaduria(ByVal isTDocNDoc As String) As XmlDocument

        Dim mRespuesta As New XmlDocument
        Dim mRta As XmlDocument

        Dim oSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales
        oGlobales = Globales.GetInstance()

        Dim lError As Long
        Dim sError As String

        Dim unXML As XmlDocument
        Dim instruc As String

        instruc = "SELECT cue.IdCuenta, cml.IdKatios, cml.Numero, CONVERT(VARCHAR(10),cml.Fecha,111) AS Fecha, cml.Documento, cml.Oficina, ISNULL(cml.Descripcion,'') AS Descripcion, ISNULL(cml.Referencia,'') AS Referencia, ISNULL(CAST(cml.Valor AS Decimal(18,0)),0) AS Valor, cml.Plazo, cml.Moneda, CONVERT(VARCHAR(10),cml.FechaFacturacion,111) AS FechaFacturacion, ISNULL(per.Nombres,'SINTERCERO') AS Tercero, ISNULL(per.TDoc + '-' + per.NDoc,'') AS TDocNDoc, 'SINPAGADURIA' AS Pagaduria, ISNULL(cml.CodigoPag,'-1') AS CodigoPag " _
                  & "FROM Cuentas cue WITH(NOLOCK) " _
                  & "INNER JOIN CuentasMovLinea cml WITH(NOLOCK) " _
                  & "ON cue.IdKatios = cml.IdKatios AND cue.Numero = cml.Numero " _
                  & "	AND (cml.CodigoPag <= '0' OR cml.CodigoPag IS NULL) "

        If (isTDocNDoc IsNot Nothing AndAlso Not isTDocNDoc.Trim.Equals(String.Empty)) Then
            instruc = instruc & " AND (LTRIM(RTRIM(cml.TDocTercero)) + '-' + LTRIM(RTRIM(cml.NDocTercero))) = '" & Replace(isTDocNDoc, "'", "''") & "' "
        Else
        End If

        instruc = instruc & "INNER JOIN Personas per WITH(NOLOCK) " _
                          & "ON per.IdKatios = cml.IdKatios " _
                          & "	AND per.TDoc = cml.TDocTercero AND per.NDoc = cml.NDocTercero " _
                          & "   AND (LTRIM(RTRIM(per.TDoc)) + '-' + LTRIM(RTRIM(per.NDoc))) = (SELECT TOP 1 (LTRIM(RTRIM(pvf.TDoc)) + '-' + LTRIM(RTRIM(pvf.NDoc))) FROM " _
                          & "PagaduriaVF pvf WITH(NOLOCK) WHERE pvf.IdKatios = 'ORIGINAR' AND pvf.TDoc = cml.TDocTercero AND pvf.NDoc = cml.NDocTercero) " _
                          & "WHERE cue.IdKatios = '" & gsIdKatios & "' " _
                          & "ORDER BY cml.CodigoPag DESC " _
                          & " FOR XML RAW('row'), TYPE"

        unXML = oSQL.sql_SeleccionRegistrosXML(instruc, lError, sError)
        If lError = 0 Then
            Return unXML
        Else
            Return oGlobales.ArmarRtaError("10003", lError & sError)
        End If

    End Function

    Public Function getMovLinea(isPagCodigo As String) As XmlDocument
        Dim mRespuesta As New XmlDocument
        Dim mRta As XmlDocument

        Dim oSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales
        oGlobales = Globales.GetInstance()

        Dim lError As Long
        Dim sError As String

        Dim unXML As XmlDocument
        Dim instruc As String

        instruc = "SELECT cue.IdCuenta, cue.Nombre, cue.Categoria, cml.IdKatios, cml.Numero, CONVERT(VARCHAR(10),cml.Fecha,111) AS Fecha, cml.Documento, cml.Oficina, ISNULL(cml.Descripcion,'') AS Descripcion, ISNULL(cml.Referencia,'') AS Referencia, ISNULL(CAST(cml.Valor AS Decimal(18,0)),0) AS Valor, cml.Plazo, cml.Moneda, CONVERT(VARCHAR(10),cml.FechaFacturacion,111) AS FechaFacturacion, ISNULL(per.Nombres,'SINTERCERO') AS Tercero, ISNULL(per.TDoc + '-' + per.NDoc,'') AS TDocNDoc, ISNULL(pvf.Nombre,'SINPAGADURIA') AS Pagaduria, ISNULL(cml.CodigoPag,'-1') AS CodigoPag " & _
                  "FROM Cuentas cue WITH(NOLOCK) " & _
                  "INNER JOIN CuentasMovLinea cml WITH(NOLOCK) " & _
                  "ON cue.IdKatios = cml.IdKatios AND cue.Numero = cml.Numero " & _
                  "AND (cml.CodigoPag = '" & Replace(isPagCodigo, "'", "''") & "' OR cml.CodigoPag IS NULL) " & _
                  "LEFT JOIN Personas per WITH(NOLOCK) " & _
                  "ON per.IdKatios = cml.IdKatios " & _
                  "	AND per.TDoc = cml.TDocTercero AND per.NDoc = cml.NDocTercero " & _
                  "LEFT JOIN PagaduriaVF pvf WITH(NOLOCK) " & _
                  "ON pvf.idKatios = cml.IdKatios " & _
                  "	AND pvf.CodigoPag = cml.CodigoPag " & _
                  "WHERE cue.IdKatios = '" & gsIdKatios & "' " & _
                  "ORDER BY cml.CodigoPag DESC" & _
                  " FOR XML RAW('BAN'), TYPE"

        unXML = oSQL.sql_SeleccionRegistrosXML(instruc, lError, sError)
        If lError = 0 Then
            Return unXML
        Else
            Return oGlobales.ArmarRtaError("10003", lError & sError)
        End If

    End Function

    Public Function empresa_MovLinea(isIdCuenta As String) As XmlDocument
        Dim mRespuesta As New XmlDocument
        Dim mRta As XmlDocument

        Dim oSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales
        oGlobales = Globales.GetInstance()

        Dim lError As Long
        Dim sError As String

        Dim unXML As XmlDocument
        Dim instruc As String

        instruc = "SELECT cml.IdKatios, cml.Numero, CONVERT(VARCHAR(10),cml.Fecha,111) AS Fecha, cml.Documento, cml.Oficina, ISNULL(cml.Descripcion,'') AS Descripcion, ISNULL(cml.Referencia,'') AS Referencia, ISNULL(CAST(cml.Valor AS Decimal(18,0)),0) AS Valor, cml.Plazo, cml.Moneda, CONVERT(VARCHAR(10),cml.FechaFacturacion,111) AS FechaFacturacion, ISNULL(per.Nombres,'SINTERCERO') AS Tercero, ISNULL(per.TDoc + '-' + per.NDoc,'') AS TDocNDoc, ISNULL(pvf.Nombre,'SINPAGADURIA') AS Pagaduria, ISNULL(cml.CodigoPag,'-1') AS CodigoPag " & _
                  "FROM CuentasMovLinea cml " & _
                  "LEFT JOIN Personas per WITH(NOLOCK) " & _
                  "ON per.IdKatios = cml.IdKatios " & _
                  "	AND per.TDoc = cml.TDocTercero AND per.NDoc = cml.NDocTercero " & _
                  "LEFT JOIN PagaduriaVF pvf WITH(NOLOCK) " & _
                  "ON pvf.idKatios = cml.IdKatios " & _
                  "	AND pvf.CodigoPag = cml.CodigoPag " & _
                  "WHERE cml.IdKatios = '" & gsIdKatios & "' AND cml.Numero = '" & Replace(isIdCuenta, "'", "''") & "' ORDER BY cml.Fecha desc, cml.Valor FOR XML RAW "

        unXML = oSQL.sql_SeleccionRegistros(instruc, lError, sError)
        If lError = 0 Then
            Return unXML
        Else
            Return oGlobales.ArmarRtaError("10003", lError & sError)
        End If

    End Function

    Public Function empresa_AddTercero(isIdTercero As String,
                                       isNombre As String,
                                       isIdUsuario As String,
                                       isCantEmpleados As Decimal,
                                       isVentas As Decimal,
                                       isRepresentanteLegal As String,
                                       isIdRepresentante As String,
                                       isEmailRepresentante As String,
                                       isActividad As String) As XmlDocument

        Dim mRespuesta As New XmlDocument
        Dim mRta As New XmlDocument


        Dim oSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales
        oGlobales = Globales.GetInstance()

        Dim lError As Long
        Dim sError As String

        Dim instruc As String

        instruc = "INSERT INTO TercerosxFondo ( IdKatios, IdTercero, Nombre, IdUsuario, CantEmpleados, Ventas, RepresentanteLegal, IdRepresentante, EmailRepresentante, OCUActividad) values ("
        instruc = instruc + "'" + gsIdKatios + "',"
        instruc = instruc + "'" + Replace(isIdTercero, "'", "''") + "',"
        instruc = instruc + "'" + Replace(isNombre, "'", "''") + "',"
        instruc = instruc + "'" + Replace(isIdUsuario, "'", "''") + "',"
        instruc = instruc + "" & isCantEmpleados.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        instruc = instruc + "" & isVentas.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        instruc = instruc + "'" + Replace(isRepresentanteLegal, "'", "''") + "',"
        instruc = instruc + "'" + Replace(isIdRepresentante, "'", "''") + "',"
        instruc = instruc + "'" + Replace(isEmailRepresentante, "'", "''") + "',"
        instruc = instruc + "'" + Replace(isActividad, "'", "''") + "')"

        Dim sResult As Boolean = oSQL.SQL_EjecutaSentencia(instruc, lError, sError)

        If sResult = True Then
            mRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return mRta
        Else
            Return oGlobales.ArmarRtaError("10003", lError & sError)
        End If
    End Function

    Public Function empresa_updTercero(isIdTercero As String, _
                                       isNombre As String, _
                                       isIdUsuario As String, _
                                       isCantEmpleados As Decimal, _
                                       isVentas As Decimal, _
                                       isRepresentanteLegal As String, _
                                       isIdRepresentante As String, _
                                       isEmailRepresentante As String, _
                                       isActividad As String) As XmlDocument

        Dim mRespuesta As New XmlDocument
        Dim mRta As New XmlDocument


        Dim oSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales
        oGlobales = Globales.GetInstance()

        Dim lError As Long
        Dim sError As String

        Dim instruc As String

        instruc = "UPDATE TercerosxFondo set "
        instruc = instruc + "Nombre = '" + Replace(isNombre, "'", "''") + "',"
        instruc = instruc + "IdUsuario = '" + Replace(isIdUsuario, "'", "''") + "',"
        instruc = instruc + "CantEmpleados = '" + isCantEmpleados.ToString(System.Globalization.CultureInfo.InvariantCulture) + "',"
        instruc = instruc + "Ventas = '" + isVentas.ToString(System.Globalization.CultureInfo.InvariantCulture) + "',"
        instruc = instruc + "RepresentanteLegal = '" + Replace(isRepresentanteLegal, "'", "''") + "',"
        instruc = instruc + "IdRepresentante = '" + Replace(isIdRepresentante, "'", "''") + "',"
        instruc = instruc + "EmailRepresentante = '" + Replace(isEmailRepresentante, "'", "''") + "', "
        instruc = instruc + "OCUActividad = '" + Replace(isActividad, "'", "''") + "' "
        instruc = instruc + " where  IdTercero = '" + Replace(isIdTercero, "'", "''") + "' and IdKatios = '" + gsIdKatios + "'"

        Dim sResult As Boolean = oSQL.SQL_EjecutaSentencia(instruc, lError, sError)

        If sResult = True Then
            mRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return mRta
        Else
            Return oGlobales.ArmarRtaError("10003", lError & sError)
        End If
    End Function

    'cargar Fondos o usuarios 

    Public Function empresa_AddFondo(isIdUsuario As String,
                                       isNombres As String,
                                       isApellidos As String,
                                       isCelular As String,
                                       isDocumento As String,
                                       isCIUDocumento As String,
                                       isIdKey As String,
                                       isTipoFondo As String) As XmlDocument

        Dim mRespuesta As New XmlDocument
        Dim mRta As New XmlDocument


        Dim oSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales
        oGlobales = Globales.GetInstance()

        Dim lError As Long
        Dim sError As String

        Dim instruc As String

        Dim fecha As String
        fecha = Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)

        Dim sClave As String = isIdUsuario
        If isIdUsuario.Length < 4 Then sClave = "9999"

        'se crea el Usuario 
        instruc = "INSERT INTO USUARIOS ( IdUsuario, Nombre,  Celular, fax, " _
                + " PERApellidos, PERNombres, FechaInscripcion, RecibirInformacion,IdKey, PERNoDocumento, PERDocCiudad,Estado, clave, DirCasa, DirOficina, TelCasa, TelOficina ) values ("
        instruc = instruc + "'" + Replace(isIdUsuario, "'", "''") + "',"
        instruc = instruc + "'" + Replace(isNombres, "'", "''") + " " + Replace(isApellidos, "'", "''") + "',"
        instruc = instruc + "'" + Replace(isCelular, "'", "''") + "',"
        instruc = instruc + "'" + "00" & "',"
        instruc = instruc + "'" + Replace(isApellidos, "'", "''") + "',"
        instruc = instruc + "'" + Replace(isNombres, "'", "''") + "',"
        instruc = instruc + "'" + fecha & "',"
        instruc = instruc + "'" + CStr(0) + "',"
        instruc = instruc + "'" + Replace(isIdKey, "'", "''") + "',"
        instruc = instruc + "'" + Replace(isDocumento, "'", "''") + "',"
        instruc = instruc + "'" + Replace(isCIUDocumento, "'", "''") & "',"
        instruc = instruc + "'1', "
        instruc = instruc + "'" + Replace(Right(Trim(sClave), 4), "'", "''") + "',"
        instruc = instruc + "'', '', '', '' ) "

        Dim sResult As Boolean = oSQL.SQL_EjecutaSentencia(instruc, lError, sError)

        'si no se duplica se crea la relación entre usuario y fondo
        If sResult = True Then

            instruc = "INSERT INTO USUXFONDO (idkatios, IdUsuario, Tipo, R1, R2, R3) values ("
            instruc = instruc + "'" + gsIdKatios + "',"
            instruc = instruc + "'" + Replace(isIdUsuario, "'", "''") + "',"
            instruc = instruc + "'" + Replace(isTipoFondo, "'", "''") & "',0,0,0)"

            Dim sResult2 As Boolean = oSQL.SQL_EjecutaSentencia(instruc, lError, sError)

            If sResult2 = True Then
                mRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Return mRta
            Else
                Return oGlobales.ArmarRtaError("10003", lError & sError)
            End If
        Else
            If lError = 2627 Then
                instruc = "INSERT INTO USUXFONDO (idkatios, IdUsuario, Tipo) values ("
                instruc = instruc + "'" + gsIdKatios + "',"
                instruc = instruc + "'" + Replace(isIdUsuario, "'", "''") + "',"
                instruc = instruc + "'" + Replace(isTipoFondo, "'", "''") & "')"

                Dim sResult2 As Boolean = oSQL.SQL_EjecutaSentencia(instruc, lError, sError)
                If sResult2 = True Then
                    mRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                    Return mRta
                End If
            End If
            Return oGlobales.ArmarRtaError("10003", lError & sError)
        End If
    End Function

#Region "ADMINUSUARIO"
    Public Function empresa_AddRepLegal(tdocE As String,
                                         nDocE As String,
                                         cargo As String,
                                         tdoc As String,
                                         ndoc As String,
                                         nombre As String,
                                         apellidos As String,
                                         celular As String,
                                         nombre2 As String,
                                         apellido2 As String) As XmlDocument

        Dim mRta As New XmlDocument
        Dim unaPers As Persona
        mRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

        If tdoc = 3 Then
            unaPers = empresa_getPersonaJGeneral(tdoc + "-" + ndoc, Idkatios)
        Else
            unaPers = empresa_getPersonaNGeneral(tdoc + "-" + ndoc, Idkatios)
        End If
        If unaPers.NoDoc Is Nothing Then
            'si no existe agrega nuevo tercero raiz

            mRta = Me.empresa_AddPersona(Idkatios, tdoc, ndoc, nombre + " " + nombre2 + " " + apellidos + " " + apellido2, celular, "",
                                         nombre + " " + nombre2, apellidos + " " + apellido2, nombre, nombre2, apellidos, apellido2)
        End If


        If mRta IsNot Nothing AndAlso mRta.SelectSingleNode("RESPUESTA/ERROR") IsNot Nothing AndAlso mRta.SelectSingleNode("RESPUESTA/ERROR").InnerText = "0" Then
            Dim mRtaREP As New XmlDocument
            Dim oSQL As New GSQL(gsConexion)
            Dim oGlobales As Globales
            oGlobales = Globales.GetInstance()
            Dim lError As Long
            Dim sError As String


            Dim instruc As String
            instruc = "INSERT INTO TREPRESENTANTELEGALPJ (idkatios, TDOC, NDOC,TDOCREP,NDOCREP,CARGO) values ("
            instruc = instruc + "'" + gsIdKatios + "',"
            instruc = instruc + "'" + Replace(tdocE, "'", "''") + "',"
            instruc = instruc + "'" + Replace(nDocE, "'", "''") + "',"
            instruc = instruc + "'" + Replace(tdoc, "'", "''") + "',"
            instruc = instruc + "'" + Replace(ndoc, "'", "''") + "',"
            instruc = instruc + "'" + Replace(cargo, "'", "''") + "')"
            Dim sResult As Boolean = oSQL.SQL_EjecutaSentencia(instruc, lError, sError)

            If sResult = True Then
                mRtaREP.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Return mRtaREP
            Else
                Return oGlobales.ArmarRtaError("10003", lError & sError)
            End If
        Else
            Return mRta
        End If
    End Function

    Public Function empresa_AddPersona(isIdKatios As String, _
                                       isTDoc As String, _
                                       isNDoc As String, _
                                       isNombre As String, _
                                       isCelular As String, _
                                       isEmail As String, _
                  Optional sPerNombres As String = "", _
                  Optional sPerApellidos As String = "",
                            Optional PNombre As String = "",
                            Optional SNombre As String = "",
                            Optional PApellido As String = "",
                            Optional SApellido As String = "") As XmlDocument

        Dim mRespuesta As New XmlDocument
        Dim mRta As New XmlDocument
        Dim oEncCLV As New WE7EncCLV.EncClv
        Dim oSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales
        oGlobales = Globales.GetInstance()
        Dim lError As Long
        Dim sError, instruc1, instruc2, instruc3 As String
        Dim clvvenc As String = oEncCLV.EncripcionClave(Right(Trim(isTDoc + isNDoc), 4))
        Dim tipoPers As String

        If isTDoc.Equals("3") Then
            tipoPers = "JURIDICA"
        Else
            tipoPers = "NATURAL"
        End If

        instruc1 = "INSERT INTO PERSONAS (idkatios, TDoc, NDoc, Nombres, NombreCorto,  Celular, TipoPersona  , email , tipo, estado, clave,PERCLVENC, PERCLVFECHA ) values ("
        instruc1 = instruc1 + "'" + gsIdKatios + "',"
        instruc1 = instruc1 + "'" + Replace(isTDoc, "'", "''") + "',"
        instruc1 = instruc1 + "'" + Replace(isNDoc, "'", "''") + "',"
        instruc1 = instruc1 + "'" + Replace(isNombre, "'", "''") + "',"
        instruc1 = instruc1 + "'" + Replace(isNombre, "'", "''") + "',"
        instruc1 = instruc1 + "'" + Replace(isCelular, "'", "''") + "',"
        instruc1 = instruc1 + "'" + tipoPers & "',"
        instruc1 = instruc1 + "'" + Replace(isEmail, "'", "''") & "',"
        instruc1 = instruc1 & "'1',"
        instruc1 = instruc1 & "'01',"
        instruc1 = instruc1 + "'',"
        instruc1 = instruc1 + "'" + Replace(clvvenc, "'", "''") + "',"
        instruc1 = instruc1 + "'" + Date.Now.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "' ) "

        Dim sResult1 As Boolean = oSQL.SQL_EjecutaSentencia(instruc1, lError, sError)

        If sResult1 = True Then
            If isTDoc.Equals("1") Or isTDoc.Trim().Equals("2") Then
                instruc1 = "INSERT INTO PNGeneral (idkatios, TDOC, NDOC, PERNOMBRES, PERAPELLIDOS,PERNombre1,PERNombre2,PERApellido1,PERApellido2) values ("
                instruc1 = instruc1 + "'" + gsIdKatios + "',"
                instruc1 = instruc1 + "'" + Replace(isTDoc, "'", "''") + "',"
                instruc1 = instruc1 + "'" + Replace(isNDoc, "'", "''") + "',"
                instruc1 = instruc1 + "'" + Replace(sPerNombres, "'", "''") + "',"
                instruc1 = instruc1 + "'" + Replace(sPerApellidos, "'", "''") + "',"
                instruc1 = instruc1 + "'" + Replace(PNombre, "'", "''") + "',"
                instruc1 = instruc1 + "'" + Replace(SNombre, "'", "''") + "',"
                instruc1 = instruc1 + "'" + Replace(PApellido, "'", "''") + "',"
                instruc1 = instruc1 + "'" + Replace(SApellido, "'", "''") & "')"
            Else
                instruc1 = "INSERT INTO PJGeneral (idkatios, TDOC, NDOC) values ("
                instruc1 = instruc1 + "'" + gsIdKatios + "',"
                instruc1 = instruc1 + "'" + Replace(isTDoc, "'", "''") + "',"
                instruc1 = instruc1 + "'" + Replace(isNDoc, "'", "''") & "')"
            End If
            sResult1 = oSQL.SQL_EjecutaSentencia(instruc1, lError, sError)
            If sResult1 = True Then 'verifica que haya insertado la personas general
                instruc2 = "INSERT INTO POcupacion (idkatios, TDOC, NDOC) values ("
                instruc2 = instruc2 + "'" + gsIdKatios + "',"
                instruc2 = instruc2 + "'" + Replace(isTDoc, "'", "''") + "',"
                instruc2 = instruc2 + "'" + Replace(isNDoc, "'", "''") & "')"

                instruc3 = "INSERT INTO PFinancieros (idkatios, TDOC, NDOC) values ("
                instruc3 = instruc3 + "'" + gsIdKatios + "',"
                instruc3 = instruc3 + "'" + Replace(isTDoc, "'", "''") + "',"
                instruc3 = instruc3 + "'" + Replace(isNDoc, "'", "''") & "')"

                Dim sResult2 As Boolean = oSQL.SQL_EjecutaSentencia(instruc3, lError, sError) And oSQL.SQL_EjecutaSentencia(instruc2, lError, sError)

                If sResult2 = True Then
                    Try
                        oSQL.closeConnection()
                        oSQL = Nothing
                    Catch ex As Exception

                    End Try
                    mRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                    Return mRta
                Else
                    Try
                        oSQL.closeConnection()
                        oSQL = Nothing
                    Catch ex As Exception

                    End Try
                    Return oGlobales.ArmarRtaError("10003", lError & sError)
                End If
            Else
                Try
                    oSQL.closeConnection()
                    oSQL = Nothing
                Catch ex As Exception

                End Try
                Return oGlobales.ArmarRtaError("10003", lError & sError)
            End If
        Else
            Try
                oSQL.closeConnection()
                oSQL = Nothing
            Catch ex As Exception

            End Try
            Return oGlobales.ArmarRtaError("10003", lError & sError)
        End If
    End Function
#End Region

    Public Function empresa_getFondoUsuario(isidAdm As String) As XmlDocument
        'definicion de variables para regresar respuesta de sp
        Dim mRespuesta As New XmlDocument
        Dim mRta As XmlDocument

        'conexion con la base de datos
        Dim oSQL As New GSQL(getEmpresaBDat)
        Dim oGlobales As Globales
        oGlobales = Globales.GetInstance()

        Dim lError As Long
        Dim sError As String

        'definiendo variables de entrada y salida

        Dim unXML As XmlDocument
        Dim instruc As String
        instruc = "select IdFondo,Nombre from VPWKTFondos  WITH(NOLOCK) where idkatios = '" & gsIdKatios & "'  " & _
            "AND (IdFondo IN (SELECT uf.IdUsuario from USUXFONDO uf WITH(NOLOCK) where uf.IDKATIOS = '" & gsIdKatios & "' and uf.IdUsuario = '" & Replace(isidAdm, "'", "''") & "')" & _
            "	OR Categoria = '1') ORDER BY Categoria"
        'hacer la respectiva consulta con el query anterior definir variables con errores y demas 
        unXML = oSQL.sql_SeleccionRegistrosXML(instruc, lError, sError)
        If lError = 0 Then
            Return unXML
        Else
            Return oGlobales.ArmarRtaError("10003", "lERROR: " + CStr(lError) & sError)
        End If

    End Function


End Class
