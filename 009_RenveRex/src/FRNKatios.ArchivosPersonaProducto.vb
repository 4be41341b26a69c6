Imports System.Linq
Imports System.Xml
Imports ElraZo
Imports PrisaDex.modEntidades
Imports Trace.Trace
Imports System.Configuration

Partial Public Class FRNKatios


    Public Function insertUpdateArchivo(ByVal isNDoc As String,
                           ByVal isIdKatios As String,
                           ByVal isTipo As String,
                           ByVal isMemo As String,
                           ByVal isFecha As String,
                           ByVal isPath As String,
                           ByVal isNInterno As String,
                           ByVal isExtension As String,
                           ByVal isTDoc As String,
                           ByVal isFechaMod As String,
                           ByVal isNombre As String,
                           ByVal isTag As String,
                           ByVal isTipoProd As String,
                           ByVal isIdProducto As String,
                           ByVal isOrigen As String,
                           ByVal isTipoEjecucion As String,
                           ByVal isKAsociada As String,
                           ByVal ilFileSize As Long) As XmlDocument

        Dim ilBordered As Long
        Dim olError As New Xml.XmlDocument
        Dim olRta As New Xml.XmlDocument
        Dim loGsql As New GSQL(gsConexion)
        Dim lsSQL As String
        Dim lsError As String = ""
        Dim lsIdKatios As String
        Dim lsFondondeador As String
        Dim loGlobales As Globales
        lsIdKatios = gsIdKatios
        lsFondondeador = "0"
        Dim NewTipoProd As Integer
        isPath = isPath.Replace("\\", "\")
        isPath = isPath.Replace(" \", "\")

        Dim RutaDesenc As String
        Dim rFileSystem As XmlDocument
        rFileSystem = getFSEspecifico(isPath, isNombre, isTipoEjecucion)


        If rFileSystem.SelectNodes("RESPUESTA/FILESYSTEM").Count = 0 Then
            Dim sCtivoFondeador As String
            sCtivoFondeador = get_CtivoFondondeador(21, Nothing)
            lsFondondeador = sCtivoFondeador.Split("-").GetValue(1)
        End If

        NewTipoProd = 0
        RutaDesenc = isNombre
        If RutaDesenc.Split(".").Count() = 2 Then
            RutaDesenc = RutaDesenc.Split(".")(0)
        End If

        If RutaDesenc.Split("_").Count = 3 Then
            If IsNumeric(RutaDesenc.Split("_")(2)) Then
                NewTipoProd = RutaDesenc.Split("_")(2)
            End If
        End If

        loGlobales = Globales.GetInstance
        lsSQL = " SET IDENTITY_INSERT FileSystem ON INSERT INTO FileSystem(NDoc,IdKatios,Tipo,Memo,Fecha,FechaSubida,Path,NInterno,Extension,TDoc,FechaMod,Nombre,Tag,TipoProd,IdProducto,Origen,Codigo,TipoEjecucion,KASOCIADA,fileSize,Cons) VALUES("
        lsSQL += "'" & Replace(isNDoc, "'", "''") & "',"
        lsSQL += "'" & Replace(isIdKatios, "'", "''") & "',"
        lsSQL += "'" & Replace(isTipo, "'", "''") & "',"
        lsSQL += "'" & Replace(isMemo, "'", "''") & "',"
        lsSQL += "'" & Replace(isFecha, "'", "''") & "',"
        lsSQL += "'" & Format(Now, "yyyy/MM/dd HH:mm:ss.ff") & "',"
        lsSQL += "'" & Replace(isPath, "'", "''") & "',"
        lsSQL += "'" & Replace(isNInterno, "'", "''") & "',"
        lsSQL += "'" & Replace(isExtension, "'", "''") & "',"
        lsSQL += "'" & Replace(isTDoc, "'", "''") & "',"
        lsSQL += "'" & Replace(isFechaMod, "'", "''") & "',"
        lsSQL += "'" & Replace(isNombre, "'", "''") & "',"
        lsSQL += "'" & Replace(isTag, "'", "''") & "',"
        lsSQL += "'" & Replace(isTipoProd, "'", "''") & "',"
        lsSQL += "'" & Replace(isIdProducto, "'", "''") & "',"
        lsSQL += "'" & Replace(isOrigen, "'", "''") & "',"
        lsSQL += "'" & lsFondondeador & "',"
        lsSQL += "'" & Replace(isTipoEjecucion, "'", "''") & "',"
        lsSQL += "'" & Replace(isKAsociada, "'", "''") & "',"
        lsSQL += "'" & ilFileSize & "',"
        lsSQL += "'" & NewTipoProd & "') SET IDENTITY_INSERT FileSystem OFF "

        If loGsql.SQL_EjecutaSentencia(lsSQL, ilBordered, lsError) Then

            olRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return olRta

        Else

            lsSQL = "UPDATE FileSystem SET "
            lsSQL += "Tipo='" & Replace(isTipo, "'", "''") & "',"
            lsSQL += "Memo='" & Replace(isMemo, "'", "''") & "',"
            lsSQL += "Fecha='" & Replace(isFecha, "'", "''") & "',"
            lsSQL += "FechaSubida='" & Format(Now, "yyyy/MM/dd HH:mm:ss.ff") & "',"
            lsSQL += "NInterno='" & Replace(isNInterno, "'", "''") & "',"
            lsSQL += "FechaMod='" & Replace(isFechaMod, "'", "''") & "',"
            lsSQL += "Tag='" & Replace(isTag, "'", "''") & "',"
            lsSQL += "Origen='" & Replace(isOrigen, "'", "''") & "',"
            lsSQL += "KASOCIADA='" & Replace(isKAsociada, "'", "''") & "'"
            lsSQL += "WHERE Path='" & Replace(isPath, "'", "''") & "'"
            lsSQL += "AND Nombre='" & Replace(isNombre, "'", "''") & "'"
            lsSQL += "AND Idkatios='" & Replace(isIdKatios, "'", "''") & "'"
            lsSQL += "AND TipoEjecucion='" & Replace(isTipoEjecucion, "'", "''") & "'"

            If loGsql.SQL_EjecutaSentencia(lsSQL, ilBordered, lsError) Then
                olRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Return olRta
            Else
                Return loGlobales.ArmarRtaError("10003", ilBordered & lsError)
            End If


        End If



    End Function

    Function actualizarArchivo(ByVal isNDoc As String,
                           ByVal isIdKatios As String,
                           ByVal isTipo As String,
                           ByVal isMemo As String,
                           ByVal isFecha As String,
                           ByVal isPath As String,
                           ByVal isNInterno As String,
                           ByVal isExtension As String,
                           ByVal isTDoc As String,
                           ByVal isFechaMod As String,
                           ByVal isNombre As String,
                           ByVal isTag As String,
                           ByVal isTipoProd As String,
                           ByVal isIdProducto As String,
                           ByVal isOrigen As String,
                           ByVal isTipoEjecucion As String,
                           ByVal isKAsociada As String,
                           ByVal isCodArchivo As String) As XmlDocument

        Dim ilBordered As Long
        Dim olError As New Xml.XmlDocument
        Dim olRta As New Xml.XmlDocument
        Dim loGsql As New GSQL(gsConexion)
        Dim lsSQL As String
        Dim lsError As String = ""
        Dim lsIdKatios As String
        Dim loGlobales As Globales
        lsIdKatios = gsIdKatios
        lsSQL = "UPDATE FileSystem SET "
        lsSQL += "Tipo='" & Replace(isTipo, "'", "''") & "',"
        lsSQL += "NDoc='" & Replace(isNDoc, "'", "''") & "',"
        lsSQL += "TDoc='" & Replace(isTDoc, "'", "''") & "',"
        lsSQL += "IdProducto='" & Replace(isIdProducto, "'", "''") & "',"
        lsSQL += "Memo='" & Replace(isMemo, "'", "''") & "',"
        lsSQL += "Fecha='" & Replace(isFecha, "'", "''") & "',"
        lsSQL += "FechaSubida='" & Format(Now, "yyyy/MM/dd HH:mm:ss.ff") & "',"
        lsSQL += "NInterno='" & Replace(isNInterno, "'", "''") & "',"
        lsSQL += "FechaMod='" & Replace(isFechaMod, "'", "''") & "',"
        lsSQL += "Origen='" & Replace(isOrigen, "'", "''") & "',"
        lsSQL += "KASOCIADA='" & Replace(isKAsociada, "'", "''") & "',"
        lsSQL += "Path='" & Replace(isPath, "'", "''") & "',"
        lsSQL += "Nombre='" & Replace(isNombre, "'", "''") & "',"
        lsSQL += "TipoProd='" & Replace(isTipoProd, "'", "''") & "'"
        lsSQL += " WHERE Idkatios='" & Replace(isIdKatios, "'", "''") & "'"
        lsSQL += " AND Codigo='" & Replace(isCodArchivo, "'", "''") & "'"
        loGlobales = Globales.GetInstance

        If loGsql.SQL_EjecutaSentencia(lsSQL, ilBordered, lsError) Then
            olRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return olRta
        Else
            Return loGlobales.ArmarRtaError("10003", ilBordered & lsError)
        End If
    End Function
    Public Function empresa_SolicitudesPersona(ByVal idKatios As String, ByVal Tipo As Integer, ByVal NDoc As String, Optional ByVal sTipoEntidad As String = "") As String
        'Nota: Tipo = 1: Credito - Empleados
        'Nota: Tipo = 2: InversionEnEmpresa
        Dim oRta As String
        Dim ilBordered As Long
        Dim olSol As Xml.XmlDocument
        Dim loGsql As New GSQL(gsConexion)
        Dim lsError As String = ""
        Dim loCmd As System.Data.SqlClient.SqlCommand
        Dim loParam As System.Data.SqlClient.SqlParameter
        oRta = ""
        olSol = New Xml.XmlDocument
        loParam = New System.Data.SqlClient.SqlParameter
        loCmd = loGsql.crearComando(ilBordered, lsError)
        If loCmd Is Nothing Then
            loGsql.closeConnection()
            Return Nothing
        End If

        loCmd.CommandType = Data.CommandType.StoredProcedure
        loCmd.CommandText = "SP_ValidarSolicitudes"
        loParam = loCmd.Parameters.Add("@IDKATIOS", Data.SqlDbType.VarChar)
        loParam.Value = idKatios
        loParam = loCmd.Parameters.Add("@Tipo", Data.SqlDbType.VarChar)
        loParam.Value = Tipo
        loParam = loCmd.Parameters.Add("@NDocUsuario", Data.SqlDbType.VarChar)
        loParam.Value = NDoc
        loParam = loCmd.Parameters.Add("@TipoEntidad", SqlDbType.VarChar)
        loParam.Value = sTipoEntidad
        Return loGsql.sql_valorSPQuery(loCmd, ilBordered, lsError)

    End Function

    Function getConfirmacionGiro(ByVal isIdPrestamo As String) As XmlDocument


        Dim ilBordered As Long
        Dim lsSQL As String = String.Empty
        Dim olrta As New Xml.XmlDocument
        Dim loGsql As New GSQL(gsConexion)
        Dim lsError As String = ""
        Dim lsIdKatios As String
        Dim loGlobales As Globales
        lsIdKatios = gsIdKatios
        loGlobales = Globales.GetInstance

        lsSQL = lsSQL & "SELECT * FROM (select  DIA.idDiario IDENTIFICADOR,CAST(DIA.xmlgiro AS XML).value('(/RESPUESTA/CUENTA/@CTIVO)[1]', 'VARCHAR(MAX)') CREDITO, DIA.memo MEMO," &
                                    "CAST(isnull(CAST(DIA.xmlgiro AS XML).value('(/RESPUESTA/CUENTA/@NDOC)[1]', 'VARCHAR(MAX)'),0) AS VARCHAR)  TERCERO, " &
                                    "CAST(isnull(CAST(DIA.xmlgiro AS XML).value('(/RESPUESTA/CUENTA/@CANAL)[1]', 'VARCHAR(MAX)'),0) AS VARCHAR)  CANAL, " &
                                    "CASE WHEN CAST(DIA.xmlgiro AS XML).value('(/RESPUESTA/CUENTA/@BENEFICIARIO)[1]', 'VARCHAR(MAX)') ='' or CAST(DIA.xmlgiro AS XML).value('(/RESPUESTA/CUENTA/@BENEFICIARIO)[1]', 'VARCHAR(MAX)') ='0' THEN PER.NOMBRES ELSE CAST(DIA.xmlgiro AS XML).value('(/RESPUESTA/CUENTA/@BENEFICIARIO)[1]', 'VARCHAR(MAX)') END  NOMBRETERCERO ," &
                                    " DIA.Valor VALOR, TX.ESTADO ESTADO from diario dia WITH(NOLOCK)  inner join TRXFechas tx   WITH(NOLOCK)on tx.IdDiario=dia.iddiario and tx.idkatios=dia.idkatios and tx.tipofecha='Confirmacion' and tx.estado='Activo'  and tx.Fecha=CONVERT(VARCHAR(10),GETDATE(),111) " &
                                    " LEFT JOIN PERSONAS PER ON PER.IDKATIOS=DIA.IDKATIOS AND  PER.TDOC=CAST(isnull(CAST(DIA.xmlgiro AS XML).value('(/RESPUESTA/CUENTA/@TDOC)[1]', 'VARCHAR(MAX)'),0) AS VARCHAR) AND  PER.NDOC=CAST(isnull(CAST(DIA.xmlgiro AS XML).value('(/RESPUESTA/CUENTA/@NDOC)[1]', 'VARCHAR(MAX)'),0) AS VARCHAR) " &
                                    " where dia.idkatios = '" & Idkatios & " ' and dia.cuenta = '" & Replace(isIdPrestamo, "'", "''") & "') C1 FOR XML RAW('AUD'), TYPE"

        olrta = loGsql.sql_SeleccionRegistrosXML(lsSQL, ilBordered, lsError)
        Return olrta
    End Function

    Function getArchivosPersona(ByVal isNDoc As String, ByVal isTipoEntidad As String) As XmlDocument

        Dim ilBordered As Long
        Dim lsSQL As String = String.Empty
        Dim olrta As New Xml.XmlDocument
        Dim loGsql As New GSQL(gsConexion)
        Dim lsError As String = ""
        Dim lsIdKatios As String
        Dim loGlobales As Globales
        lsIdKatios = gsIdKatios
        loGlobales = Globales.GetInstance

        lsSQL = lsSQL & "SELECT REPLACE(REPLACE(REPLACE(PATH,' \','\'),'Persona\'+RTRIM(LTRIM(tdoc))+'\'+RTRIM(LTRIM(ndoc))+'\'+RTRIM(LTRIM(TipoProd))+'\',''),'\','') AS CARPETA,RTRIM(LTRIM(MEMO)) as MEMO,RTRIM(LTRIM(TAG)) as TAG,RTRIM(LTRIM(ORIGEN)) as ORIGEN,RTRIM(LTRIM(NOMBRE)) as NOMBRE,RTRIM(LTRIM(PATH)) as PATH,RTRIM(LTRIM(CODIGO)) as CODIGO, RTRIM(LTRIM(FECHASUBIDA)) AS FECHASUBIDA"
        lsSQL = lsSQL & " FROM FILESYSTEM WHERE IdKatios='" & Idkatios & "' AND Estado='ACT' AND NDOC='" & Replace(isNDoc, "'", "''") & "' AND TipoProd = '" & Replace(isTipoEntidad, "'", "''") & "' "

        lsSQL = lsSQL & "AND TipoEjecucion='" & System.Configuration.ConfigurationManager.AppSettings("TipoEjecucion").ToString & "'"
        lsSQL = lsSQL & "GROUP BY REPLACE(REPLACE(REPLACE(PATH,' \','\'),'Persona\'+RTRIM(LTRIM(tdoc))+'\'+RTRIM(LTRIM(ndoc))+'\'+RTRIM(LTRIM(TipoProd))+'\',''),'\',''),TAG,MEMO,ORIGEN,PATH,NOMBRE,CODIGO,FECHASUBIDA  for xml raw,type"
        olrta = loGsql.sql_SeleccionRegistrosXML(lsSQL, ilBordered, lsError)

        Return olrta
    End Function

    Function getArchivosProducto(ByVal isIdProducto As String, ByVal isTipoEntidad As String, ByVal isKasociada As String) As XmlDocument

        Dim ilBordered As Long
        Dim lsSQL As String = String.Empty
        Dim olrta As New Xml.XmlDocument
        Dim loGsql As New GSQL(gsConexion)
        Dim lsError As String = ""
        Dim lsIdKatios As String
        Dim loGlobales As Globales
        lsIdKatios = gsIdKatios
        loGlobales = Globales.GetInstance

        lsSQL = lsSQL & "SELECT REPLACE(REPLACE(REPLACE(PATH,' \','\'),'Producto\'+RTRIM(LTRIM(KASOCIADA))+'\'+RTRIM(LTRIM(TipoProd))+'\'+RTRIM(LTRIM(idProducto))+'\',''),'\','') as CARPETA ,RTRIM(LTRIM(MEMO)) as MEMO,RTRIM(LTRIM(TAG)) as TAG,RTRIM(LTRIM(ORIGEN)) as ORIGEN,RTRIM(LTRIM(NOMBRE)) as NOMBRE,RTRIM(LTRIM(PATH)) as PATH,RTRIM(LTRIM(CODIGO)) as CODIGO, RTRIM(LTRIM(FECHASUBIDA)) AS FECHASUBIDA"
        lsSQL = lsSQL & "  FROM FILESYSTEM WHERE IdKatios='" & Idkatios & "' AND Estado='ACT' AND "
        lsSQL = lsSQL & " idProducto='" & Replace(isIdProducto, "'", "''") & "' AND TipoProd = '" & Replace(isTipoEntidad, "'", "''") & "' AND KAsociada = '" & Replace(isKasociada, "'", "''") & "'  AND TipoEjecucion='" & System.Configuration.ConfigurationManager.AppSettings("TipoEjecucion").ToString & "'"
        lsSQL = lsSQL & "GROUP BY REPLACE(REPLACE(REPLACE(PATH,' \','\'),'Producto\'+RTRIM(LTRIM(KASOCIADA))+'\'+RTRIM(LTRIM(TipoProd))+'\'+RTRIM(LTRIM(idProducto))+'\',''),'\',''),TAG,MEMO,ORIGEN,PATH,NOMBRE,CODIGO,FECHASUBIDA for xml raw,type"
        olrta = loGsql.sql_SeleccionRegistrosXML(lsSQL, ilBordered, lsError)

        Return olrta
    End Function

    Function getArchivosProyecto(ByVal isIdProyecto As String, ByVal isEntidad As String, ByVal isKasociada As String) As XmlDocument

        Dim ilBordered As Long
        Dim lsSQL As String = String.Empty
        Dim olrta As New Xml.XmlDocument
        Dim loGsql As New GSQL(gsConexion)
        Dim lsError As String = ""
        Dim lsIdKatios As String
        Dim loGlobales As Globales
        lsIdKatios = gsIdKatios
        loGlobales = Globales.GetInstance

        lsSQL = lsSQL & "SELECT REPLACE(REPLACE(REPLACE(PATH,' ',''),'Proyecto\'+REPLACE(TipoProd,' ','')+'\'+REPLACE(KASOCIADA,' ','')+'\'+REPLACE(IdProducto,' ','')+'\',''),'\','') as CARPETA ,MEMO,TAG,ORIGEN,NOMBRE,PATH,CODIGO,RTRIM(LTRIM(FECHASUBIDA)) AS FECHASUBIDA"
        lsSQL = lsSQL & "  FROM FILESYSTEM WHERE IdKatios='" & Idkatios & "' AND Estado='ACT' AND "
        lsSQL = lsSQL & " idProducto='" & Replace(isIdProyecto, "'", "''") & "' AND TipoProd = '" & Replace(isEntidad, "'", "''") & "' AND KAsociada = '" & Replace(isKasociada, "'", "''") & "'  AND TipoEjecucion='" & System.Configuration.ConfigurationManager.AppSettings("TipoEjecucion").ToString & "'"
        lsSQL = lsSQL & "GROUP BY REPLACE(REPLACE(REPLACE(PATH,' ',''),'Proyecto\'+REPLACE(TipoProd,' ','')+'\'+REPLACE(KASOCIADA,' ','')+'\'+REPLACE(IdProducto,' ','')+'\',''),'\',''),TAG,MEMO,ORIGEN,PATH,NOMBRE,CODIGO,FECHASUBIDA for xml raw,type"
        olrta = loGsql.sql_SeleccionRegistrosXML(lsSQL, ilBordered, lsError)

        Return olrta
    End Function

    Function borrarArchivo(ByVal isCodigoArchivo As String) As XmlDocument

        Dim blrta As Boolean
        Dim ilBordered As Long
        Dim lsSQL As String = String.Empty
        Dim olrta As New Xml.XmlDocument
        Dim loGsql As New GSQL(gsConexion)
        Dim lsError As String = ""
        Dim lsIdKatios As String
        Dim loGlobales As Globales
        lsIdKatios = gsIdKatios
        loGlobales = Globales.GetInstance
        lsSQL = lsSQL & " UPDATE FileSystem SET Estado='DES' WHERE Codigo ='" & Replace(isCodigoArchivo, "'", "''") & "'"
        lsSQL = lsSQL & " AND IdKatios='" & Idkatios & "'"
        blrta = loGsql.SQL_EjecutaSentencia(lsSQL, ilBordered, lsError)


        If blrta Then
            olrta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Exitoso</DESCRIPCION></RESPUESTA>")
        Else
            olrta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lsError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return olrta
    End Function

    Function getNominaProteccion(ByVal PCNoContrato As String, ByVal PCNDocEmpresa As String, ByVal PCTDocEmpresa As String) As String

        Dim ilBordered As Long
        Dim oNominaProteccion As Object
        Dim lsSQL As String
        Dim olrta As Xml.XmlDocument
        Dim loGsql As New GSQL(gsConexion)
        Dim lsError As String = ""
        Dim loGlobales As Globales

        lsSQL = ""
        olrta = New Xml.XmlDocument

        loGlobales = Globales.GetInstance

        Dim orResRuta As New Xml.XmlDocument

        lsSQL = "SELECT CASE  " &
                "WHEN (PG.NominaProteccion IS NULL) " &
                "OR (PG.NominaProteccion = 'SELECCIONE') " &
                "OR (PG.NominaProteccion = '') THEN 'LEY 1527' " &
                "ELSE PG.NominaProteccion END AS NominaProteccion " &
                "FROM (select DISTINCT pg.nominaproteccion from pcontratos pc " &
                "inner join pagaduria pg on pc.PCNDocEmpresa=pg.NDoc and pc.PCTDocEmpresa=pg.TDoc  " &
                "where  pc.PCNoContrato='" & Replace(PCNoContrato, "'", "''") & "' " &
                "and pg.ndoc='" & Replace(PCNDocEmpresa, "'", "''") & "' and pg.TDoc='" & Replace(PCTDocEmpresa, "'", "''") & "' " &
                "and pg.idkatios='" & Idkatios & "') AS PG"
        oNominaProteccion = loGsql.sql_SeleccionValor(lsSQL, ilBordered, lsError)

        Return oNominaProteccion.Trim
    End Function
    Function empresa_AddArchivoFTP(ByVal isIdUsuario As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String, ByVal isNumero As String, ByVal isFecha As Date, ByVal isUbicacion As String, ByVal isNinterno As String, ByVal isExtension As String, ByVal isFechaMod As Date) As XmlDocument

        Dim ilBordered As Long
        Dim olError As New Xml.XmlDocument
        Dim olRta As New Xml.XmlDocument
        Dim loGsql As New GSQL(gsConexion)
        Dim lsSQL As String
        Dim lsError As String = ""
        Dim lsIdKatios As String
        Dim loGlobales As Globales
        lsIdKatios = gsIdKatios
        If isAcceso = "PERSONAL" Then
            lsIdKatios = "NA"
            isNProducto = "NA"
            isCtivo = "0"
        End If

        loGlobales = Globales.GetInstance
        lsSQL = "INSERT INTO FileSystem ( IdUsuario, IdKatios, Acceso, NProducto, Ctivo, Tipo, Memo, Numero, Fecha, FechaSubida, Ubicacion, NInterno, Extension,FechaMod) values ("
        lsSQL += "'" & Replace(isIdUsuario, "'", "''") & "',"
        lsSQL += "'" & lsIdKatios & "',"
        lsSQL += "'" & Replace(isAcceso, "'", "''") & "',"
        lsSQL += "'" & Replace(isNProducto, "'", "''") & "',"
        lsSQL += "'" & isCtivo & "',"
        lsSQL += "'" & Replace(isTipo, "'", "''") & "',"
        lsSQL += "'" & Replace(isMemo, "'", "''") & "',"
        lsSQL += "'" & Replace(isNumero, "'", "''") & "',"
        lsSQL += "'" & isFecha.ToString("yyyy/MM/dd HH:mm:ss.ff", System.Globalization.CultureInfo.InvariantCulture) & "',"
        lsSQL += "'" & Format(Now, "yyyy/MM/dd") & "',"
        lsSQL += "'" & Replace(isUbicacion, "'", "''") & "',"
        lsSQL += "'" & Replace(isNinterno, "'", "''") & "',"
        lsSQL += "'" & Replace(isExtension, "'", "''") & "',"
        lsSQL += "'" & isFechaMod.ToString("yyyy/MM/dd HH:mm:ss.ff") & "')"

        If loGsql.SQL_EjecutaSentencia(lsSQL, ilBordered, lsError) Then
            olRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return olRta
        Else
            Return loGlobales.ArmarRtaError("10003", ilBordered & lsError)
        End If
    End Function

End Class
