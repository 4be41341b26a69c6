' Lists, adds and updates records that belong to the current fund (gsIdKatios), mostly through
' gsConexion, and returns every outcome as an XML document. Most methods build a SQL string by
' concatenation, doubling single quotes in text values and writing decimals with the invariant
' culture. They run it through a new GSQL instance and reply with a RESPUESTA document whose ERROR
' is 0 on success or a code such as 10003 built by ArmarRtaError. The rest construct a Personas,
' Perfil, Predefinida, Tercero or Caja object with the same connection and fund id and pass its
' XML back. Loan creation chains these: it loads the person, creates the loan, adds its account to
' a ListaCuentas and, when asked, posts an opening balance through Caja.
Option Strict Off
Imports PrisaDex
Imports ElraZo

Partial Public Class FRNKatios


    ''' <summary>
    ''' Finds users linked to the given fund by substring match. The query ends in FOR XML AUTO,
    ''' TYPE, so rows come back as XML elements. The document from sql_SeleccionRegistrosXML is
    ''' returned as it is; the row count and error text are not looked at here.
    ''' </summary>
    Public Function traerUsuariosNomApeCC(ByVal valorBusqueda As String, ByVal idKatios As String) As Xml.XmlDocument
        Dim xRta As New Xml.XmlDocument
        Dim sSQL As String
        Dim iFilasAfectadas As Long
        Dim ogsql As GSQL
        Dim sWhere As String
        Dim sError As String
        ' The connection here comes from getEmpresaBDat, not from gsConexion as in the other
        ' methods of this class.
        Dim sEmpresa As String = getEmpresaBDat()
        ogsql = New GSQL(sEmpresa)
        sError = ""
        sWhere = ""
        sSQL = ""


        ' IsNumeric decides which column is searched. "12" is matched as IdUsuario LIKE '%12%',
        ' while "Ana" goes against Nombre. Any text IsNumeric accepts as a number, such as "1.5",
        ' also takes the IdUsuario branch.
        If IsNumeric(valorBusqueda) Then
            sSQL = sSQL & "select u.Nombre , u.IdUsuario , u.OCUEmpresa  from Usuarios u "
            sSQL = sSQL & "INNER JOIN UsuxFondo sxf ON u.IdUsuario = sxf.IdUsuario "
            sSQL = sSQL & "where u.IdUsuario like '%" & Replace(valorBusqueda, "'", "''") & "%' and sxf.IdKatios = '" & Replace(idKatios, "'", "''") & "'"

            ' Both branches produce the same SELECT and join and differ only in the column of the
            ' LIKE filter, so a change to the column list must be made in both.
            sSQL = sSQL & " for xml auto, type"
        Else
            sSQL = sSQL & "select u.Nombre , u.IdUsuario , u.OCUEmpresa  from Usuarios u "
            sSQL = sSQL & "INNER JOIN UsuxFondo sxf ON u.IdUsuario = sxf.IdUsuario "
            sSQL = sSQL & "where u.Nombre like '%" & Replace(valorBusqueda, "'", "''") & "%' and sxf.IdKatios = '" & Replace(idKatios, "'", "''") & "'"
            sSQL = sSQL & " for xml auto, type"
        End If
        xRta = ogsql.sql_SeleccionRegistrosXML(sSQL, iFilasAfectadas, sError)

        Return xRta
    End Function

    ''' <summary>
    ''' With no fund id set, the reply is error 1 and no Personas object is built. Otherwise the
    ''' Personas constructor that takes document type, number and key does the work, and its
    ''' xRespuesta property is the reply.
    ''' </summary>
    Function persona_Ingreso(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isClave As String) As Xml.XmlDocument
        Dim oPerona As Personas
        Dim xRta As New Xml.XmlDocument

        If gsIdKatios = "" Then
            xRta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Codigo Empresa no Existe</DESCRIPCION></RESPUESTA>")
            Return xRta
        End If

        oPerona = New Personas(gsConexion, gsIdKatios, isTDoc, isNDoc, isClave)
        Return oPerona.xRespuesta

    End Function

    ''' <summary>
    ''' Lists the fund's transaction definitions, ordered by description with surrounding spaces
    ''' removed. IdTrx and Descripcion are also trimmed in the output.
    ''' </summary>
    Public Function trx_Lista() As Xml.XmlDocument
        Dim iNumFilas As Long
        Dim ogsql As GSQL
        Dim oGlobales As Globales

        Dim sSQL As String
        Dim xRta As Xml.XmlDocument

        ogsql = New GSQL(gsConexion)
        xRta = New Xml.XmlDocument
        oGlobales = Globales.GetInstance

        ' WITH(NOLOCK) reads without taking shared locks, so the list can include rows from
        ' transactions that have not committed yet.
        sSQL = " SELECT LTRIM(RTRIM(IdTrx)) AS IdTrx ,LTRIM(RTRIM(Descripcion)) AS Descripcion,PIN1,PIN2,PIN3,PIN4,PIN5,CtivoDefault,Xsl,Sigla,Tipo,TRXForma,TRXCuentas,TRXDefinicion,DocIMP,XMLNovedad,KAsociada,Accion FROM TRX with(nolock) WHERE IDKATIOS='" + Replace(gsIdKatios, "'", "''") + "' order by LTRIM(RTRIM(Descripcion)) asc for xml auto"

        Dim sError As String
        xRta = ogsql.sql_SeleccionRegistrosXMLExplicit(sSQL, iNumFilas, sError)

        ' The query XML is returned only when the row-count output is zero. Any nonzero count
        ' replaces the document with a 10003 reply whose description is the count followed by the
        ' error text, escaped for XML.
        If iNumFilas = 0 Then
            Return xRta
        Else
            xRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(iNumFilas & sError) & "</DESCRIPCION></RESPUESTA>")
            Return xRta
        End If


    End Function

    ''' <summary>
    ''' Same pattern as trx_Lista over CtivosxFondo: all columns for the fund, ordered by trimmed
    ''' Nombre, with the same zero-count rule deciding between the data and a 10003 reply.
    ''' </summary>
    Public Function trx_CtivosxFondo() As Xml.XmlDocument
        Dim iNumFilas As Long
        Dim ogsql As GSQL
        Dim oGlobales As Globales

        Dim sSQL As String
        Dim xRta As Xml.XmlDocument

        ogsql = New GSQL(gsConexion)
        xRta = New Xml.XmlDocument
        oGlobales = Globales.GetInstance

        sSQL = " SELECT * FROM CtivosxFondo with(nolock) WHERE IDKATIOS='" + Replace(gsIdKatios, "'", "''") + "' order by LTRIM(RTRIM(Nombre)) asc for xml auto"

        Dim sError As String
        xRta = ogsql.sql_SeleccionRegistrosXMLExplicit(sSQL, iNumFilas, sError)

        If iNumFilas = 0 Then
            Return xRta
        Else
            xRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(iNumFilas & sError) & "</DESCRIPCION></RESPUESTA>")
            Return xRta
        End If

    End Function

    ''' <summary>
    ''' Delegates to Predefinida. The fund id goes both to the constructor and to Lista.
    ''' </summary>
    Public Function predefinida_Lista() As Xml.XmlDocument
        Dim xRta As New Xml.XmlDocument
        Dim oPredefinida As Predefinida
        oPredefinida = New Predefinida(gsConexion, gsIdKatios)
        Return oPredefinida.Lista(gsIdKatios)
    End Function

    ''' <summary>
    ''' Calls the two-argument Lista overload. persona_Lista below differs only by also passing the
    ''' fund id as a third argument.
    ''' </summary>
    Public Function personas_Lista(ByVal TDOC As String, ByVal NDOC As String) As Xml.XmlDocument
        Dim xRta As New Xml.XmlDocument
        Dim oPersona As Personas
        oPersona = New Personas(gsConexion, gsIdKatios)
        Return oPersona.Lista(TDOC, NDOC)
    End Function

    Public Function persona_Lista(isTDoc As String, isNDoc As String) As Xml.XmlDocument
        Dim xRta As New Xml.XmlDocument
        Dim oPersona As Personas
        oPersona = New Personas(gsConexion, gsIdKatios)
        Return oPersona.Lista(isTDoc, isNDoc, gsIdKatios)
    End Function

    ''' <summary>
    ''' Returns the Tercero list for the fund, built by the Tercero object from the connection and
    ''' fund id.
    ''' </summary>
    Public Function tercero_lista() As Xml.XmlDocument
        Dim xRta As New Xml.XmlDocument
        Dim oTercero As Tercero
        oTercero = New Tercero(gsConexion, gsIdKatios)
        Return oTercero.Lista
    End Function

    ''' <summary>
    ''' The group list comes from Personas.Grupos for the current fund; no document type or number
    ''' is involved.
    ''' </summary>
    Public Function usuario_Grupos() As Xml.XmlDocument
        Dim xRta As New Xml.XmlDocument
        Dim oPersona As Personas
        oPersona = New Personas(gsConexion, gsIdKatios)
        Return oPersona.Grupos(gsIdKatios)
    End Function

    ''' <summary>
    ''' Inserts one ProductosxFondo row for the current fund. The values below must stay in the same
    ''' order as the 27 columns named in the INSERT; IdKatios is taken from gsIdKatios, not from an
    ''' argument.
    ''' </summary>
    Public Function empresa_AddProducto(ByVal isNombre As String, isTipo As String, ByVal isCtivo As String, ByVal isMora As Decimal, ByVal isObserv1 As String, ByVal isObserv2 As String, ByVal isCtaIntCorrientes As String, ByVal isCtaIntMora As String, ByVal isCtaSeguro As String, ByVal isCtaOtros As String, ByVal isDocumentos As String, ByVal isCapturas As String, ByVal isEmail As String, ByVal isLinea As String, ByVal isIDAdministrativo As String, ByVal isClasificacion As String, ByVal isCExtras As String, ByVal idSEGFactor As Decimal, isSEGTApl As String, idICorrientes As Decimal, iiFAdministrativos As Integer, idPorcAdmin As Decimal, idValorAdmin As Decimal, ByVal idAdminIncluido As Integer, ByVal cDinamicas As String, ByVal sTiposAmortizacion As String) As Xml.XmlDocument
        Dim xRta As New Xml.XmlDocument
        Dim sSQL As String
        Dim iFilasAfectadas As Long
        Dim ogsql As GSQL
        Dim sError As String
        Dim oGlobales As Globales
        Dim xTrxxml As New Xml.XmlDocument


        ogsql = New GSQL(gsConexion)
        sError = ""
        oGlobales = Globales.GetInstance

        sSQL = "INSERT INTO ProductosxFondo ( IdKatios, Nombre, Tipo, Ctivo, mora, Observ1, Observ2, ctaIntCorrientes, ctaIntMora, ctaSeguros, CtaOtros, Documentos, Capturas, Email, Linea,IUAdministrativo, Clasificacion, CExtras, SEGFactor, SEGTApl, ICorrientes, FAdministrativos, PorcAdmin, ValorAdmin, FAdminIncluido, CDinamicas,TiposAmortizacion ) values ("

        sSQL = sSQL & "'" & Replace(gsIdKatios, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isNombre, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isTipo, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isCtivo, "'", "''") & "',"
        ' Numeric arguments go in unquoted. Decimal values are rendered with the invariant
        ' culture, so the decimal separator is always written as a point.
        sSQL = sSQL & "" & isMora.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sSQL = sSQL & "'" & Replace(isObserv1, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isObserv2, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isCtaIntCorrientes, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isCtaIntMora, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isCtaSeguro, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isCtaOtros, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isDocumentos, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isCapturas, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isEmail, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isLinea, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isIDAdministrativo, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isClasificacion, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isCExtras, "'", "''") & "',"
        sSQL = sSQL & "" & idSEGFactor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sSQL = sSQL & "'" & Replace(isSEGTApl, "'", "''") & "', "
        sSQL = sSQL & "" & idICorrientes.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
        ' Integer arguments are appended without a culture, since their text carries no decimal
        ' separator.
        sSQL = sSQL & "" & iiFAdministrativos & ", "
        sSQL = sSQL & "" & idPorcAdmin.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
        sSQL = sSQL & "" & idValorAdmin.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
        ' idAdminIncluido is written into FAdminIncluido as a plain integer.
        sSQL = sSQL & "" & idAdminIncluido & ", "
        sSQL = sSQL & "'" & Replace(cDinamicas, "'", "''") & "', "
        sSQL = sSQL & "'" & Replace(sTiposAmortizacion, "'", "''") & "' )"

        ' On success the reply is ERROR 0. On failure it is 10003 with the affected-row count
        ' joined directly to the error text; a count of 0 and message "x" give "0x".
        If ogsql.SQL_EjecutaSentencia(sSQL, iFilasAfectadas, sError) Then
            xRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return xRta
        Else
            Return oGlobales.ArmarRtaError("10003", iFilasAfectadas & sError)
        End If
    End Function

    ''' <summary>
    ''' Updates the product identified by the fund and isNombre. The name acts only as the key in
    ''' the WHERE clause and is not among the columns set, so this method cannot rename a product.
    ''' </summary>
    Public Function empresa_updProducto(ByVal isNombre As String, isTipo As String, ByVal isCtivo As String, ByVal isMora As Decimal, ByVal isObserv1 As String, ByVal isObserv2 As String, ByVal isCtaIntCorrientes As String, ByVal isCtaIntMora As String, ByVal isCtaSeguro As String, ByVal isCtaOtros As String, ByVal isDocumentos As String, ByVal isCapturas As String, ByVal isEmail As String, ByVal isLinea As String, ByVal isIUAdministrativo As String, ByVal isClasificacion As String, ByVal isCExtras As String, ByVal idSEGFactor As Decimal, isSEGTApl As String, idICorrientes As Decimal, iiFAdministrativos As Integer, idPorcAdmin As Decimal, idValorAdmin As Decimal, ByVal idAdminIncluido As Integer, ByVal cDinamicas As String, ByVal sTiposAmortizacion As String) As Xml.XmlDocument
        Dim xRta As New Xml.XmlDocument
        Dim sSQL As String
        Dim iFilasAfectadas As Long
        Dim ogsql As GSQL
        Dim sError As String
        Dim oGlobales As Globales
        Dim xTrxxml As New Xml.XmlDocument


        ogsql = New GSQL(gsConexion)
        sError = ""
        oGlobales = Globales.GetInstance

        sSQL = "UPDATE ProductosxFondo set "
        sSQL = sSQL & "Tipo = '" & Replace(isTipo, "'", "''") & "',"
        sSQL = sSQL & "Ctivo = '" & Replace(isCtivo, "'", "''") & "',"
        sSQL = sSQL & "Mora = " & isMora.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sSQL = sSQL & "Observ1 = '" & Replace(isObserv1, "'", "''") & "',"
        sSQL = sSQL & "Observ2 = '" & Replace(isObserv2, "'", "''") & "',"
        sSQL = sSQL & "CtaIntCorrientes = '" & Replace(isCtaIntCorrientes, "'", "''") & "',"
        sSQL = sSQL & "CtaIntMora = '" & Replace(isCtaIntMora, "'", "''") & "',"
        sSQL = sSQL & "CtaSeguros = '" & Replace(isCtaSeguro, "'", "''") & "',"
        sSQL = sSQL & "CtaOtros = '" & Replace(isCtaOtros, "'", "''") & "',"
        sSQL = sSQL & "Documentos = '" & Replace(isDocumentos, "'", "''") & "',"
        sSQL = sSQL & "Capturas = '" & Replace(isCapturas, "'", "''") & "',"
        sSQL = sSQL & "email = '" & Replace(isEmail, "'", "''") & "',"
        sSQL = sSQL & "Linea = '" & Replace(isLinea, "'", "''") & "',"
        sSQL = sSQL & "Clasificacion = '" & Replace(isClasificacion, "'", "''") & "',"
        sSQL = sSQL & "CExtras = '" & Replace(isCExtras, "'", "''") & "',"
        sSQL = sSQL & "SEGFactor = " & idSEGFactor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sSQL = sSQL & "SEGTApl = '" & Replace(isSEGTApl, "'", "''") & "',"
        sSQL = sSQL & "ICorrientes = " & idICorrientes.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sSQL = sSQL & "FAdministrativos = " & iiFAdministrativos & ","
        sSQL = sSQL & "PorcAdmin = " & idPorcAdmin.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sSQL = sSQL & "ValorAdmin = " & idValorAdmin.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sSQL = sSQL & "FAdminIncluido = " & idAdminIncluido & ","
        ' The column IUAdministrativo is written from isIUAdministrativo; in the insert the same
        ' column is filled from isIDAdministrativo.
        sSQL = sSQL & "IUAdministrativo = '" & Replace(isIUAdministrativo, "'", "''") & "',"
        sSQL = sSQL & "CDinamicas = '" & Replace(cDinamicas, "'", "''") & "',"
        sSQL = sSQL & "TiposAmortizacion = '" & Replace(sTiposAmortizacion, "'", "''") & "'  "

        ' Both key values are quote-doubled like the SET values. The statement therefore touches
        ' only rows of the current fund with exactly this name.
        sSQL = sSQL & " where  IdKatios = '" & Replace(gsIdKatios, "'", "''") & "' and Nombre = '" & Replace(isNombre, "'", "''") & "'"

        If ogsql.SQL_EjecutaSentencia(sSQL, iFilasAfectadas, sError) Then
            xRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return xRta
        Else
            Return oGlobales.ArmarRtaError("10003", iFilasAfectadas & sError)
        End If
    End Function

    ''' <summary>
    ''' Creates a profile and then gives it a copy of every SECOpcionesXPerfil row that the fund's
    ''' SUPERUSUARIO profile has. A new profile therefore starts with the same options as that one.
    ''' </summary>
    Public Function empresa_AddPerfil(isNomPerfil As String, isNivel As String, isAut1 As String, isAut2 As String, isTipoPerfil As String) As Xml.XmlDocument
        Dim xRta As New Xml.XmlDocument
        Dim sSQL As String
        Dim iFilasAfectadas As Long
        Dim ogsql As GSQL
        Dim sError As String
        Dim oGlobales As Globales
        Dim xTrxxml As New Xml.XmlDocument


        ogsql = New GSQL(gsConexion)
        oGlobales = Globales.GetInstance

        sSQL = "INSERT INTO Perfiles ( IdKatios, NomPerfil, Nivel, NivelAutorizacion1, NivelAutorizacion2, TipoPerfil) values ("
        sSQL = sSQL & "'" & Replace(gsIdKatios, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isNomPerfil, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isNivel, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isAut1, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(isAut2, "'", "''") & "',"

        ' A Nothing profile type is written as SQL NULL. An empty string is written as '' instead.
        If Not isTipoPerfil Is Nothing Then
            sSQL = sSQL & "'" & Replace(isTipoPerfil, "'", "''") & "')"
        Else
            sSQL = sSQL + "NULL)"
        End If

        If ogsql.SQL_EjecutaSentencia(sSQL, iFilasAfectadas, sError) Then
            xRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

            ' The copy runs only after the profile insert reports success. It keeps IdSec, Tipo
            ' and Seleccion from the source rows and replaces only NomPerfil.
            sSQL = "INSERT INTO SECOpcionesXPerfil (IdKatios, NomPerfil, IdSec, Tipo, Seleccion) "
            sSQL = sSQL & "SELECT seo.idKatios, '" & Replace(isNomPerfil, "'", "''") & "', seo.IdSec, seo.Tipo, seo.Seleccion "
            sSQL = sSQL & "FROM SECOpcionesXPerfil seo WITH(NOLOCK) "
            sSQL = sSQL & "WHERE seo.IdKatios = '" & Replace(gsIdKatios, "'", "''") & "' AND NomPerfil = 'SUPERUSUARIO' "

            ' If the copy fails, the reply is 10003 even though the profile row was already
            ' inserted by the first statement.
            If ogsql.SQL_EjecutaSentencia(sSQL, iFilasAfectadas, sError) Then
                xRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Return xRta
            Else
                Return oGlobales.ArmarRtaError("10003", iFilasAfectadas & sError)
            End If
        Else
            Return oGlobales.ArmarRtaError("10003", iFilasAfectadas & sError)
        End If
    End Function

    ''' <summary>
    ''' For the fund's FileSystem rows whose IDProducto is nomAnt, IDProducto is set to nomNew and
    ''' nomAnt is replaced inside Path. SQL REPLACE changes every occurrence, so with nomAnt "A" and
    ''' nomNew "B" the path "A/docA" becomes "B/docB".
    ''' </summary>
    Public Function updateFileSystem(nomAnt As String, nomNew As String) As Xml.XmlDocument
        Dim xRta As New Xml.XmlDocument
        Dim sSQL As String
        Dim iFilasAfectadas As Long
        Dim ogsql As GSQL
        Dim sError As String
        Dim oGlobales As Globales
        Dim xTrxxml As New Xml.XmlDocument


        ogsql = New GSQL(gsConexion)
        oGlobales = Globales.GetInstance

        sSQL = "update FileSystem set Path = REPLACE(PATH,'" & Replace(nomAnt, "'", "''") & "','" & Replace(nomNew, "'", "''") & "'), IDProducto = '" & Replace(nomNew, "'", "''") & "' WHERE IdKatios = '" & Replace(gsIdKatios, "'", "''") & "' AND IDProducto = '" & Replace(nomAnt, "'", "''") & "' "

        If ogsql.SQL_EjecutaSentencia(sSQL, iFilasAfectadas, sError) Then
            xRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return xRta
        Else
            Return oGlobales.ArmarRtaError("10003", iFilasAfectadas & sError)
        End If
    End Function

    ''' <summary>
    ''' Sets EstadoFisico on the fund's FileSystem row or rows with the given Codigo and replies
    ''' with ERROR 0 or 10003.
    ''' </summary>
    Public Function updateFileSystemEstado(sEstado As String, sCodigo As String) As Xml.XmlDocument
        Dim xRta As New Xml.XmlDocument
        Dim sSQL As String
        Dim iFilasAfectadas As Long
        Dim ogsql As GSQL
        Dim sError As String
        Dim oGlobales As Globales
        Dim xTrxxml As New Xml.XmlDocument


        ogsql = New GSQL(gsConexion)
        oGlobales = Globales.GetInstance

        sSQL = "update FileSystem set EstadoFisico='" & Replace(sEstado, "'", "''") & "' WHERE IdKatios = '" & Replace(gsIdKatios, "'", "''") & "' AND Codigo = '" & Replace(sCodigo, "'", "''") & "' "

        If ogsql.SQL_EjecutaSentencia(sSQL, iFilasAfectadas, sError) Then
            xRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return xRta
        Else
            Return oGlobales.ArmarRtaError("10003", iFilasAfectadas & sError)
        End If
    End Function

    ''' <summary>
    ''' Copies every argument, including the XML profile document, onto a Perfil object. The reply
    ''' is whatever UpdPerfil returns, so the update rules live in Perfil.
    ''' </summary>
    Public Function empresa_updPerfil(isNomPerfil As String, isNivel As String, isAut1 As String, isAut2 As String, isTipoPerfil As String, ixPerfil As Xml.XmlDocument) As Xml.XmlDocument
        Dim oPerfil As Perfil
        oPerfil = New Perfil(gsConexion, gsIdKatios)
        oPerfil.NomPerfil = isNomPerfil
        oPerfil.Nivel = isNivel
        oPerfil.NivelAutorizacion1 = isAut1
        oPerfil.NivelAutorizacion2 = isAut2
        oPerfil.TipoPerfil = isTipoPerfil
        oPerfil.XMLPerfil = ixPerfil
        Return oPerfil.UpdPerfil
    End Function

    ''' <summary>
    ''' Reads one profile by name through Perfil.getPerfil for the current fund.
    ''' </summary>
    Public Function Empresa_getPerfil(isPerfil As String) As Xml.XmlDocument
        Dim oPerfil As Perfil
        oPerfil = New Perfil(gsConexion, gsIdKatios)
        Return oPerfil.getPerfil(isPerfil)
    End Function

    ''' <summary>
    ''' Creates a loan for a person and returns the new account id, an opening-balance result or an
    ''' error document. Every exception inside the Try is logged and answered as 10008 with its
    ''' message.
    ''' </summary>
    Public Function usuario_CrearPrestamo(isPrestarDinero As Boolean, isTDoc As String, isNDoc As String, isClasificacion As String, isDescripcion As String, ifFechaEfectiva As Date, idCapital As Double, idInteres As Decimal, idInteresMora As Decimal, iiPlazo As Integer, isTipoPrestamo As String, isClaIntereses As Long, idFechaSaldo As Date, isCuotasPagadas As Integer, idCapitalActual As Decimal, ixSolidarios As Xml.XmlDocument, ixCExtras As Xml.XmlDocument, ByVal isProducto As String, isLinea As String, idCtivo As Decimal, idSEGFactor As Decimal, isSEGTApl As String, iiAprox As Integer, ByVal isEmpresa As String, idValorAdmin As Decimal, iiFAdminIncluido As Integer, idHVPTotal As Decimal, idHVPParcial As Decimal, idHVAdmin As Decimal, idHVPLazo As Decimal, saldoSfd As String, ByVal isAsociado1 As String, ByVal isAsociado2 As String, ByVal isAsociado3 As String, ByVal isSolicitud As String, ByVal isPGCodigo As String, ByVal isOFCodigo As String, ByVal isComercial As String, ByVal isKAsociada As String, ByVal isAdicionales As String) As Xml.XmlDocument
        Dim oPersona As Personas
        Dim xRta As New Xml.XmlDocument
        Dim oListaC As ListaCuentas
        Dim oglobales As Globales
        Dim oCaja As Caja
        Dim rta1 As Xml.XmlDocument
        Dim rta As New Xml.XmlDocument
        Dim rta2 As Xml.XmlDocument
        Try

            oglobales = Globales.GetInstance
            oListaC = New ListaCuentas(gsConexion, gsIdKatios)

            oglobales.LogAplicacion(1, "usuario_CrearPrestamo", "Inicio")

            ' The branch depends on isPrestarDinero. When it is False, the loan is created without
            ' checking that the person was found, and the nine trailing values from isAsociado1 to
            ' isAdicionales are sent as empty strings.
            Select Case isPrestarDinero
                Case False
                    ' Only the constructor receives trimmed document values; CrearPrestamo gets
                    ' them as passed in.
                    oPersona = New Personas(gsConexion, gsIdKatios, Trim(isTDoc), Trim(isNDoc))
                    oPersona.CrearPrestamo(isPrestarDinero, isClasificacion, isTDoc, isNDoc, isDescripcion, ifFechaEfectiva, idCapital, idInteres, idInteresMora, iiPlazo, isTipoPrestamo, isClaIntereses, idFechaSaldo, isCuotasPagadas, idCapitalActual, ixSolidarios, ixCExtras, isProducto, isLinea, idCtivo, idSEGFactor, isSEGTApl, iiAprox, isEmpresa, idValorAdmin, iiFAdminIncluido, idHVPTotal, idHVPParcial, idHVAdmin, idHVPLazo, saldoSfd, "", "", "", "", "", "", "", "", "")
                    ' The account created by CrearPrestamo is added to oListaC so that Caja, built
                    ' from that list further down, can post against it.
                    oListaC.AdicionarCuenta(oPersona.Cuenta)
                Case True
                    oPersona = New Personas(gsConexion, gsIdKatios, Trim(isTDoc), Trim(isNDoc))
                    ' A person counts as found only when both TDoc and NDoc come back non-empty.
                    ' Otherwise the call logs, replies 10007 and creates no loan.
                    If oPersona.TDoc <> "" And oPersona.NDoc <> "" Then
                        oPersona.CrearPrestamo(isPrestarDinero, isClasificacion, isTDoc, isNDoc, isDescripcion, ifFechaEfectiva, idCapital, idInteres, idInteresMora, iiPlazo, isTipoPrestamo, isClaIntereses, idFechaSaldo, isCuotasPagadas, idCapitalActual, ixSolidarios, ixCExtras, isProducto, isLinea, idCtivo, idSEGFactor, isSEGTApl, iiAprox, isEmpresa, idValorAdmin, iiFAdminIncluido, idHVPTotal, idHVPParcial, idHVAdmin, idHVPLazo, saldoSfd, isAsociado1, isAsociado2, isAsociado3, isSolicitud, isPGCodigo, isOFCodigo, isComercial, isKAsociada, isAdicionales)
                        oListaC.AdicionarCuenta(oPersona.Cuenta)
                    Else
                        oglobales.LogAplicacion(1, "usuario_CrearPrestamo", "usuario.Usuario vacio")
                        oglobales.LogAplicacion(1, "usuario_CrearPrestamo", "FIN")
                        rta = oglobales.ArmarRtaError("10007", "")
                        Return rta
                    End If
            End Select

            ' Caja is involved only when a current capital above zero is given. With zero or less,
            ' the method ends in the Else branch below.
            If idCapitalActual > 0 Then

                rta1 = New Xml.XmlDocument
                oCaja = New Caja(oListaC, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)

                ' SaldoInicial receives an empty RESPUESTA document as a starting reply.
                rta1.LoadXml("<RESPUESTA></RESPUESTA>")

                ' saldoSfd is a string. Option Strict Off converts it to a number for this
                ' comparison, and text that does not convert raises an exception that the Catch
                ' turns into 10008.
                If saldoSfd < 0 Then
                    ' A negative saldoSfd posts an opening balance of idCapitalActual on
                    ' idFechaSaldo to the new account, described as "Saldo Inicial". Caja's reply
                    ' is returned as it comes.
                    rta = oCaja.SaldoInicial(idFechaSaldo, "", "Saldo Inicial", rta1, idCapitalActual, CStr(oPersona.Cuenta.IdCuenta), 1D)
                    Return rta
                Else
                    ' With a zero or positive saldoSfd, no balance is posted and the reply is
                    ' plain ERROR 0.
                    rta2 = New Xml.XmlDocument
                    rta2.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                    Return rta2
                End If
            Else
                oglobales.LogAplicacion(1, "usuario_CrearPrestamo", "ok idCuenta" & oPersona.Cuenta.IdCuenta)
                oglobales.LogAplicacion(1, "usuario_CrearPrestamo", "FIN")
                ' The success reply is built with ArmarRtaError under code 00000, and the
                ' description carries the new account's IdCuenta so the caller can read it.
                Return oglobales.ArmarRtaError("00000", oPersona.Cuenta.IdCuenta)
            End If

        Catch ex As Exception
            oglobales.LogAplicacion(1, "usuario_CrearPrestamo", ex.Message())
            oglobales.LogAplicacion(1, "usuario_CrearPrestamo", "FIN")
            Return oglobales.ArmarRtaError("10008", ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Mirrors usuario_CrearPrestamo for an existing loan identified by idIdPrestamo.
    ''' Personas.ModPrestamo produces the reply, and no Caja posting or account list is involved.
    ''' </summary>
    Public Function usuario_ModPrestamo(isPrestarDinero As Boolean, isClasificacion As String, isTDoc As String, isNDoc As String, isDescripcion As String, ifFechaEfectiva As Date, idCapital As Double, idInteres As Decimal, idInteresMora As Decimal, iiPlazo As Integer, isTipoPrestamo As String, isClaIntereses As Long, idFechaSaldo As Date, isCuotasPagadas As Integer, idCapitalActual As Decimal, ixSolidarios As Xml.XmlDocument, ixCExtras As Xml.XmlDocument, isProducto As String, isLinea As String, idCtivo As Decimal, idSEGFactor As Decimal, isSEGTApl As String, ByVal isEmpresa As String, ByVal idIdPrestamo As Long, idValorAdmin As Decimal, iiFAdminIncluido As Integer, idHVPTotal As Decimal, idHVPParcial As Decimal, idHVAdmin As Decimal, idHVPLazo As Decimal, ByVal isAsociado1 As String, ByVal isAsociado2 As String, ByVal isAsociado3 As String, ByVal isSolicitud As String, ByVal isPGCodigo As String, ByVal isOFCodigo As String, ByVal isComercial As String, ByVal isKAsociada As String, ByVal isAdicionales As String) As Xml.XmlDocument
        Dim oPersona As Personas
        Dim oglobales As Globales
        Dim rta As New Xml.XmlDocument
        Dim rtaAux As New Xml.XmlDocument

        Try

            oglobales = Globales.GetInstance
            oglobales.LogAplicacion(1, "usuario_ModPrestamo", "Inicio")

            ' With isPrestarDinero False, the person is not checked and the trailing associate and
            ' request values are sent as empty strings, as in loan creation.
            Select Case isPrestarDinero
                Case False
                    oPersona = New Personas(gsConexion, gsIdKatios, isTDoc, isNDoc)
                    rta = oPersona.ModPrestamo(isPrestarDinero, isClasificacion, isTDoc, isNDoc, isDescripcion, ifFechaEfectiva, idCapital, idInteres, idInteresMora, iiPlazo, isTipoPrestamo, isClaIntereses, idFechaSaldo, isCuotasPagadas, idCapitalActual, ixSolidarios, ixCExtras, isProducto, isLinea, idCtivo, idSEGFactor, isSEGTApl, isEmpresa, idIdPrestamo, idValorAdmin, iiFAdminIncluido, idHVPTotal, idHVPParcial, idHVAdmin, idHVPLazo, "", "", "", "", "", "", "", "", "")

                Case True
                    oPersona = New Personas(gsConexion, gsIdKatios, isTDoc, isNDoc)
                    ' When the person is not found, the reply is 10007 and no loan is modified.
                    If oPersona.TDoc <> "" And oPersona.NDoc <> "" Then
                        rta = oPersona.ModPrestamo(isPrestarDinero, isClasificacion, isTDoc, isNDoc, isDescripcion, ifFechaEfectiva, idCapital, idInteres, idInteresMora, iiPlazo, isTipoPrestamo, isClaIntereses, idFechaSaldo, isCuotasPagadas, idCapitalActual, ixSolidarios, ixCExtras, isProducto, isLinea, idCtivo, idSEGFactor, isSEGTApl, isEmpresa, idIdPrestamo, idValorAdmin, iiFAdminIncluido, idHVPTotal, idHVPParcial, idHVAdmin, idHVPLazo, isAsociado1, isAsociado2, isAsociado3, isSolicitud, isPGCodigo, isOFCodigo, isComercial, isKAsociada, isAdicionales)
                    Else
                        rta = oglobales.ArmarRtaError("10007", "")
                    End If

            End Select
            ' Whichever branch ran, rta holds the reply from ModPrestamo or the 10007 error.
            Return rta

        Catch ex As Exception
            oglobales.LogAplicacion(1, "usuario_ModPrestamo", ex.Message())
            oglobales.LogAplicacion(1, "usuario_ModPrestamo", "FIN")
            Return oglobales.ArmarRtaError("10008", ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Returns the idprestamo of the fund's loan whose description matches, as text.
    ''' caja_CRIngresoVentaCargue uses it to tie a movement to a loan.
    ''' </summary>
    Public Function caja_getPrestamoxNombre(isDescripcion As String) As String
        Dim sSQL As String
        Dim iFilas As Long
        Dim sError As String = ""
        Dim oGSQL As GSQL

        oGSQL = New GSQL(gsConexion)

        ' Each pair of spaces in the description becomes one before the exact match, so four
        ' spaces in a row end up as two, not one. The lookup is limited to the current fund, and
        ' one value comes back through sql_SeleccionValor.
        sSQL = "select idprestamo from Prestamos where Descripcion = '" & Replace(isDescripcion.Replace("  ", " "), "'", "''") & "' and IdKatios = '" & Replace(gsIdKatios, "'", "''") & "'"
        Return oGSQL.sql_SeleccionValor(sSQL, iFilas, sError)

    End Function

    ''' <summary>
    ''' Returns "TDoc-NDoc" for a person whose Nombres contains isAsociado and who has a
    ''' DetalleAsociados row of type isTipoA. For example, TDoc "CC" and NDoc "123" give "CC-123".
    ''' Which value comes back when several people match is decided by sql_SeleccionValor.
    ''' </summary>
    Function caja_getIdAsociados(isAsociado As String, isTipoA As String) As String
        Dim sSQL As String
        Dim iFilas As Long
        Dim sError As String = ""

        Dim oGSQL As GSQL

        oGSQL = New GSQL(gsConexion)

        sSQL = "select p.Tdoc + '-' + p.ndoc from personas p WITH(NOLOCK) inner join DetalleAsociados d WITH(NOLOCK) on p.NDoc=d.NDoc and "
        sSQL = sSQL & "p.TDoc=d.TDoc and d.TipoAsociado='" & Replace(isTipoA, "'", "''") & "' where p.Nombres like '%" & Replace(isAsociado, "'", "''") & "%'"

        Return oGSQL.sql_SeleccionValor(sSQL, iFilas, sError)

    End Function

    ''' <summary>
    ''' Builds a new ListaCuentas and Caja for this call and passes gsIdTrxCuota as the transaction
    ''' id. isDescripcion serves both as the movement description and as the key that
    ''' caja_getPrestamoxNombre uses to find the loan id.
    ''' </summary>
    Function caja_CRIngresoVentaCargue(idfecha As Date, isBeneficiario As String, isDescripcion As String, ixCategoria As Xml.XmlDocument, idTotal As Double, isCuentaOrigen As String, isDato1 As String, isDato2 As String, oNCuenta As PrisaDex.Cuenta, oPrestamo As Prestamos) As Xml.XmlDocument
        Dim oCaja As Caja
        Dim oListaC As New ListaCuentas(gsConexion, gsIdKatios)
        oCaja = New Caja(oListaC, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)
        Return oCaja.CRIngresoVentaCargue(idfecha, isBeneficiario, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, gsIdTrxCuota, oNCuenta, oPrestamo, caja_getPrestamoxNombre(isDescripcion))
    End Function

End Class
